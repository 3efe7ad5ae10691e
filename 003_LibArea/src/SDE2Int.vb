' Connects the collector to an Interbase accounting database and turns its tables into SQL text
' for each kind of financial data. InstallResults or AutoGet finds the database path. GetAccounts
' turns that path into FinRowItem rows, and each row's ExpPara carries Path and sServer. GetYears
' reconnects with those values. GetYears must run before GetPeriods and TransferBalance, because
' it stores the start year and start month in fields that those methods read. Each loading step
' rebuilds CurrentMainConfig.MainConn from the file name first and the server second before it
' queries.
Imports System.IO
Imports System.Data
Imports System.Data.Odbc
Imports Extend.FileOperator
Imports Extend.Validation
Imports Std
Imports Core


''' <summary>
''' Each Transfer override passes one SQL text to CurrentTransfer.TranData and returns its Boolean
''' result.
''' </summary>
Public Class SDE2Int
    Inherits LibFinCollect

    ''' <summary>
    ''' Server name used for connections, where an empty value means a local install. InstallResults
    ''' sets it, and OnLoadAcctFile replaces an empty value with the host name and writes it into
    ''' every account row.
    ''' </summary>
    Private sServer As String
    ''' <summary>
    ''' First year of the selected account set, read from AccInfo by GetYears. GetPeriods and
    ''' TransferBalance compare CurrentRowItem.Year against it.
    ''' </summary>
    Private iBegYear As Integer
    ''' <summary>
    ''' Start month read from AccInfo by GetYears. It is the first period of the start year and the
    ''' opening-balance month that TransferBalance uses for that year.
    ''' </summary>
    Private BegPeriod As Integer

    ''' <summary>
    ''' Sets Interbase as the database type and adds two search filters, one for account-set files
    ''' and one for plain .gdb files. It then registers checkers per module, each pairing a numeric
    ''' code with a table name used by the queries below, or with an empty name.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Interbase

        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("速达帐套文件 (SDACCSET*.*)", "*ACCSET*.*", False))
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("速达数据文件 (*.gdb)", "*.gdb", False))

        With CurrentMainConfig.CheckService
            .GLChecker.Add(New Checker(104, "subject"))
            .GLChecker.Add(New Checker(105, "balance"))
            .GLChecker.Add(New Checker(105, "subject"))
            .GLChecker.Add(New Checker(110, "balance"))
            .GLChecker.Add(New Checker(110, "subject"))
            .GLChecker.Add(New Checker(101, ""))
            .GLChecker.Add(New Checker(108, "Client"))
            .GLChecker.Add(New Checker(108, "Vendor"))
            .GLChecker.Add(New Checker(109, "Client"))
            .GLChecker.Add(New Checker(109, "Vendor"))
            .GLChecker.Add(New Checker(106, "credence"))
            .GLChecker.Add(New Checker(106, "creditem"))
            .GLChecker.Add(New Checker(106, "Client"))
            .GLChecker.Add(New Checker(106, "Vendor"))
            .GLChecker.Add(New Checker(106, "credtype"))
            .GLChecker.Add(New Checker(106, "subject"))
            .ICChecker.Add(New Checker(206, ""))
            .ICChecker.Add(New Checker(204, ""))
            .ICChecker.Add(New Checker(209, ""))
            .ICChecker.Add(New Checker(201, ""))
            .ICChecker.Add(New Checker(203, ""))
            .ICChecker.Add(New Checker(207, ""))
            .ICChecker.Add(New Checker(210, ""))
            .ICChecker.Add(New Checker(205, ""))
            .ICChecker.Add(New Checker(202, ""))
            .FAChecker.Add(New Checker(404, ""))
            .FAChecker.Add(New Checker(401, ""))
            .FAChecker.Add(New Checker(406, ""))
            .WageChecker.Add(New Checker(301, ""))
        End With


    End Sub

    ''' <summary>
    ''' Looks for E2AccSet inside the folder given by the current search result and, when the file
    ''' exists, makes it the database path. An empty parameter leaves the configuration untouched.
    ''' The result is False on every path, so setting the path is its only effect.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim Ret As Boolean = False

        Dim sFile As String = CurrentSearchResult.Parameter
        If Not CheckEmpty(sFile) Then
            sFile += "\E2AccSet"
            If File.Exists(sFile) Then
                CurrentMainConfig.ConnectParamter.DataBase = sFile
            End If

        End If



        Ret = False
        Return Ret
    End Function

    ''' <summary>
    ''' Walks the subkeys of a software key under HKEY_LOCAL_MACHINE. Only the first subkey whose
    ''' name contains E2 is examined, and the loop ends there whether or not a file was found. At
    ''' most one SearchParameter is returned, labelled with that key name plus (Interbase).
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim Ret As List(Of SearchParameter) = Nothing
        Dim List As New List(Of SearchParameter)
        Dim tEntity, sFile As String
        Dim tHash As New Hashtable
        Dim ltCompany As New ArrayList
        Dim begpos, lastpos As Long


        sFile = ""
        tEntity = ""
        Dim keys As String()

        keys = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData")

        ' Probes in order: standalone install, server install, then client install. The first two
        ' mean the database is local, so sServer becomes empty.
        For begpos = 0 To keys.Length - 1
            tEntity = CStr(FormatValue(keys(begpos), iDataFormat.String, Nothing, -1))
            If tEntity Like "*E2*" Then
                sFile = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\" & keys(begpos) & "\E2.Single", "SetupPath") & "\E2AccSet")
                If File.Exists(sFile) Then
                    sServer = ""
                    Exit For
                End If
                sFile = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\" & keys(begpos) & "\E2.Server", "SetupPath") & "\E2AccSet")
                If File.Exists(sFile) Then
                    sServer = ""
                    Exit For
                End If

                ' A client install is looked for through SDE2.ini, whose Login section names the
                ' remote server in RemoteServer.
                sFile = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\" & keys(begpos) & "\E2.Client", "SetupPath") & "\SDE2.ini")
                If File.Exists(sFile) Then
                    sServer = Extend.FileOperator.ReadProFile(sFile, "Login", "RemoteServer")

                    Dim fvalues As String()

                    fvalues = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData", sServer)

                    ' Takes the first key that yields a non-empty SetupPath for that server and
                    ' points sFile at E2AccSet beneath it. If none does, sFile keeps the ini path.
                    For lastpos = 0 To fvalues.Length - 1
                        sFile = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\" & fvalues(lastpos) & "\E2.Server\SetupPath", sServer))
                        If sFile <> "" Then
                            sFile += "\E2AccSet"
                            Exit For
                        End If
                    Next

                End If
                Exit For
            End If

        Next
        ' tEntity still holds the last key inspected, so this is true only when the loop stopped
        ' on an E2 key. sFile is then whatever the last probe left in it.
        If tEntity Like "*E2*" Then
            List.Add(New SearchParameter(tEntity & "(Interbase)", sFile))
        End If
        Ret = List
        Return Ret
    End Function


    ''' <summary>
    ''' Builds one FinRowItem per account set, choosing the loader by AccountLoadCate: an
    ''' account-set file can give many rows, a plain data file gives one. Returns Nothing, not an
    ''' empty list, when no database is set or the loader returns an empty table.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim Ret As List(Of FinRowItem) = Nothing
        Dim List As New List(Of FinRowItem)

        Dim tb As DataTable = Nothing

        If CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then Return Ret
        Dim i As Integer
        Dim tRow As FinRowItem

        If MyBase.AccountLoadCate = StdEnum.LoadCate.Account Then
            tb = OnLoadAcctFile(CurrentMainConfig.ConnectParamter.DataBase)
            If CheckEmpty(tb) Then GoTo CatchLine


            ' Columns are read by position from OnLoadAcctFile: 0 is ACCSETNAME, 2 is CORPNAME, 3
            ' is the built .gdb path and 4 is the server. Column 1, the name|company text, is not
            ' read.
            For i = 0 To tb.Rows.Count - 1
                tRow = New FinRowItem
                tRow.Code = CStr(tb.Rows(i).Item(0))
                tRow.Name = CStr(tb.Rows(i).Item(2))
                tRow.CompanyName = CStr(tb.Rows(i).Item(2))
                tRow.ExpPara.Add("Path", tb.Rows(i).Item(3))
                tRow.ExpPara.Add("sServer", tb.Rows(i).Item(4))
                List.Add(tRow)
            Next

        Else
            tb = OnLoadDataFile(CurrentMainConfig.ConnectParamter.DataBase)
            If CheckEmpty(tb) Then GoTo CatchLine


            ' Columns are read by name from the one-row table built in OnLoadDataFile. FormatValue
            ' turns the path and server into strings.
            For i = 0 To tb.Rows.Count - 1
                tRow = New FinRowItem
                tRow.Code = CStr(tb.Rows(i).Item("Fcode"))
                tRow.Name = CStr(tb.Rows(i).Item("Fname"))
                tRow.CompanyName = CStr(tb.Rows(i).Item("Fname"))
                tRow.ExpPara.Add("Path", FormatValue(tb.Rows(i).Item("FPath"), iDataFormat.String, Nothing, -1))
                tRow.ExpPara.Add("sServer", FormatValue(tb.Rows(i).Item("FServer"), iDataFormat.String, Nothing, -1))
                List.Add(tRow)
            Next

        End If

        Ret = List

CatchLine:
        Return Ret
    End Function

     ''' <summary>
     ''' Lists each account set whose DELFLAG is 'False', with a data file path that the query
     ''' itself builds as the folder of sFile plus Data\ACCSETNAME.gdb. For example, with sFile
     ''' X\E2AccSet and a set named A1, that column is X\Data\A1.gdb.
     ''' </summary>
     Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim Ret As DataTable = Nothing
         Dim strsql As String
         ' An empty server is replaced by the host name. The change stays in the field and is
         ' written into every row of the result.
         If sServer = "" Then
            sServer = System.Net.Dns.GetHostName
        End If
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FileName, sFile)
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Server, sServer)

        strsql = "SELECT distinct ACCSETNAME"
        strsql += ",ACCSETNAME || '|' || CORPNAME  "
        strsql += ",CORPNAME,'"
        ' Single quotes in the folder and the server name are doubled so they stay inside the SQL
        ' string literals.
        strsql += Replace(Path.GetDirectoryName(sFile), "'", "''") & "\Data\' || ACCSETNAME || '.gdb'"
        strsql += ",'" & Replace(sServer, "'", "''") & "'"
        strsql += ",0"
        strsql += " FROM ACCSET "

        strsql += " WHERE DELFLAG='False' "
        strsql += " order by 1"
        CurrentMainConfig.MainConn.CommandText = strsql
        Ret = CurrentMainConfig.MainConn.GetDataTable


        Return Ret
    End Function


    ''' <summary>
    ''' Treats sFile as one standalone data file and returns a one-row table shaped for GetAccounts,
    ''' or Nothing if the file does not exist. The company name comes from AccInfo.CORPNAME; when
    ''' that is empty, the file name without extension is used in both name columns.
    ''' </summary>
    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim Ret As New DataTable

        Dim iRow As DataRow
        Dim sCorp As String
        Dim tb As DataTable = Nothing
        If Not File.Exists(sFile) Then
            Return tb
        End If

        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FileName, sFile)
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Server, sServer)

        CurrentMainConfig.MainConn.CommandText = "select CORPNAME from AccInfo"
        sCorp = CStr(CurrentMainConfig.MainConn.GetValue)

        With Ret
            .Columns.Add("Fcode")
            .Columns.Add("Fname")
            .Columns.Add("FDWMC")
            .Columns.Add("FPath")
            .Columns.Add("FServer")

            iRow = Ret.NewRow
            iRow.Item("Fcode") = "001"
            iRow.Item("Fname") = IIf(sCorp = "", GetFileNameWOExt(sFile), sCorp)
            iRow.Item("FDWMC") = IIf(sCorp = "", GetFileNameWOExt(sFile), sCorp)
            iRow.Item("FPath") = sFile
            ' An empty FServer marks the row as local, so GetYears will require the file to exist
            ' on disk.
            iRow.Item("FServer") = ""
            .Rows.Add(iRow)

            tb = Ret
        End With


        Return tb
    End Function

    Protected Overrides Function GetCompanyName() As String
        Dim Ret As String = ""


        Return Ret
    End Function

    ''' <summary>
    ''' Reconnects with the Path and sServer stored on the chosen row and lists every year from
    ''' AccInfo StartYear to CurrYear inclusive. For example, a start of Y and a current year of Y+2
    ''' gives three entries. It also stores the start year and start month in fields read later by
    ''' other methods. Returns Nothing if a local file is missing or either year is not positive.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim Ret As List(Of Integer) = Nothing

        Dim i, iEndYear, BegMonth, EndMonth As Integer
        Dim tb As New DataTable
        Dim List As New List(Of Integer)

        Dim sFile As String = CStr(CurrentRowItem.ExpPara.Item("Path"))
        ' This local variable hides the sServer field, so the field keeps its value here.
        Dim sServer As String = CStr(CurrentRowItem.ExpPara.Item("sServer"))
        ' Only a row with an empty server has its path checked on disk.
        If CStr(sServer) = "" Then
            If Not File.Exists(sFile) Then GoTo CatchLine
        End If

        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.FileName, sFile)
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Server, sServer)


        iBegYear = CInt(SD_Option("StartYear"))
        iEndYear = CInt(SD_Option("CurrYear"))
        BegMonth = CInt(SD_Option("StartMon"))
        EndMonth = CInt(SD_Option("CurrMon"))
        BegPeriod = BegMonth

        If iBegYear <= 0 Or iEndYear <= 0 Then
            GoTo CatchLine
        End If

        For i = iBegYear To iEndYear
            List.Add(i)
        Next

        Ret = List

