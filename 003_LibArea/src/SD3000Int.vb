' Reads account sets from the source product's database files and turns them into SQL queries for
' the inherited transfer methods. Initial sets the database type, file filters and checkers, and
' InstallResults looks in the registry for an installed data path. GetAccounts lists account sets
' either from a definition file or as a single data file, storing each set's path and server in
' ExpPara. GetYears then opens the chosen set and stores the version, start year and start month
' in fields that GetPeriods, TransferBalance and TransferVoucher read, so those fields only hold
' values after GetYears has run. Each Transfer method builds SQL text and returns what
' CurrentTransfer.TranData returns for it; several pass an empty string.
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Core.SQLOperator
Imports Std
Public Class SD3000Int : Inherits LibFinCollect
    ''' <summary>
    ''' Month of accinfo.startdate, set in GetYears; GetPeriods starts the first year at this month,
    ''' and TransferBalance uses it to pick the opening-balance month.
    ''' </summary>
    Public BegPeriod As Integer
    ''' <summary>
    ''' Version text read from accinfo in GetYears; it is compared as text with "3.0" there and with
    ''' "6.0" in TransferVoucher, and while still empty it makes TransferVoucher build the older
    ''' form of its query.
    ''' </summary>
    Private m_SD_Ver As String
    ''' <summary>
    ''' Year of the start date; a CurrentRowItem.Year equal to it marks the first year, whose
    ''' periods begin at BegPeriod instead of 1.
    ''' </summary>
    Private m_BegYear As Integer
    ''' <summary>
    ''' Only fills CurrentMainConfig with the connection type, file filters and checker lists; no
    ''' source data is read here.
    ''' </summary>
    Protected Overrides Sub Initial()
        '-----------------------------------------------------------------
        '-选择的数据库类型
        '-----------------------------------------------------------------
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.AccessOleDb
        '-------------------------------------------------------------------------------
        '-文件格式
        '-------------------------------------------------------------------------------
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("速达帐套文件 (SDACCSET*.*)", "SDACCSET*.*", False))
        ' Two kinds of file can be picked, account-set definition files and single .gdb data
        ' files; GetAccounts reads either kind, depending on AccountLoadCate.
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("速达数据文件 (*.gdb)", "*.gdb", False))

        '----------------------------------------
        '-总账检查(GL)                          -
        '----------------------------------------
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "subject"))
        ' Each checker pairs a numeric code with a table name or an empty string; codes 105, 110
        ' and 106 are each registered twice, once for each table name.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))

        '----------------------------------------------------------------------------
        '-进销存检查(IC)                                                            -
        '----------------------------------------------------------------------------
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        '----------------------
        '固定资产检查(FA)       -
        '-----------------------
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        '-------------------------------
        '工薪检查(Wage)-
        '-------------------------------
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Scans the local machine registry for an installed copy and returns a list that holds at most
    ''' one SearchParameter, made of the matched key name and its data directory.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of SearchParameter)
        Dim Result As System.Collections.Generic.List(Of SearchParameter) = Nothing
        Dim KeyCol As New System.Collections.Generic.List(Of SearchParameter)
        Dim Key As String = ""
        Dim ColList As New Hashtable
        Dim PubKeys As New System.Collections.ArrayList
        Dim DataPath As String = ""
        Dim FoundKey As String = ""
        ' Each subkey name under the vendor key is tested: names containing 3000 take the first
        ' branch, and the other product's name takes a branch that stops the scan.
        Dim iKeys() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData")
        For i As Long = 0 To iKeys.Length - 1
            Key = FormatValue(iKeys(i), iDataFormat.dfText, Nothing, -1)
            If Key Like "*3000*" Then
                'SuperData 3000
                FoundKey = Key
                Dim subKeys() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\" & iKeys(i))
                If subKeys.Length > 0 Then
                    ' Versions are compared as text, so a first version subkey of "6.5" sorts
                    ' below "7.0" and takes this branch; only versions below 7.0 read a path here.
                    If subKeys(0) < "7.0" Then
                        '7.0以下版本
                        DataPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\SD3000\net", "RemoteDBDir")
                        ' When the network setting gives no directory, the App Paths entries are
                        ' scanned, and the Path value of the first key matching the Like pattern
                        ' is used.
                        If DataPath = "" Then
                            Dim pKeys() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths")
                            For ii As Long = 0 To pKeys.Length - 1
                                If pKeys(ii) Like "*SD3000*" Then
                                    DataPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & pKeys(ii), "Path")
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    ' With no version subkeys, the network directory setting is read directly.
                    DataPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\SD3000\net", "RemoteDBDir")
                End If
            ElseIf Key Like "*速达物业*" Then
                'SuperData 物业
                FoundKey = Key
                DataPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\速达物业管理\net", "RemoteDBDir")
                ' Exit For ends the scan, so this key replaces any 3000 key found earlier and no
                ' later key is looked at.
                Exit For
            End If
        Next
        ' Only the last matching key is kept, so the result holds at most one entry,
        ' paired with whatever DataPath was last read.
        If FoundKey Like "*3000*" Or FoundKey Like "*速达物业*" Then KeyCol.Add(New SearchParameter(FoundKey, DataPath))
        Result = KeyCol
        Return Result
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per account set, with its path and server in ExpPara for GetYears and
    ''' TransferDefine, and a connection in ItemConn.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of FinRowItem)
        Dim Result As System.Collections.Generic.List(Of FinRowItem) = Nothing
        Dim Accounts As New System.Collections.Generic.List(Of FinRowItem)
        Dim oTable As DataTable = Nothing
        ' With no database chosen, Nothing is returned instead of an empty list.
        If CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then
            Return Nothing
        End If
        If AccountLoadCate = StdEnum.LoadCate.ByFile Then
            '---速达第1版(帐套定义文件)
            oTable = OnLoadAcctFile(CurrentMainConfig.ConnectParamter.DataBase)
            ' When CheckEmpty holds for the table, Exit Function returns the unassigned result,
            ' which is Nothing.
            If CheckEmpty(oTable) Then Exit Function
            For i As Integer = 0 To oTable.Rows.Count - 1
                Dim r As New FinRowItem
                ' Columns are read by position from OnLoadAcctFile: 0 is the set name, 2 the
                ' company, 3 the data file path and 4 the server; column 1 is not used here.
                r.Code = FormatValue(oTable.Rows(i).Item(0), iDataFormat.dfText, Nothing, -1)  '-帐套号
                r.CompanyName = FormatValue(oTable.Rows(i).Item(2), iDataFormat.dfText, Nothing, -1)
                r.ExpPara.Add("Path", FormatValue(oTable.Rows(i).Item(3), iDataFormat.dfText, Nothing, -1))
                r.ExpPara.Add("Server", FormatValue(oTable.Rows(i).Item(4), iDataFormat.dfText, Nothing, -1))
                ' Each row gets its own connection, built from MainConn with the full path
                ' replaced by that set's data file.
                r.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FullPath, CStr(oTable.Rows(i).Item(3)))
                Accounts.Add(r)
            Next
        Else
            '---速达第2版 3.0版做好的2帐软导入到金蝶版
            oTable = OnLoadDataFile(CurrentMainConfig.ConnectParamter.DataBase)
            If CheckEmpty(oTable) Then Exit Function
            For i As Integer = 0 To oTable.Rows.Count - 1
                Dim r As New FinRowItem
                ' These column names must match the ones OnLoadDataFile creates, so renaming
                ' either side breaks this loop.
                r.Code = FormatValue(oTable.Rows(i).Item("Fcode"), iDataFormat.dfText, Nothing, -1)
                r.Name = FormatValue(oTable.Rows(i).Item("Fname"), iDataFormat.dfText, Nothing, -1)
                r.CompanyName = FormatValue(oTable.Rows(i).Item("FDWMC"), iDataFormat.dfText, Nothing, -1)
                r.ExpPara.Add("Path", FormatValue(oTable.Rows(i).Item("FPath"), iDataFormat.dfText, Nothing, -1))
                r.ExpPara.Add("Server", FormatValue(oTable.Rows(i).Item("FServer"), iDataFormat.dfText, Nothing, -1))
                r.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FullPath, CStr(oTable.Rows(i).Item("FPath")))
                Accounts.Add(r)
            Next
        End If
        Result = Accounts
        Return Result
    End Function
    '---速达第1版(帐套定义文件)
    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Queries the ACCSET table of the definition file for every set, building each set's data
        ' file path inside the SQL from the directory of sFile.
        Dim Result As DataTable = Nothing
        Dim Sql As String
        ' The server name comes from the registry; when that is empty the local host name is used,
        ' so every row still carries a server value.
        Dim Server As String = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\SD3000\net", "SDServer")
        If Server = "" Then Server = System.Net.Dns.GetHostName()
        Sql = "SELECT distinct ACCSETNAME"
        Sql = Sql & ",ACCSETNAME || '|' || CORPNAME  "
        Sql = Sql & ",CORPNAME "
        ' Builds the data file path; for example, sFile D:\Acc\SETS.DAT and set A01 give
        ' D:\Acc\Data\A01.gdb. Single quotes are doubled so a quote in the directory or server
        ' cannot end the SQL literal.
        Sql = Sql & ",'" & Replace(IO.Path.GetDirectoryName(sFile), "'", "''") & "\Data\' || ACCSETNAME || '.gdb'"
        Sql = Sql & ",'" & Replace(Server, "'", "''") & "'"
        Sql = Sql & " FROM ACCSET "
        Sql = Sql & " order by 1"
        ' MainConn is replaced in two steps, path first and then server, and it stays pointed at
        ' the definition file after this call.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FullPath, sFile)
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, Server)
        CurrentMainConfig.MainConn.CommandText = Sql
        Result = CurrentMainConfig.MainConn.GetDataTable()

        Return Result
    End Function
    '---速达第2版 3.0版做好的2帐软导入到金蝶版
    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' Wraps one data file as a one-row table with the columns GetAccounts reads, using code
        ' 001 and the file name without extension as both the set name and the company name.
        Dim Result As DataTable = Nothing
        Dim dt As New DataTable
        dt.Columns.Add("Fcode")
        dt.Columns.Add("Fname")
        dt.Columns.Add("FDWMC")
        dt.Columns.Add("FPath")
        dt.Columns.Add("FServer")
        Dim dr As DataRow = dt.NewRow
        dr.Item("Fcode") = "001"
        dr.Item("Fname") = Extend.FileOperator.GetFileNameWOExt(sFile)
        dr.Item("FDWMC") = Extend.FileOperator.GetFileNameWOExt(sFile)
        dr.Item("FPath") = sFile
        ' An empty server makes GetYears check that the file exists before it opens it.
        dr.Item("FServer") = ""
        dt.Rows.Add(dr)
        Result = dt
        Return Result
    End Function
    ''' <summary>
    ''' Returns an empty string; GetAccounts sets the company name on each FinRowItem instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        ' Opens the selected set, reads the first accinfo row, and returns every year from the
        ' start year through curryear.
        Dim Result As System.Collections.Generic.List(Of Integer) = Nothing
        Dim begYear As Integer
        Dim Years As New List(Of Integer)

        Dim DefaultYear As Integer
        Dim Path As String = FormatValue(CurrentRowItem.ExpPara.Item("Path"), iDataFormat.dfText, Nothing, -1)
        Dim Server As String = FormatValue(CurrentRowItem.ExpPara.Item("Server"), iDataFormat.dfText, Nothing, -1)
        Dim oTable As New DataTable
        Dim Sql As String
        Dim i As Integer
        ' Only sets with no server are checked for the file; a missing file shows an error box and
        ' returns Nothing.
        If Server = "" Then
            If IO.File.Exists(Path) = False Then
                MsgBox("帐套文件丢失!", MsgBoxStyle.Critical, "")
                Exit Function
            End If
        End If

        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FullPath, Path)
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, Server)
        Sql = "Select * from accinfo"
        CurrentMainConfig.MainConn.CommandText = Sql
        oTable = CurrentMainConfig.MainConn.GetDataTable()
        ' With no accinfo row, Nothing is returned, and the version, start year and BegPeriod keep
        ' their earlier values.
        If oTable.Rows.Count = 0 Then Exit Function

        m_SD_Ver = FormatValue(oTable.Rows(0).Item("version"), iDataFormat.dfText, Nothing, -1)
        ' A text comparison: versions below "3.0" take the start date from the third column by
        ' position, and later ones from startdate.
        If m_SD_Ver < "3.0" Then
            begYear = Year(FormatValue(oTable.Rows(0).Item(2), iDataFormat.dfDATE, Nothing, -1))
        Else
            begYear = Year(FormatValue(oTable.Rows(0).Item("startdate"), iDataFormat.dfDATE, Nothing, -1))
        End If
        m_BegYear = begYear
        DefaultYear = FormatValue(oTable.Rows(0).Item("curryear"), iDataFormat.dfNumber, Nothing, -1)
        ' BegPeriod is always taken from the startdate column, whatever the version.
        BegPeriod = Month(oTable.Rows(0).Item("startdate"))
        ' For example, startdate 2019-04-01 with curryear 2021 gives years 2019, 2020 and 2021 and
        ' BegPeriod 4; if curryear is below the start year the list is empty.
        For i = begYear To DefaultYear
            Years.Add(i)
        Next
        Result = Years
        Return Result
    End Function

    ''' <summary>
    ''' Periods of the start year begin at BegPeriod, which GetYears sets; other years run
    ''' 1 through 12.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim Result As System.Collections.Generic.List(Of Integer) = Nothing
        Dim Period As New List(Of Integer)
        ' With start year 2019 and BegPeriod 4, year 2019 gives periods 4 to 12 and year 2020
        ' gives 1 to 12.
        If CurrentRowItem.Year = m_BegYear Then
            For i As Integer = BegPeriod To 12
                Period.Add(i)
            Next
        Else
            For i As Integer = 1 To 12
                Period.Add(i)
            Next
        End If
        Result = Period
        Return Result
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' ItemConn is rebuilt from MainConn with this set's path and an empty server, and
        ' GetDefineData then supplies the query.
        CurrentRowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FullPath, CStr(CurrentRowItem.ExpPara("Path")))
        CurrentRowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentRowItem.ItemConn, ConnectService.UpdateCate.DataBase, "")
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim RetVal As Boolean = False
        ' The period query comes from GetPeriodSQL with the day period type and 0, and TranData's
        ' result is returned unchanged.
        RetVal = Me.CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Day, 0))
        Return RetVal
    End Function

    Protected Overrides Function TransferProject() As Boolean
        ' No query is built here; an empty SQL string goes to TranData, and its return value is
        ' passed on.
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferProjectType() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function


    Protected Overrides Function TransferAccount() As Boolean
        Dim Sql As String = ""
        ' Maps subject rows to account columns: the first character of subid becomes the category,
        ' dcflag passes through pfn_dc for the direction, and the project count is fixed at 0.
        Sql = "SELECT subid" & AppendColName("AcctCode")
        Sql = Sql & vbCrLf & ",name" & AppendColName("AcctName")
        Sql = Sql & vbCrLf & ",pfn_substr(subid,1,1) " & AppendColName("AcctCate")
        Sql = Sql & vbCrLf & ",pfn_dc(dcflag)" & AppendColName("AcctDC")
        Sql = Sql & vbCrLf & ",0" & AppendColName("AcctProjCount")
        Sql = Sql & vbCrLf & " FROM subject"
        Sql = Sql & vbCrLf & " Order By 1"
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferBalance() As Boolean
        Dim Sql As String = ""
        ' The opening balance is the debit balance minus the credit balance, scaled by pfn_DC of
        ' the account's dcflag, with the quantity fixed at 0.
        Sql = "SELECT b.subid" & AppendColName("AcctCode")
        '---注意：对于负数，金蝶会自动转换，如果直接导入，需要将并数方式改为 最后方式
        Sql = Sql & vbCrLf & ",(pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit)) * pfn_DC(s.dcflag)" & AppendColName("BegBal")
        Sql = Sql & vbCrLf & ",0" & AppendColName("BegQty")
        Sql = Sql & vbCrLf & " FROM balance b inner join subject s on s.subid = b.subid "
        ' When balance has a moneyid column, only rows with moneyid 99 are kept; otherwise the
        ' always-true 1=1 lets the next clause begin with "and" in both cases.
        If CheckTable(CurrentRowItem.ItemConn, "balance", "moneyid") Then
            Sql = Sql & vbCrLf & " where b.moneyid=99 "
        Else
            Sql = Sql & vbCrLf & " where 1=1 "
        End If
        ' yearmon is matched as YYYYMM text. For example, year 2020 with BegPeriod 4 gives
        ' '202004'; years after the start year use period 1. Only that month's row is used as
        ' the opening balance.
        Sql = Sql & vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CInt(IIf(CurrentRowItem.Year = m_BegYear, BegPeriod, 1)), "00") & "'"
        Sql = Sql & vbCrLf & " ORDER BY 1,2"
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        ' Unlike TransferBalance, this sends every period from BegPeriod to EndPeriod of the row,
        ' each with its own debit and credit amounts.
        Dim Sql As String = ""
        ' One query is sent per period. The first period passes False to TranData and later
        ' periods pass True, so the first call must stay distinct.
        For p As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            Sql = "SELECT k.subid" & AppendColName("Code")
            ' The period number is written as a literal column, so each query's rows carry the
            ' period they were read for.
            Sql = Sql & vbCrLf & ", " & p & AppendColName("IntPeriod")
            Sql = Sql & vbCrLf & ",(pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit)) * pfn_DC(k.dcflag)  " & AppendColName("BegBal")
            Sql = Sql & vbCrLf & ",0" & AppendColName("BegQty")
            Sql = Sql & vbCrLf & " ,debit" & AppendColName("DebitBal")
            Sql = Sql & vbCrLf & " ,credit" & AppendColName("CreditBal")
            Sql = Sql & vbCrLf & " ,0" & AppendColName("DebitQty")
            Sql = Sql & vbCrLf & " ,0" & AppendColName("CreditQty")
            Sql = Sql & vbCrLf & " FROM balance b"
            Sql = Sql & vbCrLf & " inner Join subject k on b.subid=k.subid"
            ' Each period is matched as YYYYMM text; for example, year 2020 and period 7 give
            ' '202007'.
            Sql = Sql & vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(p, "00") & "'"
            If CheckTable(CurrentRowItem.ItemConn, "balance", "moneyid") Then
                Sql = Sql & vbCrLf & " and b.moneyid=99"
            End If
            Sql = Sql & vbCrLf & " order by 1,2"
            If Not CurrentTransfer.TranData(Sql, p <> CurrentRowItem.BegPeriod) Then Return False
        Next
        ' This returns False as soon as a TranData call fails, otherwise True.
        Return True
    End Function
    Protected Overrides Function TransferVoucher() As Boolean
        ' Builds one query for all voucher lines dated from the start of BegPeriod to the end of
        ' EndPeriod of the row's year.
        Dim Sql As String = ""
        Sql = "SELECT ''" & AppendColName("Flag")
        Sql = Sql & vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        Sql = Sql & vbCrLf & ",pfn_GetMonth(m.creddate)" & AppendColName("IntPeriod")
        ' Versions above "6.0" by text comparison take the group name from credtype and the number
        ' from credcode; others get a fixed group text and credno.
        If m_SD_Ver > "6.0" Then
            Sql = Sql & vbCrLf & ",t.name" & AppendColName("VchGroup")
            Sql = Sql & vbCrLf & ",m.credcode" & AppendColName("GroupNum")
        Else
            Sql = Sql & vbCrLf & ",'记账凭证'" & AppendColName("VchGroup")
            Sql = Sql & vbCrLf & ",m.credno" & AppendColName("GroupNum")
        End If
        Sql = Sql & vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")
        Sql = Sql & vbCrLf & ",b.subid" & AppendColName("AcctCode")
        Sql = Sql & vbCrLf & ",b.brief" & AppendColName("Summary")
        Sql = Sql & vbCrLf & ",b.debit" & AppendColName("DebitBal")
        Sql = Sql & vbCrLf & ",b.credit" & AppendColName("CreditBal")
        Sql = Sql & vbCrLf & ",0" & AppendColName("DebitQty")
        Sql = Sql & vbCrLf & ",0" & AppendColName("CreditQty")
        Sql = Sql & vbCrLf & ",m.billmaker" & AppendColName("MakeUser")

        Sql = Sql & vbCrLf & " FROM credence m inner join creditem b on m.credid = b.credid"
        If m_SD_Ver > "6.0" Then
            ' The left join keeps vouchers with no matching credtype row, which then get a null
            ' group name.
            Sql = Sql & vbCrLf & " left join credtype t on m.credtypeid = t.id"
        End If
        Sql = Sql & vbCrLf & " where (m.creddate between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        Sql = Sql & vbCrLf & " and '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        ' Ordering by voucher id and then line number keeps each voucher's lines together and in
        ' entry order.
        Sql = Sql & vbCrLf & " order by m.credid,b.fenluno"
        Return CurrentTransfer.TranData(Sql)
    End Function
    ''' <summary>
    ''' Like the project transfers, the inventory transfers build no query and pass an empty SQL
    ''' string to TranData.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferICBal() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferICList() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim Sql As String = ""
        Return Me.CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    ''' <summary>
    ''' Wage data gets no query here either; the empty SQL string goes straight to TranData.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim Sql As String = ""
        Return Me.CurrentTransfer.TranData(Sql)
    End Function
    ''' <summary>
    ''' The fixed-asset category, card and depreciation transfers all pass an empty SQL string and
    ''' return TranData's result.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
End Class
