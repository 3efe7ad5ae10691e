' Reads a single-user ledger database and feeds its contents, as SQL text, into the shared
' LibFinCollect collection flow. Initial registers the file filters and check codes, and
' InstallResults looks in the registry for the install folder. GetAccounts lists account sets in
' one of two ways: from an index file, giving one row per live set with its own data-file
' connection, or from a single data file, giving one row. GetYears repoints MainConn to the chosen
' set and reads its start and current year and month from AM_SYSPARAM into the class fields;
' GetPeriods builds its month list from those fields, so it must run after GetYears. The Transfer
' methods build queries over vouchers, voucher lines and accounts and hand them to
' CurrentTransfer.TranData, and TransferBalanceFull also creates per-period views that it drops
' afterwards.
Imports System.IO
Imports Core
Imports Core.DataProvider
Imports Extend

''' <summary>
''' 速达，单机版，操作记录文件，*.gdb
''' SDACCSET*.*
''' RemoteDBDir
'''   Installkey=&lt;install-key&gt;
''' </summary>
Public Class SD5000Int
    Inherits Std.LibFinCollect

    ''' <summary>
    ''' GetYears fills these four fields together from the set's system parameters. GetPeriods reads
    ''' the start year and start month, so its range is correct only after GetYears has run for the
    ''' same account. iEndYear is the upper bound of the year list.
    ''' </summary>
    Dim iBegYear As Integer
    Dim iEndYear As Integer
    Dim iBegPeriod As Integer
    Dim iEndPeriod As Integer

    Protected Overrides Sub Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SuperDataCE

        ' 文件浏览查询条件
        Me.CurrentMainConfig.ConnectParamter _
        .SearchFilters.Add(New Std.SearchFilter("速达帐套文件 (SDACCSET*.*)", "SDACCSET*.*", False))

        Me.CurrentMainConfig.ConnectParamter _
        .SearchFilters.Add(New Std.SearchFilter("速达数据文件 (*.gdb)", "*.gdb", False))

        '总账
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "AL_SUBJECT"))
        ' Each checker pairs a numeric code with a table name. A table may appear under several
        ' codes, as AL_SUBJECT does here under 104, 105 and 106. An empty name, as with 101, adds
        ' a code with no table.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "AL_SUBJECT"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "AA_CRED"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "AA_CREDITEM"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "L_TRADER"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "L_EMPLOY"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "L_GOODS"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "sBD_Accsubj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "subject"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, ""))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_TRADER"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_DEPARTMENT"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_EMPLOY"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_GOODS"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "AL_PROJECT"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_TRADER"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_DEPARTMENT"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_EMPLOY"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_GOODS"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "AL_PROJECT"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AA_CRED"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AA_CREDITEM"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AL_SUBJECT"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AL_CREDTYPE"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "L_TRADER"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "L_EMPLOY"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "L_GOODS"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "M_OPERATOR"))

        '进销存
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, ""))
        ' Inventory, fixed-asset and wage checkers carry codes only, each with an empty table
        ' name.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, ""))

        '固定资产
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, ""))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, ""))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, ""))

        '工资
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, ""))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim rList As List(Of Std.SearchParameter) = Nothing
        Dim i As Long
        Dim j As Long
        Dim list As New List(Of Std.SearchParameter)
        Dim sCode As String = ""
        Dim sPath As String = ""
        Dim sFound As String = ""
        ' Each subkey under Software\SuperData in the local-machine hive is a candidate install.
        ' FormatValue normalizes its name before the 5000 pattern test.
        Dim sSD() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData")
        For i = 0 To sSD.Length - 1
            sCode = FormatValue(sSD(i))
            If sCode Like "*5000*" Then
                ' A later matching key overwrites an earlier one. Unless the loop exits early, the
                ' last match in enumeration order is the one reported.
                sFound = sCode
                Dim sVer() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\" & sSD(i))
                ' The version check compares strings, not numbers: a first subkey named 2.5
                ' qualifies and 3.0 does not. An install with no subkeys also qualifies. Installs
                ' at or above the threshold leave sPath as it was.
                If sVer.Length = 0 OrElse sVer(0) < "2.8" Then
                    If sVer.Length > 0 Then
                        ' The remote data folder is always read from the fixed SD5000\net key,
                        ' whichever matching key is being handled.
                        sPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\SD5000\net", "RemoteDBDir")
                        If sPath = "" Then
                            ' When no remote folder is set, the program's App Paths entry supplies
                            ' the install folder instead; the first key whose name contains SD5000
                            ' is used.
                            Dim sKeys() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths")
                            For j = 0 To sKeys.Length - 1
                                If sKeys(j) Like "*SD5000*" Then
                                    sPath = CType(RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & sKeys(j), "Path"), String)
                                    Exit For
                                End If
                            Next
                        Else
                            ' A non-empty remote folder ends the search over all SuperData keys,
                            ' so this key's code and folder are the ones returned.
                            Exit For
                        End If
                    Else
                        sPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\SD5000\net", "RemoteDBDir")
                    End If
                End If
            End If
        Next
        ' A search parameter is added only when a code containing 5000 was found.
        If sFound <> "" Then
            ' At most one parameter is returned. sPath may still be empty if neither the registry
            ' value nor an App Paths entry was found.
            list.Add(New Std.SearchParameter(sFound, sPath))
        End If
        rList = list
        Return rList
    End Function

    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim rList As List(Of Std.FinRowItem) = Nothing
        Dim list As New List(Of Std.FinRowItem)
        Dim dt As DataTable = Nothing, i As Integer, row As Std.FinRowItem
        ' Without a selected database path there is nothing to read, and the caller gets Nothing
        ' rather than an empty list.
        If CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then
            Return Nothing
        End If

        ' AccountLoadCate picks the source. ForFile treats the path as an account-set index, which
        ' OnLoadAcctFile reads into one row per live set. Any other mode treats the path as a
        ' single data file, for which OnLoadDataFile yields exactly one row.
        Select Case AccountLoadCate
            Case Std.StdEnum.LoadCate.ForFile
                dt = OnLoadAcctFile(CurrentMainConfig.ConnectParamter.DataBase)
                If CheckEmpty(dt) Then
                    Return rList
                End If

                For i = 0 To dt.Rows.Count - 1
                    row = New Std.FinRowItem
                    ' Columns are read by position and follow the select order in OnLoadAcctFile:
                    ' 0 is the set name, 2 the company name, 3 the derived data-file path and 4
                    ' the server. Columns 1 and 5 are not used here.
                    row.Code = FormatValue(dt.Rows(i)(0))
                    row.CompanyName = FormatValue(dt.Rows(i)(2))
                    row.ExpPara.Add("Path", FormatValue(dt.Rows(i)(3)))
                    row.ExpPara.Add("Server", FormatValue(dt.Rows(i)(4)))
                    ' Each item gets its own connection, derived from MainConn with only the data
                    ' source replaced by that set's file. Later transfers therefore read the set's
                    ' file rather than the index.
                    row.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataSource, dt.Rows(i)(3))
                    list.Add(row)
                Next

            Case Else
                dt = OnLoadDataFile(CurrentMainConfig.ConnectParamter.DataBase)
                If CheckEmpty(dt) Then
                    Return rList
                End If

                For i = 0 To dt.Rows.Count - 1
                    row = New Std.FinRowItem
                    row.Code = FormatValue(dt.Rows(i)("Fcode"))
                    row.Name = FormatValue(dt.Rows(i)("Fname"))
                    row.CompanyName = FormatValue(dt.Rows(i)("FDWMC"))
                    row.ExpPara.Add("Path", FormatValue(dt.Rows(i)("FPath")))
                    row.ExpPara.Add("Server", FormatValue(dt.Rows(i)("FServer")))
                    ' This branch has the same shape as the file branch, but reads columns by name
                    ' from the table built in OnLoadDataFile, whose server value is always empty.
                    row.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataSource, dt.Rows(i)("FPath"))
                    list.Add(row)
                Next
        End Select

        rList = list
        Return rList
    End Function

    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Any failure jumps to L0, which shows the error text. Nothing is returned after that, so
        ' the function then yields Nothing.
        On Error GoTo L0
        Dim sFilter As String
        Dim sServer As String

        ' The server comes from the SDServer registry value and falls back to this machine's host
        ' name, so rows from this method always carry a non-empty server.
        sServer = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\SD5000\net", "SDServer")
        If sServer = "" Then
            sServer = Net.Dns.GetHostName()
        End If

        sFilter = "SELECT distinct NAME"
        sFilter &= ",NAME || '|' || CORPNAME  "
        sFilter &= ",CORPNAME"
        ' Each set's data file is derived in SQL from the index file's folder: for an index in
        ' folder D, a set named A maps to D\Data\A.gdb. Single quotes in the folder and the server
        ' are doubled so they stay inside the SQL literals.
        sFilter &= ",'" & Replace(Path.GetDirectoryName(sFile), "'", "''") & "\Data\' || NAME || '.gdb'"
        sFilter &= ",'" & Replace(sServer, "'", "''") & "'"
        sFilter &= ",1"
        sFilter &= " FROM ACCSET "
        ' Only sets with DELFLAG 0 are listed. distinct drops repeated rows, and order by 1 sorts
        ' the sets by name.
        sFilter &= " Where DELFLAG=0 "
        sFilter &= " order by 1"

        ' MainConn is rebuilt twice, in order. The first call points it at the index file and the
        ' second sets the database part to the server, each starting from the result of the one
        ' before.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataSource, sFile)
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, sServer)
        CurrentMainConfig.MainConn.CommandText = sFilter
        Return CurrentMainConfig.MainConn.GetDataTable()

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing, ds As DataTable
        Dim dr As DataRow
        Dim name As String

        ds = New DataTable
        ' MainConn is repointed to the data file itself, replacing whatever source earlier calls
        ' left in it.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataSource, sFile)
        CurrentMainConfig.MainConn.CommandText = "select DATAVALUE from AM_SYSPARAM where upper(NAME)=upper('Companyname')"
        ' The company name is stored in AM_SYSPARAM, and the match on NAME ignores case.
        name = CurrentMainConfig.MainConn.GetValue()

        ds.Columns.Add("Fcode")
        ds.Columns.Add("Fname")
        ds.Columns.Add("FDWMC")
        ds.Columns.Add("FPath")
        ds.Columns.Add("FServer")
        dr = ds.NewRow()
        ' A single data file is one account set, so it gets the fixed code 001.
        dr("Fcode") = "001"
        ' When no company name is stored, the file name without its extension is used for both
        ' name fields. IIf evaluates both branches, so the file name is computed either way.
        dr("Fname") = IIf(name <> "", name, FileOperator.GetFileNameWOExt(sFile))
        dr("FDWMC") = IIf(name <> "", name, FileOperator.GetFileNameWOExt(sFile))
        dr("FPath") = sFile
        ' An empty server marks a local file, which GetYears checks for on disk before connecting.
        dr("FServer") = ""
        ds.Rows.Add(dr)
        dt = ds
        Return dt
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    Protected Overrides Function GetYears() As List(Of Integer)
        Dim oResult As List(Of Integer) = Nothing
        Dim list As New List(Of Integer)
        Dim dt As New DataTable
        Dim sFile As String = FormatValue(CurrentRowItem.ExpPara("Path"))
        Dim sServer As String = FormatValue(CurrentRowItem.ExpPara("Server"))
        Dim i As Integer

        ' Only local sets, those with no server, are checked on disk; for a server set the path is
        ' passed on unchecked.
        If sServer = "" Then
            If Not File.Exists(sFile) Then
                MsgBox("帐套文件丢失!", MsgBoxStyle.Critical, "")
                Return oResult
            End If
        End If
        ' This repeats the two-step repointing from OnLoadAcctFile, now with the chosen set's file
        ' and server. SD_Option queries through this connection, so the repointing must come
        ' first.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataSource, sFile)
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, sServer)

        ' Val turns a missing parameter, which SD_Option returns as an empty string, into 0, and
        ' CInt keeps the integer part.
        iBegYear = CInt(Val(SD_Option("StartYear")))
        iEndYear = CInt(Val(SD_Option("CurrAccYear")))
        iBegPeriod = CInt(Val(SD_Option("StartMonth")))
        iEndPeriod = CInt(Val(SD_Option("CurrAccMonth")))

        ' A zero or negative start or end year leaves the result Nothing. Otherwise every year
        ' from start to end is listed: a start year Y and a current year Y+2 give three entries.
        ' An end year before the start gives an empty list.
        If iBegYear <= 0 Or iEndYear <= 0 Then

        Else
            For i = iBegYear To iEndYear
                list.Add(i)
            Next
            oResult = list
        End If

        Return oResult
    End Function

    Private Function SD_Option(ByVal sKey As String) As String
        Dim dt As DataTable
        ' The key is uppercased and its quotes doubled, then matched against upper(NAME), so
        ' lookups ignore case.
        CurrentMainConfig.MainConn.CommandText = "Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='" & Replace(UCase(sKey), "'", "''") & "'"
        dt = CurrentMainConfig.MainConn.GetDataTable()
        If CheckEmpty(dt) Then
            Return ""
        End If

        ' If several parameters match, only the first row's first column is used.
        Return dt.Rows(0)(0)
    End Function

    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim rList As List(Of Integer) = Nothing
        Dim list As New List(Of Integer)
        Dim i As Integer, j As Integer
        ' The set's first year starts at its start month and later years start at month 1: a start
        ' month of 4 gives periods 4 to 12, nine in all. Every year ends at 12, including the
        ' current one.
        If iBegYear = CurrentRowItem.Year Then
            For i = iBegPeriod To 12
                list.Add(i)
            Next
        Else
            For j = 1 To 12
                list.Add(j)
            Next
        End If
        rList = list
        Return rList
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim rBoolean As Boolean = False
        ' Period rows come from the base-class helper for monthly periods, with 0 passed through
        ' unchanged.
        rBoolean = CurrentTransfer.TranData(GetPeriodSQL(Core.Enums.ePeriodType.Month, 0))
        Return rBoolean
    End Function

    Protected Overrides Function TransferProject() As Boolean
        Dim SqlText As String = ""
        ' 往来
        SqlText = "Select '1'" & AppendColName("ProjTypeCode")
        ' SD_Cast brings every code and name to varchar(40), so the five unioned selects have
        ' matching column types, including DEPARTMENTID and PROJECTID, which serve as codes.
        SqlText &= vbCrLf & "," & SD_Cast("CODE") & AppendColName("ProjCode")
        SqlText &= vbCrLf & "," & SD_Cast("NAME") & AppendColName("ProjName")
        ' Every project is a top-level detail item: empty parent, level 1, detail flag 1.
        SqlText &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        SqlText &= vbCrLf & ",1" & AppendColName("ProjLevel")
        SqlText &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        SqlText &= vbCrLf & " From L_TRADER  "

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '部门
        SqlText &= vbCrLf & " Select '2'"
        SqlText &= vbCrLf & "," & SD_Cast("DEPARTMENTID")
        SqlText &= vbCrLf & "," & SD_Cast("NAME")
        SqlText &= vbCrLf & ",'',1,1"
        SqlText &= vbCrLf & " From L_DEPARTMENT"

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '人员
        SqlText &= vbCrLf & " Select '3'"
        SqlText &= vbCrLf & "," & SD_Cast("CODE")
        SqlText &= vbCrLf & "," & SD_Cast("NAME")
        SqlText &= vbCrLf & ",'',1,1"
        SqlText &= vbCrLf & " From L_EMPLOY"

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '产品
        SqlText &= vbCrLf & " Select '4'"
        SqlText &= vbCrLf & "," & SD_Cast("CODE")
        SqlText &= vbCrLf & "," & SD_Cast("NAME")
        SqlText &= vbCrLf & ",'',1,1"
        SqlText &= vbCrLf & " From L_GOODS"

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '项目产品
        SqlText &= vbCrLf & " Select '5'"
        SqlText &= vbCrLf & "," & SD_Cast("PROJECTID")
        SqlText &= vbCrLf & "," & SD_Cast("NAME")
        SqlText &= vbCrLf & ",'',1,1"
        SqlText &= vbCrLf & " From AL_PROJECT"

        ' Ordering by type and then code keeps each dimension's items together.
        SqlText &= vbCrLf & vbCrLf & " Order by 1,2"
        Return CurrentTransfer.TranData(SqlText)
    End Function

    Private Function SD_Cast(ByVal sFeild As String) As String
        Return "cast(" & sFeild & " as varchar(40))"
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim SqlText As String = ""
        ' distinct over a constant row gives one row per type when its table has data and none
        ' when the table is empty, so types with no items are left out.
        SqlText &= vbCrLf & " SELECT distinct '1'" & AppendColName("ProjTypeCode")
        SqlText &= vbCrLf & " ,'往来核算'" & AppendColName("ProjTypeName")
        SqlText &= vbCrLf & " FROM L_TRADER"

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        SqlText &= vbCrLf & " SELECT distinct '2','部门核算'"
        SqlText &= vbCrLf & " FROM L_DEPARTMENT "

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        SqlText &= vbCrLf & " SELECT distinct '3','人员核算'"
        SqlText &= vbCrLf & " FROM L_EMPLOY "

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        SqlText &= vbCrLf & " SELECT distinct '4','产品核算'"
        SqlText &= vbCrLf & " FROM L_GOODS "

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf
        SqlText &= vbCrLf & " SELECT distinct '5','项目核算'"
        SqlText &= vbCrLf & " FROM AL_PROJECT "

        SqlText &= vbCrLf & " ORDER BY 1"
        Return CurrentTransfer.TranData(SqlText)
    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim SqlText As String = ""

        SqlText = "SELECT distinct SUBCODE" & AppendColName("AcctCode")
        SqlText &= vbCrLf & ",name" & AppendColName("AcctName")
        ' The account category is the first character of the code. AcctDC maps isdebit 1 to 1 and
        ' isdebit 0 to -1.
        SqlText &= vbCrLf & ",substr(SUBCODE,1,1) " & AppendColName("AcctCate")
        SqlText &= vbCrLf & ",isdebit * 2 - 1 " & AppendColName("AcctDC")
        ' With each TO flag being 0 or 1, this sum counts how many dimensions the account carries.
        SqlText &= vbCrLf & ",TOTRADER + TODEPARTMENT + TOEMP + TOGOODS + TOPROJECT" & AppendColName("AcctProjCount")
        ' This turns a flag into a type code or a blank. Flag 1 gives 11, cast to '11', and substr
        ' from position 2 gives '1'; flag 0 gives '0', and substr from 2 gives an empty string.
        ' The multipliers 22 to 55 give codes 2 to 5, matching TransferProjectType.
        SqlText &= vbCrLf & ",substr(cast((TOTRADER * 11) as varchar(2)),2,2)" & AppendColName("AcctProjTypeCode1")
        SqlText &= vbCrLf & ",substr(cast((TODEPARTMENT * 22) as varchar(2)),2,2)" & AppendColName("AcctProjTypeCode2")
        SqlText &= vbCrLf & ",substr(cast((TOEMP * 33) as varchar(2)),2,2)" & AppendColName("AcctProjTypeCode3")
        SqlText &= vbCrLf & ",substr(cast((TOGOODS * 44) as varchar(2)),2,2)" & AppendColName("AcctProjTypeCode4")
        SqlText &= vbCrLf & ",substr(cast((TOPROJECT * 55) as varchar(2)),2,2)" & AppendColName("AcctProjTypeCode5")
        SqlText &= vbCrLf & " FROM AL_SUBJECT"
        SqlText &= vbCrLf & " Order By 1"

        Return CurrentTransfer.TranData(SqlText)
    End Function

    Protected Overrides Function TransferBalance() As Boolean
        Dim SqlText As String = ""

        SqlText = "select p.subCode" & AppendColName("AcctCode")

        ' The first part carries no dimension detail, so all five project code columns are empty
        ' strings, cast the same way as the second part's codes.
        For i As Integer = 1 To 5
            SqlText &= vbCrLf & "," & SD_Cast("''")
            Select Case i
                Case 1
                    SqlText &= vbCrLf & AppendColName("ProjCode1")
                Case 2
                    SqlText &= vbCrLf & AppendColName("ProjCode2")
                Case 3
                    SqlText &= vbCrLf & AppendColName("ProjCode3")
                Case 4
                    SqlText &= vbCrLf & AppendColName("ProjCode4")
                Case 5
                    SqlText &= vbCrLf & AppendColName("ProjCode5")
                Case 6
                    SqlText &= vbCrLf & AppendColName("ProjCode6")
            End Select
        Next
        ' Balances are signed by the account's side: debit minus credit for a debit account, the
        ' reverse for a credit account. Quantity takes +1 on debit lines and -1 on credit lines
        ' through TODEBIT*2-1, then the account sign.
        SqlText &= vbCrLf & ",Sum((p.isdebit*2-1)*(B.debit-B.credit))" & AppendColName("BegBal")
        SqlText &= vbCrLf & ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * pfn_NVN(B.QUANTITY))" & AppendColName("BegQty")
        ' The first part rolls up by prefix. Each account p that is non-detail or carries any
        ' dimension collects every posting whose account code starts with p's code, so 1001
        ' gathers 100101 and 100102.
        SqlText &= vbCrLf & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        SqlText &= vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
        SqlText &= vbCrLf & " ,AL_SUBJECT p "
        ' Only vouchers before the starting period count. credyearmonth is compared as text
        ' against a four-digit year followed by a two-digit period, so period 3 of year Y gives Y
        ' then 03, and every earlier month sorts below it.
        SqlText &= vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
        SqlText &= vbCrLf & " and ( p.isdetail=0 "
        SqlText &= vbCrLf & " or p.TOTRADER=1"
        SqlText &= vbCrLf & " or p.TODEPARTMENT=1"
        SqlText &= vbCrLf & " or p.TOEMP=1"
        SqlText &= vbCrLf & " or p.TOGOODS=1"
        SqlText &= vbCrLf & " or p.TOPROJECT=1"
        SqlText &= vbCrLf & ")"
        SqlText &= vbCrLf & " and s.subCode like p.subCode || '%'"
        SqlText &= vbCrLf & " Group By p.subCode"

        SqlText &= vbCrLf & vbCrLf & " union all" & vbCrLf

        ' The second part gives one row per posting account and dimension combination. Trader,
        ' employee and goods appear by code, department and project by ID. Left joins keep
        ' postings with no such link, whose code is then null.
        SqlText &= vbCrLf & " select S.subCode"
        SqlText &= vbCrLf & "," & SD_Cast("t.code")
        SqlText &= vbCrLf & "," & SD_Cast("b.DEPARTMENTID")
        SqlText &= vbCrLf & "," & SD_Cast("e.code")
        SqlText &= vbCrLf & "," & SD_Cast("g.code")
        SqlText &= vbCrLf & "," & SD_Cast("b.PROJECTID")
        SqlText &= vbCrLf & ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
        SqlText &= vbCrLf & ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * pfn_NVN(B.QUANTITY))"
        SqlText &= vbCrLf & " From AA_CRED M "
        SqlText &= vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        SqlText &= vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
        SqlText &= vbCrLf & " Left join L_TRADER T on B.TRADERID=T.TRADERID"
        SqlText &= vbCrLf & " Left join L_EMPLOY E on B.EMPID = E.EMPID"
        SqlText &= vbCrLf & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
        SqlText &= vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
        SqlText &= vbCrLf & " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"

        SqlText &= vbCrLf & " ORDER BY 1"

        ' This loop turns ORDER BY 1 into ORDER BY 1,2,3,4,5,6, sorting by account and then by
        ' each project code column.
        For i As Integer = 1 To 5
            SqlText &= vbCrLf & "," & i + 1
        Next
        Return CurrentTransfer.TranData(SqlText)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sText As String = ""
        Dim sView As String
        Dim arr As New ArrayList
        Dim i As Integer
        Dim bResult As Boolean = True

        ' Each period from BegPeriod to EndPeriod gets its own view. Every name goes into arr,
        ' including empty ones from failed creates, so the views can be dropped at the end.
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sView = fn_Get_BD_Accsubj(i)
            arr.Add(sView)
            sText = " select km " & AppendColName("Code")
            sText &= vbCrLf & " ,qj" & AppendColName("IntPeriod")
            sText &= vbCrLf & "  ,sum(qcje)" & AppendColName("BegBal")
            sText &= vbCrLf & " ,sum(qcsl)" & AppendColName("BegQty")
            sText &= vbCrLf & " ,sum(jffs)" & AppendColName("DebitBal")
            sText &= vbCrLf & " ,sum(dffs)" & AppendColName("CreditBal")
            ' Debit and credit quantities are fixed at 0 in this transfer.
            sText &= vbCrLf & " ,0" & AppendColName("DebitQty")
            sText &= vbCrLf & " ,0 " & AppendColName("CreditQty")
            sText &= vbCrLf & " from " & sView
            sText &= vbCrLf & " Group By  km, qj"
            sText &= vbCrLf & " order By 1, 2"

            ' The first period calls TranData with one argument, and later periods also pass True.
            ' TranData runs before AndAlso tests bResult, so every period is sent even after a
            ' failure, and the result is True only if every call succeeded.
            If i = CurrentRowItem.BegPeriod Then
                bResult = CurrentTransfer.TranData(sText) AndAlso bResult
            Else
                bResult = CurrentTransfer.TranData(sText, True) AndAlso bResult
            End If
        Next

        ' The views live in the account's own database, reached through ItemConn, and are dropped
        ' once all periods are sent. Names left empty by a failed create are skipped.
        For Each sView In arr
            If sView <> "" Then
                CurrentRowItem.ItemConn.CommandText = "drop view " & sView
                CurrentRowItem.ItemConn.Execute()
            End If
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Builds and creates a view for period i from three unioned parts, returning its name, or an
    ''' empty string if creation failed.
    ''' </summary>
    Private Function fn_Get_BD_Accsubj(ByVal i As Long) As String
        Dim sView As String = ""
        Dim sql As String
        ' Each call creates a new view, named from the current time down to tenths of a second and the period.
        Dim sViewName As String = "v_p8_" & Format(Now, "yyyyMMddHHmmssf") & "_" & i
        ' The first two columns hold the account code and period, the next two the opening amount
        ' and quantity, then the debit and credit movement. The last two are movement quantities,
        ' which every part sets to 0.
        sql = "create view " & sViewName & "(km ,qj ,qcje,qcsl,jffs,dffs,jfsl,dfsl ) as "
        sql &= " select p.subCode  as km"
        sql &= ", " & i & " as qj"
        sql &= ",Sum((p.isdebit*2-1)*(B.debit-B.credit)) as qcje"
        sql &= ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * pfn_NVN(B.QUANTITY)) as qcsl"
        sql &= " ,0.00 as jffs"
        sql &= " ,0.00 as dffs"
        sql &= " ,0.00 as jfsl"
        sql &= " ,0.00 as dfsl"
        ' The nested join first pairs each voucher line with its posting account S. The trailing
        ' ON then joins that group to every account p whose code is a prefix of S's code, rolling
        ' postings up the code hierarchy.
        sql &= " From AL_SUBJECT p inner join AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        sql &= " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID on s.subCode like p.subCode || '%' "
        ' Openings for period i cover everything before it, using the same text cutoff as
        ' TransferBalance with i in place of the start period.
        sql &= " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(i, "00") & "'"
        sql &= " and ( p.isdetail=0 "
        sql &= " or p.TOTRADER=1"
        sql &= " or p.TODEPARTMENT=1"
        sql &= " or p.TOEMP=1"
        sql &= " or p.TOGOODS=1"
        sql &= " or p.TOPROJECT=1"
        sql &= ")"
        sql &= " Group By p.subCode"

        sql &= vbCrLf & " union all" & vbCrLf
        ' The second part adds openings for posting accounts directly, with no prefix rollup and
        ' no isdetail filter.
        sql &= " select S.subCode km "
        sql &= ", " & i & " as qj"
        sql &= ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
        sql &= ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * pfn_NVN(B.QUANTITY))"
        sql &= " ,0.00 as jffs"
        sql &= " ,0.00 as dffs"
        sql &= " ,0.00 as jfsl"
        sql &= " ,0.00 as dfsl"
        sql &= " From AA_CRED M "
        sql &= " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        sql &= " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
        sql &= " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(i, "00") & "'"
        ' Accounts with a dimension already have their opening from the first part.
        sql &= " and not (S.TOTRADER=1 or S.TODEPARTMENT=1 or S.TOEMP=1 or S.TOGOODS=1 or S.TOPROJECT=1)"
        sql &= " Group By s.subCode"

        sql &= " Union all "
        ' The third part gives the period's movement. Debit and credit totals of vouchers dated
        ' within period i are rolled up by prefix to every account p, without a detail filter and
        ' with zero openings.
        sql &= " select p.subCode as km"
        sql &= ", " & i & " as qj"
        sql &= ",0.00 as qcje"
        sql &= ",0.00 as qcsl"
        sql &= " ,sum(B.debit) as jffs"
        sql &= " ,sum(B.credit) as dffs"
        sql &= " ,0.00 as jfsl"
        sql &= " ,0.00 as dfsl"
        sql &= " From AL_SUBJECT p inner join AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        sql &= " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID on  s.subCode like p.subCode || '%' "
        sql &= " Where m.BILLDATE between '" & GetBegDate(CurrentRowItem.Year, CInt(i), 0) & "'"
        sql &= " and '" & GetEndDate(CurrentRowItem.Year, CInt(i), 0) & "'"
        sql &= " Group By p.subCode"

        ' An empty returned name tells TransferBalanceFull that creation failed.
        If CreateView(sql) Then
            sView = sViewName
        End If
        Return sView
    End Function

    Private Function CreateView(ByVal sql As String) As Boolean
        Dim bReturn As Boolean = False
        CurrentRowItem.ItemConn.CommandText = sql
        ' Execute's return value is treated as error text, so the view counts as created only when
        ' it is empty.
        bReturn = CurrentRowItem.ItemConn.Execute() = ""
        Return bReturn
    End Function

    Protected Overrides Function TransferVoucher() As Boolean
        Dim SqlText As String = ""
        SqlText = "SELECT m.credid" & AppendColName("Flag")
        SqlText &= vbCrLf & ",m.BILLDATE" & AppendColName("MakeDate")
        ' From a six-character year-then-month value, characters 5 and 6 are the month.
        SqlText &= vbCrLf & ",substr(m.CREDYEARMONTH,5,6)" & AppendColName("IntPeriod")
        SqlText &= vbCrLf & ",L.NAME" & AppendColName("VchGroup")
        SqlText &= vbCrLf & ",M.CREDNO" & AppendColName("GroupNum")
        ' ORIGINBILLNO fills the attachment count column.
        SqlText &= vbCrLf & ",M.ORIGINBILLNO" & AppendColName("AttachmentCount")
        SqlText &= vbCrLf & ",S.SUBCODE" & AppendColName("AcctCode")
        SqlText &= vbCrLf & "," & SD_Cast("t.code") & AppendColName("ProjCode1")
        SqlText &= vbCrLf & "," & SD_Cast("b.DEPARTMENTID") & AppendColName("ProjCode2")
        SqlText &= vbCrLf & "," & SD_Cast("e.code") & AppendColName("ProjCode3")
        SqlText &= vbCrLf & "," & SD_Cast("g.code") & AppendColName("ProjCode4")
        SqlText &= vbCrLf & "," & SD_Cast("b.PROJECTID") & AppendColName("ProjCode5")
        SqlText &= vbCrLf & ",B.BRIEF" & AppendColName("Summary")
        SqlText &= vbCrLf & ",B.debit" & AppendColName("DebitBal")
        SqlText &= vbCrLf & ",B.credit" & AppendColName("CreditBal")
        ' TODEBIT 1 puts the quantity in the debit column and TODEBIT 0 in the credit column; the
        ' other column gets 0.
        SqlText &= vbCrLf & ",B.TODEBIT * B.QUANTITY" & AppendColName("DebitQty")
        SqlText &= vbCrLf & ",(1 - B.TODEBIT) * B.QUANTITY" & AppendColName("CreditQty")
        SqlText &= vbCrLf & ",o.OPNAME" & AppendColName("MakeUser")
        SqlText &= vbCrLf & " From AA_CRED M  "
        SqlText &= vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        SqlText &= vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID"
        SqlText &= vbCrLf & " Left Join AL_CREDTYPE L on M.CREDTYPEID = L.CREDTYPEID"
        SqlText &= vbCrLf & " Left join L_TRADER T on B.TRADERID=T.TRADERID"
        SqlText &= vbCrLf & " Left join L_EMPLOY E on B.EMPID = E.EMPID"
        SqlText &= vbCrLf & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
        ' Left joins keep lines with no voucher type, trader, employee, goods or matching writer,
        ' and those columns come back null.
        SqlText &= vbCrLf & " Left join M_OPERATOR o on M.WRITERID=O.OPID"
        ' Vouchers are picked by bill date, from the start of BegPeriod to the end of EndPeriod in
        ' the selected year, not by credyearmonth as in the balance queries.
        SqlText &= vbCrLf & " Where m.BILLDATE between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        SqlText &= vbCrLf & " and '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
        ' Ordering by voucher ID and then line number keeps each voucher's lines together and in
        ' entry order.
        SqlText &= vbCrLf & " order by M.CREDID,B.itemno"

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '进销存

    '商品类别
    Protected Overrides Function TransferICCate() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '商品 规格 型号
    Protected Overrides Function TransferICType() As Boolean
        Dim SqlText As String = ""

        SqlText = ""
        Return CurrentTransfer.TranData(SqlText)
    End Function

    '商品、物料
    Protected Overrides Function TransferICItem() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '仓库
    Protected Overrides Function TransferICStock() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '业务类型
    Protected Overrides Function TransferICBussType() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '库存余额
    Protected Overrides Function TransferICBal() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '出入库记录
    Protected Overrides Function TransferICList() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '采购明细
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '销售明细
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '工资
    Protected Overrides Function TransferWage() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '固定资产：资产类别
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '固定资产：资产明细卡片
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

    '固定资产：资产折旧明细
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim SqlText As String = ""

        Return CurrentTransfer.TranData(SqlText)
    End Function

End Class