CatchLine:
        Return Ret
    End Function

    ''' <summary>
    ''' Reads the column named by sKey from AccInfo by placing it directly in the select list.
    ''' Returns the first cell of the first row, or an empty string when no row comes back.
    ''' </summary>
    Private Function SD_Option(ByVal sKey As String) As String
        CurrentMainConfig.MainConn.CommandText = "Select " & sKey & " from AccInfo"
        Dim tb As DataTable = CurrentMainConfig.MainConn.GetDataTable
        If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
            Return ""
        Else
            Return CStr(tb.Rows(0).Item(0))
        End If
    End Function

    ''' <summary>
    ''' In the start year the list runs from the stored start month to 12, otherwise from 1 to 12. A
    ''' start month of 4 gives periods 4 through 12, nine entries. The result depends on GetYears
    ''' having set iBegYear and BegPeriod for the same account set.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim Ret As List(Of Integer) = Nothing
        Dim i, iYear As Integer
        Dim List As New List(Of Integer)
        iYear = CurrentRowItem.Year

        If iBegYear = iYear Then
            For i = BegPeriod To 12
                List.Add(i)
            Next
        Else
            For i = 1 To 12
                List.Add(i)
            Next
        End If

        Ret = List

        Return Ret
    End Function


    Protected Overrides Function TransferDefine() As Boolean
        ' Passes whatever GetDefineData returns straight to the transfer.
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim Ret As Boolean = False
        ' Uses the base class period query built for the pe1_12 layout, with 0 as the second
        ' argument.
        Ret = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.pe1_12, 0))

        Return Ret
    End Function
    ''' <summary>
    ''' Turns clients and vendors into projects of two types: type '1' rows take ClientNo and type
    ''' '2' rows take VendorNo. Both are named by shortname, sit at level 1 as detail rows and have
    ''' no parent. Column aliases appear only in the first select, since a union takes its column
    ''' names from its first branch. Ordering by type, then code, keeps each type's projects
    ''' together.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim strsql As String = ""
        strsql = " SELECT '1'" & AppendColName("ProjTypeCode")
        strsql &= vbCrLf & "," & SD_Cast("ClientNo") & AppendColName("ProjCode")
        strsql &= vbCrLf & "," & SD_Cast("shortname") & AppendColName("ProjName")
        strsql &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        strsql &= vbCrLf & ",1" & AppendColName("ProjLevel")
        strsql &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        strsql &= vbCrLf & " FROM Client "


        strsql &= vbCrLf & vbCrLf & " union all" & vbCrLf
        strsql &= vbCrLf & " SELECT '2'"
        strsql &= vbCrLf & "," & SD_Cast("VendorNo")
        strsql &= vbCrLf & "," & SD_Cast("shortname")
        strsql &= vbCrLf & ",'',1,1"
        strsql &= vbCrLf & " FROM Vendor "

        strsql &= vbCrLf & vbCrLf & " Order by 1,2"

        Return CurrentTransfer.TranData(strsql)
    End Function
    ''' <summary>
    ''' Wraps a column or literal in a cast to varchar(40) so union branches agree in type and
    ''' length. For example, ClientNo becomes cast(ClientNo as varchar(40)).
    ''' </summary>
    Private Function SD_Cast(ByVal sFeild As String) As String
        Dim Ret As String
        Ret = "cast(" & sFeild & " as varchar(40))"

        Return Ret
    End Function
    ''' <summary>
    ''' Emits the two project types, one row each, from Client and Vendor. Distinct collapses each
    ''' table's rows into one, so a type appears only when its table has at least one row. The codes
    ''' '1' and '2' match TransferProject.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim strsql As String = ""
        strsql &= vbCrLf & " SELECT distinct '1'" & AppendColName("ProjTypeCode")
        strsql &= vbCrLf & "," & SD_Cast("'客户核算'") & AppendColName("ProjTypeName")
        strsql &= vbCrLf & " FROM Client"

        strsql &= vbCrLf & vbCrLf & " union all" & vbCrLf
        strsql &= vbCrLf & " SELECT distinct '2'"
        strsql &= vbCrLf & "," & SD_Cast("'供应商核算'")
        strsql &= vbCrLf & " FROM Vendor "

        strsql &= vbCrLf & " ORDER BY 1"

        Return CurrentTransfer.TranData(strsql)
    End Function

    ''' <summary>
    ''' Maps each subject row to an account, taking the category from the first character of subcode
    ''' through pfn_substr and the direction from dcflag through pfn_DC.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim strsql As String = ""
        strsql = "SELECT subcode" & AppendColName("AcctCode")
        strsql &= vbCrLf & ",name" & AppendColName("AcctName")
        strsql &= vbCrLf & ",pfn_substr(subcode,1,1) " & AppendColName("AcctCate")
        strsql &= vbCrLf & ",pfn_DC(dcflag)" & AppendColName("AcctDC")
        strsql &= vbCrLf & ",cast(paytype/2 as integer)" & AppendColName("AcctProjCount")
        ' Multiplying paytype by 11 repeats its digit, and taking characters from position 2
        ' leaves that digit as text. For example, paytype 2 gives 22 and then "2", which is the
        ' vendor type code emitted by TransferProjectType.
        strsql &= vbCrLf & ",substr(cast((paytype * 11) as varchar(2)),2,2)" & AppendColName("AcctProjTypeCode1")
        strsql &= vbCrLf & " FROM subject"

        strsql &= vbCrLf & " Order By 1"

        Return CurrentTransfer.TranData(strsql)
    End Function

    ''' <summary>
    ''' Builds opening balances for one month in three union branches. The first holds subject
    ''' balances with both project codes empty, the second client balances with ProjCode1 from
    ''' ClientNo, and the third vendor balances with ProjCode2 from VendorNo. Amounts are debit
    ''' minus credit, each passed through pfn_NVN, multiplied by pfn_DC of the subject's dcflag.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim strsql As String = ""

        strsql = "SELECT k.subcode" & AppendColName("AcctCode")
        Dim cc As Integer
        Dim iresult As Boolean
        ' Adds one empty project-code column per pass, two in all, so the first branch has as many
        ' columns as the client and vendor branches.
        For cc = 1 To 2
            strsql &= vbCrLf & "," & SD_Cast("''")
            Select Case cc
                Case 1
                    strsql &= vbCrLf & AppendColName("ProjCode1")
                Case 2
                    strsql &= vbCrLf & AppendColName("ProjCode2")
                Case 3
                    strsql &= vbCrLf & AppendColName("ProjCode3")
                Case 4
                    strsql &= vbCrLf & AppendColName("ProjCode4")
                Case 5
                    strsql &= vbCrLf & AppendColName("ProjCode5")
                Case 6
                    strsql &= vbCrLf & AppendColName("ProjCode6")
            End Select
        Next
        strsql &= vbCrLf & ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit))" & AppendColName("BegBal")
        strsql &= vbCrLf & ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdamt) - pfn_NVN(b.bcamt))  " & AppendColName("BegQty")

        strsql &= vbCrLf & " FROM balance b"
        strsql &= vbCrLf & " inner Join subject k on b.subid=k.id"
        ' For the start year this uses the BegPeriod field set by GetYears, not
        ' CurrentRowItem.BegPeriod; later years use period 1. yearmon is
        ' the four-digit year followed by the two-digit month, so start month 4 gives a suffix of
        ' "04".
        strsql &= vbCrLf & " where b.yearmon = '" & Format(Me.CurrentRowItem.Year, "0000") & Format(CInt(IIf(Me.CurrentRowItem.Year = iBegYear, Me.BegPeriod, 1)), "00") & "'"

        strsql &= vbCrLf & vbCrLf & " union all" & vbCrLf
        strsql &= vbCrLf & " SELECT k.subcode"
        strsql &= vbCrLf & "," & SD_Cast("c.ClientNo")
        strsql &= vbCrLf & "," & SD_Cast("''")
        strsql &= vbCrLf & ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit)) "
        ' Client and vendor rows carry a zero quantity cast to double precision so this column's
        ' type agrees with the first branch.
        strsql &= vbCrLf & ",cast(0 as DOUBLE PRECISION)"
        strsql &= vbCrLf & " FROM  ClientBala b"
        strsql &= vbCrLf & " inner Join subject k on b.subid=k.id"
        strsql &= vbCrLf & " inner Join Client c on b.Clientid=c.Clientid"
        strsql &= vbCrLf & " where b.yearmon = '" & Format(Me.CurrentRowItem.Year, "0000") & Format(CInt(IIf(Me.CurrentRowItem.Year = iBegYear, Me.BegPeriod, 1)), "00") & "'"

        strsql &= vbCrLf & vbCrLf & " union all" & vbCrLf
        strsql &= vbCrLf & " SELECT k.subcode"
        strsql &= vbCrLf & "," & SD_Cast("''")
        strsql &= vbCrLf & "," & SD_Cast("v.VendorNo")
        strsql &= vbCrLf & ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit)) "
        strsql &= vbCrLf & ",cast(0 as DOUBLE PRECISION)"
        strsql &= vbCrLf & " FROM VendorBALA b"
        strsql &= vbCrLf & " inner Join subject k on b.subid=k.id"
        strsql &= vbCrLf & " inner Join Vendor v on b.VendorID=v.VendorID"
        strsql &= vbCrLf & " where yearmon = '" & Format(Me.CurrentRowItem.Year, "0000") & Format(CInt(IIf(Me.CurrentRowItem.Year = iBegYear, Me.BegPeriod, 1)), "00") & "'"

        ' The loop below appends ,2 and ,3, so the final clause is order by 1,2,3: account code,
        ' then client code, then vendor code.
        strsql &= vbCrLf & " order by 1"
        For cc = 1 To 2
            strsql &= vbCrLf & "," & CStr(cc + 1)
        Next
        strsql &= vbCrLf & " "
        iresult = CurrentTransfer.TranData(strsql)
        Return iresult

    End Function

    ''' <summary>
    ''' Sends one query per period from the row's BegPeriod to EndPeriod. Each query reads that
    ''' month's balance rows and includes the period number as a literal column. For period 3 of
    ''' year Y, the filter is yearmon equal to Y followed by 03.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strsql As String = ""
        Dim ii As Integer
        Dim Ret As Boolean = True
        ' One query is sent per period. The first period uses the plain call and later ones pass
        ' True, so the first call must stay first. The function returns False if any period fails.
        For ii = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            strsql = "SELECT k.subcode" & AppendColName("Code")
            strsql &= vbCrLf & ", " & CStr(ii) & AppendColName("IntPeriod")
            strsql &= vbCrLf & ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdebit) - pfn_NVN(b.bcredit))  " & AppendColName("BegBal")
            strsql &= vbCrLf & ",pfn_DC(k.dcflag) * (pfn_NVN(b.bdamt) - pfn_NVN(b.bcamt))  " & AppendColName("BegQty")
            strsql &= vbCrLf & ",pfn_NVN(b.bdebit)" & AppendColName("DebitBal")
            strsql &= vbCrLf & ",pfn_NVN(b.bcredit)" & AppendColName("CreditBal")
            strsql &= vbCrLf & ",pfn_NVN(b.bdamt)" & AppendColName("DebitQty")
            strsql &= vbCrLf & ",pfn_NVN(b.bcamt)" & AppendColName("CreditQty")

            strsql &= vbCrLf & " FROM balance b"
            strsql &= vbCrLf & " inner Join subject k on b.subid=k.id"
            strsql &= vbCrLf & " where b.yearmon = '" & Format(Me.CurrentRowItem.Year, "0000") & Format(ii, "00") & "'"
            If ii = CurrentRowItem.BegPeriod Then
                Ret = CurrentTransfer.TranData(strsql) And Ret
            Else
                Ret = CurrentTransfer.TranData(strsql, True) And Ret
            End If
        Next
        Return Ret
    End Function

    ''' <summary>
    ''' Lists every voucher line whose voucher date falls between the dates Common.GetBegDate and
    ''' Common.GetEndDate return for the row's year and its start and end periods.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strsql As String = ""
        strsql = "SELECT m.credid" & AppendColName("Flag")
        strsql &= vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        ' yearmon holds four year digits followed by two month digits, so the text from position 5
        ' is the month, used as the period.
        strsql &= vbCrLf & ",pfn_substr(m.yearmon,5,6)" & AppendColName("IntPeriod")
        strsql &= vbCrLf & ",t.name" & AppendColName("VchGroup")
        strsql &= vbCrLf & ",m.credno" & AppendColName("GroupNum")
        strsql &= vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")
        strsql &= vbCrLf & ",k.subcode" & AppendColName("AcctCode")
        strsql &= vbCrLf & ",c.ClientNo" & AppendColName("ProjCode1")
        strsql &= vbCrLf & ",v.VendorNo" & AppendColName("ProjCode2")
        strsql &= vbCrLf & ",b.brief" & AppendColName("Summary")
        strsql &= vbCrLf & ",b.debit" & AppendColName("DebitBal")
        strsql &= vbCrLf & ",b.credit" & AppendColName("CreditBal")
        strsql &= vbCrLf & ",0" & AppendColName("DebitQty")
        strsql &= vbCrLf & ",0" & AppendColName("CreditQty")
        strsql &= vbCrLf & ",m.BILLMAKER" & AppendColName("MakeUser")

        strsql &= vbCrLf & " FROM credence m"
        strsql &= vbCrLf & " inner Join creditem b on m.credid = b.credid"
        strsql &= vbCrLf & " inner Join subject k on b.subid=k.id"
        strsql &= vbCrLf & " inner Join credtype t on m.credtypeid = t.credtypeid"
        ' Left joins keep lines without a client or vendor, and their project codes come back
        ' null. The inner joins drop lines whose subject or voucher type has no match.
        strsql &= vbCrLf & " left Join Client c on b.Clientid=c.Clientid"
        strsql &= vbCrLf & " left Join VENDOR v on b.Vendorid=v.Vendorid"

        strsql &= vbCrLf & " Where m.creddate between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        strsql &= vbCrLf & " and '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
        ' Sorting by month, voucher type, voucher number and then b.fenluno keeps each voucher's
        ' lines together in a fixed order.
        strsql &= vbCrLf & " order by m.yearmon,m.credtypeid,m.credno,b.fenluno"


        Return CurrentTransfer.TranData(strsql)
    End Function
#Region "进销存"

    Protected Overrides Function TransferICCate() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim strsql As String = ""
        strsql = ""

        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferICItem() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferICStock() As Boolean
        Dim strsql As String = ""


        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferICBussType() As Boolean
        Dim strsql As String = ""


        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferICBal() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferICList() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function

#End Region
    Protected Overrides Function TransferWage() As Boolean
        Dim strsql As String = ""


        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strsql As String = ""


        Return CurrentTransfer.TranData(strsql)
    End Function


    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim strsql As String = ""

        Return CurrentTransfer.TranData(strsql)
    End Function
End Class
