' Reads a tab-separated export described by the index file LSTABLE.TXT, rewrites five of its
' tables as quoted, comma-separated text files in a temp folder, and then queries tables named
' after those files to feed the base collector's transfer steps. OnLoadDataFile does the
' conversion through OnImport and returns a one-row account table. GetAccounts turns that row into
' a FinRowItem with its own provider. GetYears, GetPeriods and the Transfer functions query
' through CurrentRowItem.ItemConn and build every table name with fn_TBName. Transfer steps with
' no source here pass an empty SQL string to CurrentTransfer.TranData.
Imports System.IO
Imports System.Text
Imports Core
Imports Extend

Public Class LCDBBackTextCVS
    Inherits Std.LibFinCollect

    Protected Overrides Sub Initial()

        CurrentMainConfig.DataBaseType = DataProvider.DbCate.CVSDB
        ' The file picker offers only the index file LSTABLE.TXT, whose path becomes
        ' ConnectParamter.DataBase and is read by GetAccounts.
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("数据文件(*.TXT)", "LSTABLE.TXT", False))
        ' The checkers name exactly the five tables that OnLoadDataFile asks OnImport to write;
        ' ZWKMZD is registered under both 104 and 105, and three tables share 106.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "ZWKMZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "ZWKMJE"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "ZWKMZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "ZWPZFL"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "ZWPZK"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "ZWPZLX"))
    End Sub

    ''' <summary>
    ''' The result is always True, since the second assignment overrides the first.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean

        AutoGet = False
        AutoGet = True

        Return AutoGet

    End Function

    ''' <summary>
    ''' No search parameters are supplied; the result is Nothing.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return Nothing
    End Function

    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        GetAccounts = Nothing
        Dim Accounts = New List(Of Std.FinRowItem)
        Dim dTable As DataTable

        ' Both branches end in OnLoadDataFile, because OnLoadAcctFile only delegates to it, so the
        ' temp-folder conversion runs whichever load mode is set.
        If AccountLoadCate = Std.StdEnum.LoadCate.AutoGet Then
            dTable = OnLoadAcctFile(CurrentMainConfig.ConnectParamter.DataBase)
        Else
            dTable = OnLoadDataFile(CurrentMainConfig.ConnectParamter.DataBase)
        End If
        ' A missing index file yields Nothing from OnLoadDataFile, so the function returns Nothing
        ' rather than an empty list.
        If CheckEmpty(dTable) Then Exit Function
        Dim x As Integer
        For x = 0 To dTable.Rows.Count - 1

            Dim Account = New Std.FinRowItem()
            Dim vConn1 As DataProvider
            ' Each row gets its own provider, built only from the row's DBType and Database with
            ' the other three arguments empty.
            vConn1 = ConnectService.Instance.CreateProvider( _
                                                     dTable.Rows(x).Item("DBType"), _
                                                     dTable.Rows(x).Item("Database"), _
                                                     "", _
                                                     "", _
                                                     "")

            Account.Code = dTable.Rows(x).Item("ZtBh")
            Account.Name = dTable.Rows(x).Item("ZtName")
            Account.CompanyName = dTable.Rows(x).Item("DispName")
            ' ExpPara keeps the provider type and the index file path under the keys "DBType" and
            ' "mDBName".
            Account.ExpPara.Add("DBType", dTable.Rows(x).Item("DBType"))
            Account.ExpPara.Add("mDBName", dTable.Rows(x).Item("Database"))
            Account.ItemConn = vConn1
            Accounts.Add(Account)
        Next

        GetAccounts = Accounts

    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        Return OnLoadDataFile(sFile)

    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing
        ' Without the index file there is nothing to convert, and the caller receives Nothing.
        If Not File.Exists(sFile) Then Exit Function '数据有问题
        Dim ArrTable, m_Table As Object
        Dim sAcctNo As String
        ' ArrTable holds the index file's lines; each line describes one physical data file of a
        ' table.
        ArrTable = OnGetData(sFile)

        Dim m_sDestDir As String
        ' Every run writes into the same folder under the system temp path.
        m_sDestDir = Path.GetTempPath + "LC"
        If Not Directory.Exists(m_sDestDir) Then
            FileOperator.CreateDir(m_sDestDir)
        End If
        ' Entries left by an earlier run are deleted first, so a table missing from this index
        ' cannot be served from an old file; GetFolderName returns the names joined by "|".
        If GetFolderName(m_sDestDir) <> "" Then
            Dim arrFile As Object
            arrFile = Split(GetFolderName(m_sDestDir), "|")
            Dim x As Integer
            For x = 0 To UBound(arrFile)
                File.Delete(m_sDestDir + "\" & arrFile(x))
            Next
        End If

        ' Each call writes ZW-flagged rows for one table into <table>.txt in the temp folder; the
        ' last argument is passed through but not read by OnImport.
        OnImport(m_sDestDir, ArrTable, sFile, "ZW", _
               "ZWKMZD", "科目")
        OnImport(m_sDestDir, ArrTable, sFile, "ZW", _
                    "ZWKMJE", "余额")
        OnImport(m_sDestDir, ArrTable, sFile, "ZW", _
                    "ZWPZFL", "凭证明细")
        OnImport(m_sDestDir, ArrTable, sFile, "ZW", _
                    "ZWPZK", "凭证")
        OnImport(m_sDestDir, ArrTable, sFile, "ZW", _
                    "ZWPZLX", "凭证类型")

        Dim mTable As DataTable
        mTable = New DataTable
        mTable.TableName = "AcctData"
        mTable.Columns.Add("ZtBh")
        mTable.Columns.Add("ZtName")
        mTable.Columns.Add("Database")
        mTable.Columns.Add("DBType")
        ' The DBType column is typed so that it can hold MainConn.ProviderType directly.
        mTable.Columns.Item("DBType").DataType = GetType(Global.System.Data.DbType)
        mTable.Columns.Add("DispName")

        ' Only one row is produced: ZtBh is fixed at "0001", and ZtName and DispName are the file
        ' name without extension, for example "LSTABLE".
        If File.Exists(sFile) Then
            Dim dRow As DataRow
            dRow = mTable.NewRow
            dRow("ZtBh") = "0001"
            dRow("ZtName") = FileOperator.GetFileNameWOExt(sFile)
            dRow("Database") = sFile
            dRow("DBType") = CurrentMainConfig.MainConn.ProviderType
            dRow("DispName") = FileOperator.GetFileNameWOExt(sFile)

            mTable.Rows.Add(dRow)
        End If
        OnLoadDataFile = mTable

        End Function

    ''' <summary>
    ''' Converts one table: it finds the index lines for sTable, writes a quoted header from the
    ''' first match's field list, then appends every listed data file as quoted CSV rows.
    ''' </summary>
    Private Sub OnImport(ByVal m_sDestDir As String, ByVal m_Table As Object, _
                         ByVal sFile As String, _
                         ByVal sFlg As String, ByVal sTable As String, _
                         ByVal sTableName As String)
        ' Any error jumps to Ex, which closes whichever writer is open and leaves a partly written
        ' file behind.
        On Error GoTo Ex
        Dim sSQLCmd, mStr As String
        Dim sCaption As String
        Dim sFN As String
        Dim stemp As String
        Dim m_SW As StreamWriter
        Dim m_SWData As StreamWriter
        Dim sFileName As String
        Dim hFile As Long
        Dim i, j As Integer

        sSQLCmd = ""
        hFile = FreeFile()

        Dim sFileArray() As String, k As Integer
        k = 0

        ReDim sFileArray(0)

        ' UBound - 1 skips the last element, which after a CrLf split is the text after the final
        ' line break.
        For j = 0 To UBound(m_Table) - 1
            ' A line matches when its trimmed first column contains sFlg and its second column
            ' contains sTable; InStr tests for substrings, not equality.
            If (InStr(Split(m_Table(j), vbTab)(0).Trim(), sFlg) <> 0) AndAlso (InStr(Split(m_Table(j), vbTab)(1), sTable) <> 0) Then
                ReDim Preserve sFileArray(k)
                sFileArray(k) = Split(m_Table(j), vbTab)(2)
                If k = 0 Then
                    ' Column 4 of the first match lists the fields; only the first word of each
                    ' comma-separated entry is kept, so "KMBH char(20),KMMC char(60)" becomes
                    ' "KMBH","KMMC".
                    stemp = Split(m_Table(j), vbTab)(4)
                    For i = 0 To UBound(Split(stemp, ","))
                        If i = 0 Then
                            sSQLCmd = """" & Split(Split(stemp, ",")(i), Space(1))(0) & """"
                        Else
                            sSQLCmd = sSQLCmd & ",""" & Split(Split(stemp, ",")(i), Space(1))(0) & """"
                        End If
                    Next
                End If
                k = k + 1
            End If
        Next
        ' With no matching index line there is no header, and the table file is not created.
        If sSQLCmd = "" Then
            Exit Sub
        Else
            sFileName = m_sDestDir + "\" & sTable & ".txt"

            ' The header write overwrites (append False), so the table file starts fresh before
            ' the data files are appended.
            m_SW = New StreamWriter(sFileName, False, Encoding.Default)
            m_SW.WriteLine(sSQLCmd)
            m_SW.Close()
            m_SW = Nothing


            Dim ArrTable As Object
            ArrTable = ""
            For j = 0 To UBound(sFileArray)
                ' Data files sit in a subfolder named sFlg beside the index file, and each is
                ' named by column 2 of its index line.
                ArrTable = OnGetData(FileOperator.GetParentPath(sFile) + "\" + sFlg + "\" + sFileArray(j))

                m_SWData = New StreamWriter(sFileName, True, Encoding.Default)
                For i = 0 To UBound(ArrTable) - 1
                    ' Each tab becomes "," and the line is wrapped in quotes, so a\tb is written
                    ' as "a","b".
                    sSQLCmd = """" & ArrTable(i).ToString().Replace(vbTab, """,""") & """"
                    m_SWData.WriteLine(sSQLCmd)
                Next

                m_SWData.Close()
                m_SWData = Nothing
            Next
        End If
        Exit Sub
Ex:

        If m_SW IsNot Nothing Then m_SW.Close()
        If m_SWData IsNot Nothing Then m_SWData.Close()

    End Sub

    ''' <summary>
    ''' Returns the entry names of sPath joined by "|", or "" for an empty path or a folder with no
    ''' entries.
    ''' </summary>
    Private Function GetFolderName(ByVal sPath As String) As String
        GetFolderName = ""
        If sPath = "" Then Exit Function
        Dim mpath As String
        Dim FileName As String
        mpath = ""
        ' Dir needs the trailing separator to list the folder's contents rather than match the
        ' folder itself.
        If sPath.Substring(sPath.Length - 1, 1) <> "\" Then
            sPath = sPath + "\"
        End If
        ' The Directory attribute makes Dir return subfolders as well as ordinary files; the "."
        ' and ".." entries are filtered out below.
        FileName = Dir(sPath, FileAttribute.Directory)
        Do While FileName <> ""
            If (FileName <> ".") And (FileName <> "..") Then
                If mpath = "" Then
                    mpath = FileName
                Else
                    mpath = mpath + "|" + FileName
                End If
            End If

            ' Dir with no argument continues the enumeration started above and returns "" when it
            ' is exhausted.
            FileName = Dir()
        Loop
        If mpath <> "" Then
            GetFolderName = mpath
        End If

    End Function

    ''' <summary>
    ''' Reads the whole file in the system default encoding and returns its lines as a string array,
    ''' splitting on CrLf only, so any trailing empty element is kept.
    ''' </summary>
    Private Function OnGetData(ByVal sFile As String) As Object
        OnGetData = Nothing

        Dim sr As New StreamReader(sFile, System.Text.Encoding.Default)
        With sr
            OnGetData = .ReadToEnd.Split(New String() {ControlChars.CrLf}, StringSplitOptions.None)
            .Close()
        End With
    End Function
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim sSQLCmd As String

        Dim dTable As DataTable
        Dim i, j As Integer

        GetYears = Nothing
        Dim sYears = New List(Of Integer)
        ' Years are sorted so the first and last rows give the range bounds.
        sSQLCmd = "Select Distinct ZWPZK_KJND " & _
                  " from " & fn_TBName("ZWPZK") & _
                  " Order By 1"
        Me.CurrentRowItem.ItemConn.CommandText = sSQLCmd
        dTable = Me.CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(dTable) Then Exit Function
        ' Only the smallest and largest years are used, so years 2019 and 2021 produce 2019, 2020
        ' and 2021 even if 2020 has no vouchers.
        i = FormatValue(dTable.Rows(0)(0), Enums.iDataFormat.iInteger)
        j = FormatValue(dTable.Rows(dTable.Rows.Count - 1)(0), Enums.iDataFormat.iInteger)

        If i > j Then
            Exit Function
        Else
            For i = i To j
                sYears.Add(i)
            Next
        End If
        Return sYears
    End Function
    ''' <summary>
    ''' Appends "#TXT" and an optional alias; for example, ("ZWKMJE", "a") gives "ZWKMJE#TXT a",
    ''' which addresses the ZWKMJE.txt file that OnImport wrote.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = sTableName & "#TXT"
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim sSQLCmd As String
        Dim dTable As DataTable = Nothing
        Dim i As Integer
        GetPeriods = Nothing
        Dim sPeriods = New List(Of Integer)
        ' int() turns two-digit period strings such as '03' into 3, and only periods of
        ' CurrentRowItem.BegYear are listed.
        sSQLCmd = "Select Distinct int(ZWPZK_KJQJ) " & _
                  " from " & fn_TBName("ZWPZK") & _
                  " where ZWPZK_KJND='" & CurrentRowItem.BegYear & "'"
        Me.CurrentRowItem.ItemConn.CommandText = sSQLCmd
        dTable = Me.CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(dTable) Then Exit Function

        For i = 0 To dTable.Rows.Count - 1
            sPeriods.Add(FormatValue(dTable.Rows(i)(0), Enums.iDataFormat.iInteger))
        Next
        Return sPeriods
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())

    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim sSQLCmd As String
        TransferPeriod = False
        ' The period list comes from the base class as monthly periods, with 0 as the second
        ' argument.
        sSQLCmd = GetPeriodSQL(Enums.ePeriodType.Month, 0)
        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferProject() As Boolean
        Dim sSQLCmd As String = ""
        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQLCmd As String = ""
        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQLCmd As String = ""


        sSQLCmd = "SELECT ZWKMZD_KMBH" & _
                    AppendColName("AcctCode")

        sSQLCmd = sSQLCmd & ",ZWKMZD_KMMC" & _
                    AppendColName("AcctName")

        ' The category is the first character of the account code, so "1001" gives "1".
        sSQLCmd = sSQLCmd & ",left(ZWKMZD_KMBH,1) " & _
                    AppendColName("AcctCate")

        ' ZWKMZD_YEFX '1' maps to ' 1' and anything else maps to '-1'; this same sign is later
        ' multiplied into balances.
        sSQLCmd = sSQLCmd & ",iif(ZWKMZD_YEFX='1',' 1','-1')" & _
                    AppendColName("AcctDC")
        sSQLCmd = sSQLCmd & ",0" & _
                    AppendColName("AcctProjCount")

        sSQLCmd = sSQLCmd & " FROM " & fn_TBName("ZWKMZD")
        sSQLCmd = sSQLCmd & " Order By 1"

        Return CurrentTransfer.TranData(sSQLCmd)

    End Function

    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQLCmd As String = ""

        sSQLCmd = "SELECT M.ZWKMJE_KMBH" & _
             AppendColName("AcctCode")


        sSQLCmd = sSQLCmd & ",M.QCYE" & _
                     AppendColName("BegBal")
        sSQLCmd = sSQLCmd & ",M.QCSL" & _
                     AppendColName("BegQty")


        sSQLCmd = sSQLCmd & " from (SELECT A.ZWKMJE_KMBH"
        ' For period 1 the balance is sign * ZWKMJE_NCYE; otherwise it is sign * (DQYE + DFFS -
        ' JFFS), so 100 + 30 - 50 with YEFX '1' gives 80, and with any other YEFX gives -80.
        If CurrentRowItem.BegPeriod = 1 Then
            sSQLCmd = sSQLCmd & ",iif(B.ZWKMZD_YEFX='1',' 1','-1') * A.ZWKMJE_NCYE AS  QCYE"
        Else
            sSQLCmd = sSQLCmd & ",iif(B.ZWKMZD_YEFX='1',' 1','-1') * (CDBL(A.ZWKMJE_DQYE)+A.ZWKMJE_DFFS-A.ZWKMJE_JFFS) AS  QCYE"
        End If
        sSQLCmd = sSQLCmd & ",0 AS  QCSL"


        sSQLCmd = sSQLCmd & " FROM " & fn_TBName("ZWKMJE", "a") & ""

        sSQLCmd = sSQLCmd & " LEFT join  " & fn_TBName("ZWKMZD", "b") & " on a.ZWKMJE_KMBH=b.ZWKMZD_KMBH"

        sSQLCmd = sSQLCmd & " Where ZWKMJE_KJND='" & CurrentRowItem.Year & "'"
        ' Periods are stored as two-digit text, so BegPeriod 3 is matched as '03'.
        sSQLCmd = sSQLCmd & " and  ZWKMJE_KJQJ='" & CurrentRowItem.BegPeriod.ToString("00") & "') M"


        ' Accounts whose balance and quantity are both zero are dropped.
        sSQLCmd = sSQLCmd & " WHERE CDBL(QCYE)<>0 OR CDBL(QCSL)<>0"
        sSQLCmd = sSQLCmd & " ORDER BY 1"

        Return CurrentTransfer.TranData(sSQLCmd)

    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQLCmd As String = ""
        Dim i As Integer
        ' Each period of the range sends an empty SQL string, and the result is True whatever
        ' TranData returns.
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQLCmd = ""
            CurrentTransfer.TranData(sSQLCmd)
        Next
        Return True
    End Function

    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQLCmd As String = ""


        sSQLCmd = " SELECT ''" & AppendColName("Flag")
        ' ZWPZK_PZRQ is read as yyyymmdd, so "20200315" becomes "2020-03-15".
        sSQLCmd = sSQLCmd & ",left(b.ZWPZK_PZRQ,4)+'-'+mid(b.ZWPZK_PZRQ,5,2)+'-'+right(rtrim(b.ZWPZK_PZRQ),2)" & AppendColName("MakeDate")
        sSQLCmd = sSQLCmd & ",b.ZWPZK_KJQJ" & AppendColName("IntPeriod")
        sSQLCmd = sSQLCmd & ",c.ZWPZLX_LXMC" & AppendColName("VchGroup")
        sSQLCmd = sSQLCmd & ",b.ZWPZK_PZBH" & AppendColName("GroupNum")
        sSQLCmd = sSQLCmd & ",b.ZWPZK_FJZS" & AppendColName("AttachmentCount")
        sSQLCmd = sSQLCmd & ",a.ZWPZFL_KMBH" & AppendColName("AcctCode")
        sSQLCmd = sSQLCmd & ",a.ZWPZFL_ZY" & AppendColName("Summary")

        ' ZWPZFL_JZFX '1' puts the amount and quantity on the debit side and '0' on the credit
        ' side; any other value does the reverse.
        sSQLCmd = sSQLCmd & ",iif(a.ZWPZFL_JZFX='1', a.ZWPZFL_JE, '0')" & AppendColName("DebitBal")
        sSQLCmd = sSQLCmd & ",iif(a.ZWPZFL_JZFX='1', '0', a.ZWPZFL_JE)" & AppendColName("CreditBal")
        sSQLCmd = sSQLCmd & ",iif(a.ZWPZFL_JZFX='1' , a.ZWPZFL_SL , '0')" & AppendColName("DebitQty")
        sSQLCmd = sSQLCmd & ",iif(a.ZWPZFL_JZFX='1' , '0' , a.ZWPZFL_SL)" & AppendColName("CreditQty")
        sSQLCmd = sSQLCmd & ", b.ZWPZK_ZDR" & AppendColName("MakeUser")
        sSQLCmd = sSQLCmd & " FROM (" & fn_TBName("ZWPZFL", "a") & ""
        ' Voucher lines join their header on ZWPZK_PZNM, and the header joins the voucher-type
        ' table on ZWPZK_LXBH to supply VchGroup.
        sSQLCmd = sSQLCmd & " Left join " & fn_TBName("ZWPZK", "b") & " on a.ZWPZFL_PZNM =b.ZWPZK_PZNM)"
        sSQLCmd = sSQLCmd & " Left join " & fn_TBName("ZWPZLX", "c") & " on b.ZWPZK_LXBH=c.ZWPZLX_LXBH"
        sSQLCmd = sSQLCmd & " Where b.ZWPZK_KJND='" & CurrentRowItem.Year & "'"
        ' The text comparison in between works because both bounds and the stored periods are
        ' zero-padded to two digits.
        sSQLCmd = sSQLCmd & " and b.ZWPZK_KJQJ between '" & CurrentRowItem.BegPeriod.ToString("00") & "' and '" & CurrentRowItem.EndPeriod.ToString("00") & "'"
        ' Rows are ordered by period, voucher type, voucher number and then date.
        sSQLCmd = sSQLCmd & " order by 3,4,5,2"

        Return CurrentTransfer.TranData(sSQLCmd)

    End Function

    ''' <summary>
    ''' This step and every transfer step below send an empty SQL string to TranData.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sSQLCmd As String = ""


        sSQLCmd = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function


    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQLCmd As String = ""

        Return CurrentTransfer.TranData(sSQLCmd)
    End Function

End Class
