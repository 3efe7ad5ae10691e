' Supplies a SQL Server–backed finance data source to the LibFinCollect framework. It finds the
' install folder from a Start-menu shortcut, reads server credentials from a dbsql.ini there,
' lists the account sets, and builds one SQL query per data category for CurrentTransfer.TranData.
' GetAccounts stores a separate DataProvider in each FinRowItem. GetYears, GetPeriods and the
' Transfer functions then read CurrentRowItem's connection, year and period range, so an account
' must be selected before they run. GetAccounts and the period helper also repoint the shared
' CurrentMainConfig.MainConn at other databases as a side effect.
Imports Core
Imports Core.SQLOperator
Imports Extend
Imports Std
Imports System.Windows.Forms
Public Class AY7xSQL
    Inherits LibFinCollect

    ''' <summary>
    ''' Runs as the framework's setup hook. It fixes the provider type to SQL Server and registers
    ''' Checker entries, each pairing a numeric code with a table name. The same table can appear
    ''' under several codes (a_km under 104, 105 and 110), and each pair is added separately;
    ''' nothing here merges them.
    ''' </summary>
    Protected Overrides Sub Initial()
        With CurrentMainConfig
            .DataBaseType = DataProvider.DbCate.SqlServer
            .CheckService.GLChecker.Add(New Checker(104, "a_km"))
            .CheckService.GLChecker.Add(New Checker(105, "a_kmye"))
            .CheckService.GLChecker.Add(New Checker(105, "a_km"))
            .CheckService.GLChecker.Add(New Checker(105, "a_wlye"))
            .CheckService.GLChecker.Add(New Checker(105, "a_wl"))
            .CheckService.GLChecker.Add(New Checker(105, "a_bmye"))
            .CheckService.GLChecker.Add(New Checker(105, "a_bm"))
            .CheckService.GLChecker.Add(New Checker(105, "a_xmye"))
            .CheckService.GLChecker.Add(New Checker(105, "a_xm"))
            .CheckService.GLChecker.Add(New Checker(105, "a_bmwl"))
            .CheckService.GLChecker.Add(New Checker(105, "a_bmxm"))
            .CheckService.GLChecker.Add(New Checker(105, "a_xmwl"))
            .CheckService.GLChecker.Add(New Checker(110, "a_kmye"))
            .CheckService.GLChecker.Add(New Checker(110, "a_km"))
            .CheckService.GLChecker.Add(New Checker(101, "a_qj"))
            .CheckService.GLChecker.Add(New Checker(108, "a_bm"))
            .CheckService.GLChecker.Add(New Checker(108, "a_wl"))
            .CheckService.GLChecker.Add(New Checker(108, "a_xm"))
            .CheckService.GLChecker.Add(New Checker(109, "a_bm"))
            .CheckService.GLChecker.Add(New Checker(109, "a_wl"))
            .CheckService.GLChecker.Add(New Checker(109, "a_xm"))
            .CheckService.GLChecker.Add(New Checker(106, "a_pzHead"))
            .CheckService.GLChecker.Add(New Checker(106, "a_pzBody"))
        End With

    End Sub
    ''' <summary>
    ''' Copies Server, user and pass from the Setup section of dbsql.ini into ConnectParamter. The
    ''' file is looked for in the folder held by CurrentSearchResult.Parameter. The function returns
    ''' False whether or not the file was found and applied.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim rtn As Boolean = False

        ' The expression parses as (Parameter = "") = False, so the branch runs only when a folder
        ' path is present.
        If CurrentSearchResult.Parameter = "" = False Then
            Dim strDBsetting As String = CurrentSearchResult.Parameter & "\dbsql.ini"
            If System.IO.File.Exists(strDBsetting) Then
                Dim SERVER As String = Microsoft.VisualBasic.Trim(FileOperator.ReadProFile(strDBsetting, "Setup", "Server"))
                Dim USER As String = Microsoft.VisualBasic.Trim(FileOperator.ReadProFile(strDBsetting, "Setup", "user"))
                Dim PASS As String = Microsoft.VisualBasic.Trim(FileOperator.ReadProFile(strDBsetting, "Setup", "pass"))
                ' Each trimmed value overwrites its setting only when non-blank. For example, an
                ' ini with Server set and pass empty changes the server and keeps the existing
                ' password.
                If SERVER = "" = False Then
                    CurrentMainConfig.ConnectParamter.Server = SERVER
                End If
                If USER = "" = False Then
                    CurrentMainConfig.ConnectParamter.User = USER
                End If
                If PASS = "" = False Then
                    CurrentMainConfig.ConnectParamter.Password = PASS
                End If
            End If
        End If

        rtn = False
        Return rtn
    End Function

    ''' <summary>
    ''' Looks for the shortcut first under the current user's Programs folder, then under the All
    ''' Users counterpart. It returns one SearchParameter whose Parameter is the target's folder,
    ''' which AutoGet later reads dbsql.ini from. It returns Nothing when neither shortcut exists.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim rtn As List(Of SearchParameter) = Nothing

        Dim rtnSearchs As New List(Of SearchParameter)
        Dim ModuleName, ModulePath As String
        Dim hash As New Hashtable
        Dim MyList As New ArrayList

        ModuleName = ""
        ModulePath = ""

        ModulePath = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
        If ModulePath = "" = False Then
            ModulePath += "\安易ERP-V6(FOR SQL)\总账.lnk"
        End If

        If System.IO.File.Exists(ModulePath) Then
            ' The shortcut resolves to a file path; xGetPath then drops the file name so only its
            ' folder remains.
            ModulePath = Lnkrder(ModulePath)
            ModulePath = xGetPath(ModulePath)
        Else
            ' Swaps the \<user name>\ segment for \All Users\, turning a per-user Start Menu path
            ' into the shared one. A path without that segment is left unchanged and simply fails
            ' the next existence check.
            ModulePath = Replace(ModulePath, "\" & Environment.UserName & "\", "\All Users\")
            If System.IO.File.Exists(ModulePath) Then
                ModulePath = Lnkrder(ModulePath)
                ModulePath = xGetPath(ModulePath)
            Else
                ' Skips the Add, so rtn stays Nothing and no installation is reported.
                GoTo ExitLine
            End If
        End If

        ModuleName = "安易ERP-V6(For SQL)@(SQL Server)"
        rtnSearchs.Add(New SearchParameter(ModuleName, ModulePath))

        rtn = rtnSearchs
ExitLine:
        Return rtn
    End Function
    ''' <summary>
    ''' Returns everything before the last backslash after first removing one trailing backslash.
    ''' For example, C:\App\Gl.exe gives C:\App, C:\App\ gives C:, and a path with no backslash
    ''' gives an empty string. On Error Resume Next skips any failing statement, leaving the result
    ''' as the empty string assigned first.
    ''' </summary>
    Private Function xGetPath(ByVal sPath As String) As String
        On Error Resume Next

        xGetPath = ""

        If Microsoft.VisualBasic.Right(sPath, 1) = "\" Then
            sPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - 1)
        End If

        If InStr(1, sPath, "\") = 0 Then
            xGetPath = ""
        Else
            xGetPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If
    End Function
    ''' <summary>
    ''' Resolves a .lnk file to its target through the COM WScript.Shell object, whose
    ''' CreateShortcut opens an existing shortcut. The result is an empty string when the file is
    ''' missing or the name does not end in .lnk. On a COM failure it shows the error text in a
    ''' message box and also returns an empty string.
    ''' </summary>
    Public Shared Function Lnkrder(ByVal LnkPath As String) As String
        Dim strPath As String = ""

        ' The empty Then branch leaves strPath empty for unusable input; all the work is in the
        ' Else branch.
        If System.IO.File.Exists(LnkPath) = False Or Microsoft.VisualBasic.Right(LnkPath, 4) <> ".lnk" Then
        Else
            Try
                ' Variables declared without a type are Object, so the COM members are bound at
                ' run time and need no type library reference; this compiles only with Option
                ' Strict off.
                Dim objShell, objShellLink
                objShell = CreateObject("wscript.shell")
                objShellLink = objShell.CreateShortcut(LnkPath)
                strPath = objShellLink.targetpath
            Catch ex As Exception
                Common.MsgBox(Err.Description, MsgBoxStyle.Information, "")
            End Try
        End If

        Lnkrder = strPath
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per account set. Each item gets its own DataProvider aimed at the
    ''' database named in column 3, plus start and current year and period from the helper below. In
    ''' file mode the list comes from a_dwdm in anyisysdb, with columns code, 'code | name', name
    ''' and regno. Otherwise SQLOperator.GetDataBases on master, given the table name A_QJ, supplies
    ''' the list, and the same four column positions are read from it.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim rtn As List(Of FinRowItem) = Nothing

        Dim rtnFinaces As New List(Of FinRowItem)
        Dim mySQL As String = ""
        Dim DatabaseList As Object = Nothing

        If Me.AccountLoadCate = StdEnum.LoadCate.文件模式 Then
            ' CreateProviderFrom replaces the shared MainConn with a provider whose connection
            ' string names anyisysdb.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ConnectionString, "anyisysdb")
            mySQL = "select distinct dwdm,"
            mySQL += vbCrLf & "dwdm + ' | ' + dwmc ,"
            mySQL += vbCrLf & "dwmc,"
            mySQL += vbCrLf & "regno"
            mySQL += vbCrLf & " from a_dwdm"
            mySQL += vbCrLf & " order by 1"
            CurrentMainConfig.MainConn.CommandText = mySQL
            DatabaseList = CurrentMainConfig.MainConn.GetDataTable

        Else
            '装入方法2：从数据库列表中获得；
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ConnectionString, "master")
            DatabaseList = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "A_QJ")
        End If

        ' CheckEmpty guards both list sources; an empty list makes the function return Nothing
        ' rather than an empty List.
        If Common.CheckEmpty(DatabaseList) Then Return rtn

        Dim I As Integer

        Dim AcctInfo As FinRowItem
        ' DatabaseList is Object, so Rows is late-bound. Column 0 becomes Code, 1 the display Name
        ' and 2 CompanyName. Column 3 is both the database for the row's provider and the DBName
        ' extra parameter.
        For I = 0 To DatabaseList.Rows.Count - 1

            Dim aProvider As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ConnectionString, DatabaseList.Rows(I).Item(3))

            AcctInfo = New FinRowItem()
            AcctInfo.Code = DatabaseList.Rows(I).Item(0)
            AcctInfo.Name = DatabaseList.Rows(I).Item(1)
            AcctInfo.CompanyName = DatabaseList.Rows(I).Item(2)
            AcctInfo.ItemConn = aProvider
            AcctInfo.ExpPara.Add("DBName", DatabaseList.Rows(I).Item(3))

            ' Passing the properties ByRef lets the helper write use year and month, current year
            ' and month, and the year-end flag straight back into AcctInfo.
            OnGetKingDeeOption(DatabaseList.Rows(I).Item(3), aProvider, AcctInfo.AcctInfo_UseYear, AcctInfo.AcctInfo_UseMonth, AcctInfo.AcctInfo_CurrentYear, AcctInfo.AcctInfo_CurrentMonth, AcctInfo.YearEnd)

            rtnFinaces.Add(AcctInfo)
        Next

        If rtnFinaces.Count > 0 Then
            rtn = rtnFinaces
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Fills start and current period values for one account set. The start year and month come
    ''' from qyqj in anyisysdb's a_dwdm, on the row whose regno matches str with single quotes
    ''' doubled. The current period comes from the account's own a_qj through db. All five outputs
    ''' are zeroed first, so any early exit leaves them at 0.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal str As String, ByVal db As DataProvider, _
                      ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, _
                      ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, ByRef FYearEnd As Integer)
        Dim MyGet As New DataTable
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        FYearEnd = 0

        ' The first four characters of qyqj become the start year and the last two the start
        ' month. For example, a six-character value ending in 03 gives month 3 after the Int32
        ' conversion.
        Dim mySQL As String = "select distinct left(qyqj,4),"
        mySQL += vbCrLf & "right(qyqj,2)"
        mySQL += vbCrLf & " from a_dwdm where regno = '" & Replace(str, "'", "''") & " '"
        mySQL += vbCrLf & " order by 1"
        ' This sets the shared MainConn to anyisysdb again. After the first row it points there
        ' even in database-list mode, and later rows in GetAccounts derive their providers from
        ' it.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ConnectionString, "anyisysdb")
        CurrentMainConfig.MainConn.CommandText = mySQL
        MyGet = CurrentMainConfig.MainConn.GetDataTable()

        ' Stops when no regno row matches or its year part is null or empty, leaving every output
        ' at 0.
        If MyGet Is Nothing OrElse MyGet.Rows.Count = 0 OrElse IsDBNull(MyGet.Rows(0).Item(0)) OrElse MyGet.Rows(0).Item(0) = "" Then
            Exit Sub
        End If

        FStartYear = Common.FormatValue(MyGet.Rows(0).Item(0), Enums.iDataFormat.iInt32)
        FStartPeriod = Common.FormatValue(MyGet.Rows(0).Item(1), Enums.iDataFormat.iInt32)

        Dim myPeriodLast As New DataTable
        Dim aSQL As String
        ' Takes the highest year and the lowest month among this account's a_qj rows with yjbz=0.
        ' Being an aggregate without grouping, it returns a single row.
        aSQL = "select distinct Max(left(ny,4))"
        aSQL += " ,min(right(ny,2)) "
        aSQL += " from a_qj "
        aSQL += " where yjbz=0 "
        aSQL += " Order by 1"

        db.CommandText = aSQL
        myPeriodLast = db.GetDataTable()

        ' Three cases decide the current period. A minimum month of 0 sets the year-end flag and
        ' makes period 1 of the start year current. A year after the start year makes period 12 of
        ' the start year current; for example, start year Y with yjbz=0 rows only in Y+1 gives Y
        ' and 12. Otherwise the found year and month become current.
        If Common.FormatValue(myPeriodLast.Rows(0).Item(1), Enums.iDataFormat.iInt32) = 0 Then
            FYearEnd = 1
            FCurrPeriod = 1
            FCurrYear = FStartYear
        ElseIf Common.FormatValue(myPeriodLast.Rows(0).Item(0), Enums.iDataFormat.iInt32) > FStartYear Then
            FCurrYear = FStartYear
            FCurrPeriod = 12
        Else
            FCurrYear = Common.FormatValue(myPeriodLast.Rows(0).Item(0), Enums.iDataFormat.iInt32)
            FCurrPeriod = Common.FormatValue(myPeriodLast.Rows(0).Item(1), Enums.iDataFormat.iInt32)
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty name; GetAccounts sets CompanyName on each FinRowItem from column 2 of the
    ''' account list instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Reads the lowest and highest four-character year prefixes of ny in a_qj on the selected
    ''' account's connection. It returns every year between them inclusive; for example, min Y and
    ''' max Y+2 give three entries. It returns Nothing on an empty result, a start year of 0 or
    ''' less, or an end before the start.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim rtn As List(Of Integer) = Nothing

        Dim beg_y As Integer
        Dim end_y As Integer
        Dim rtnList As New List(Of Integer)
        Dim mySQL As String = ""
        mySQL = "select distinct min(left(ny,4))"
        mySQL += " ,max(left(ny,4)) "
        mySQL += " from a_qj "
        mySQL += " Order by 1"
        CurrentRowItem.ItemConn.CommandText = mySQL

        Dim TmpYear As DataTable = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(TmpYear) Then Return rtn
        beg_y = Common.FormatValue(TmpYear.Rows(0).Item(0), Enums.iDataFormat.iInt32)
        end_y = Common.FormatValue(TmpYear.Rows(0).Item(1), Enums.iDataFormat.iInt32)

        ' Exit Function returns the function's own default value, Nothing, not rtn; with Or both
        ' comparisons are always evaluated.
        If beg_y <= 0 Or end_y < beg_y Then
            Exit Function
        End If
        For I As Integer = beg_y To end_y
            rtnList.Add(I)
        Next
        If rtnList.Count > 0 Then
            rtn = rtnList
        End If
ExitLine:
        Return rtn

    End Function

    ''' <summary>
    ''' Lists the last two characters of each ny in a_qj whose year part equals
    ''' CurrentRowItem.BegYear, and returns Nothing when none match. Because every value has two
    ''' characters, string ordering matches numeric order, so '02' sorts before '11'.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim rtn As List(Of Integer) = Nothing
        Dim mySQL As String = ""
        Dim TmpPeriod As Object = Nothing

        Dim PeriodList As List(Of Integer)
        PeriodList = New List(Of Integer)
        mySQL = "select right(ny,2)"
        mySQL += " from a_qj"
        mySQL += " where left(ny,4)='" & CurrentRowItem.BegYear & "'"
        mySQL += " order by 1"
        CurrentRowItem.ItemConn.CommandText = mySQL
        TmpPeriod = CurrentRowItem.ItemConn.GetDataTable

        If Common.CheckEmpty(TmpPeriod) Then
            Exit Function
        End If
        For I As Integer = 0 To TmpPeriod.Rows.Count - 1
            ' The Object item is converted to Integer at run time, so '03' becomes 3; a
            ' non-numeric value would throw here.
            PeriodList.Add(TmpPeriod.Rows(I).Item(0))
        Next

        If PeriodList.Count > 0 Then
            rtn = PeriodList
        End If
ExitLine:
        Return rtn
    End Function
    ''' <summary>
    ''' Hands the query returned by GetDefineData straight to the transfer and reports its success
    ''' flag.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())
    End Function


    Protected Overrides Function TransferPeriod() As Boolean
        Dim rtn As Boolean = False
        rtn = CurrentTransfer.TranData(GetPeriodSQL(Enums.ePeriodType.YearPT, 0))
        Return rtn
    End Function

    ''' <summary>
    ''' Unions the rows flagged '1' in wlmx, bmmx and xmmx of a_wl, a_bm and a_xm for the current
    ''' year into one flat project list, tagged C, D and P. Every row is level 1 and detail, with no
    ''' parent. UNION ALL takes column names from its first SELECT only, so later branches must keep
    ''' the same column order and count.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        '往来表定义
        Dim mySQL As String = ""
        mySQL = ""

        mySQL = "SELECT 'C'" & AppendColName("ProjTypeCode")
        mySQL += vbCrLf & ",wldm" & AppendColName("ProjCode")
        mySQL += vbCrLf & ",wlmc" & AppendColName("ProjName")
        mySQL += vbCrLf & ",''" & AppendColName("ProjParentCode")
        mySQL += vbCrLf & ",1" & AppendColName("ProjLevel")
        mySQL += vbCrLf & ",1" & AppendColName("ProjIsDetail")
        mySQL += vbCrLf & " FROM a_wl"
        mySQL += vbCrLf & " where yr = " & CurrentRowItem.Year
        mySQL += vbCrLf & " and WLMX='1'"
        mySQL += vbCrLf & " union all"
        mySQL += vbCrLf & " SELECT 'D'"
        mySQL += vbCrLf & ",BMDM"
        mySQL += vbCrLf & ",BMMC"
        mySQL += vbCrLf & ",''"
        mySQL += vbCrLf & ",1"
        mySQL += vbCrLf & ",1"
        mySQL += vbCrLf & " FROM a_bm"
        mySQL += vbCrLf & " where yr = " & CurrentRowItem.Year
        mySQL += vbCrLf & " and BMMX='1'"
        mySQL += vbCrLf & " union all"
        mySQL += vbCrLf & " SELECT 'P'"
        mySQL += vbCrLf & ",XMDM"
        mySQL += vbCrLf & ",XMMC"
        mySQL += vbCrLf & ",''"
        mySQL += vbCrLf & ",1"
        mySQL += vbCrLf & ",1"
        mySQL += vbCrLf & " FROM a_xm"
        mySQL += vbCrLf & " where yr = " & CurrentRowItem.Year
        mySQL += vbCrLf & " and XMMX='1'"
        ' Sorting by type code and then project code keeps each of the C, D and P blocks together.
        mySQL += vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(mySQL)
    End Function
    ''' <summary>
    ''' Emits at most one row each for types C, D and P. A type appears only when its table has rows
    ''' for the current year, because DISTINCT over constants collapses a table's rows to one. For
    ''' example, a year with no a_bm rows yields no D type.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim mySQL As String = ""

        mySQL = "SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        mySQL += vbCrLf & ",'往来单位'" & AppendColName("ProjTypeName")
        mySQL += vbCrLf & " FROM a_wl"
        mySQL += vbCrLf & " where yr = " & CurrentRowItem.Year
        mySQL += vbCrLf & " union all"
        mySQL += vbCrLf & " SELECT distinct 'D'"
        mySQL += vbCrLf & ",'部门核算'"
        mySQL += vbCrLf & " FROM a_bm"
        mySQL += vbCrLf & " where yr = " & CurrentRowItem.Year
        mySQL += vbCrLf & " union all"
        mySQL += vbCrLf & " SELECT distinct 'P'"
        mySQL += vbCrLf & ",'项目核算'"
        mySQL += vbCrLf & " FROM a_xm"
        mySQL += vbCrLf & " where yr = " & CurrentRowItem.Year
        mySQL += vbCrLf & " ORDER BY 1"
        Return CurrentTransfer.TranData(mySQL)
    End Function

    ''' <summary>
    ''' Maps a_km for the current year to account rows. AcctDC is 1 for kmxz 1 or 4 and -1
    ''' otherwise. AcctProjCount adds the 0/1 flags wl, bm and xm, and each set flag puts its type
    ''' code C, D or P in slot 1, 2 or 3, matching TransferProject's codes. For example, wl='1',
    ''' bm='0', xm='1' gives a count of 2 with C and P. zhgs '3' and '2' set the two FX_ flags to
    ''' '1'.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim mySQL As String = ""

        mySQL = "SELECT kmdm" & AppendColName("AcctCode")
        mySQL += vbCrLf & ",kmmc" & AppendColName("AcctName")
        mySQL += vbCrLf & ",KMXZ" & AppendColName("AcctCate")
        mySQL += vbCrLf & ",case when kmxz= '1' or kmxz='4' then 1 else -1 end" & AppendColName("AcctDC")

        mySQL += vbCrLf & ",convert(int,wl)+convert(int,bm)+convert(int,xm) " & AppendColName("AcctProjCount")
        mySQL += vbCrLf & ",case when wl='1' then 'C' else NULL end " & AppendColName("AcctProjTypeCode1")
        mySQL += vbCrLf & ",case when bm='1' then 'D' else NULL end " & AppendColName("AcctProjTypeCode2")
        mySQL += vbCrLf & ",case when xm='1' then 'P' else NULL end " & AppendColName("AcctProjTypeCode3")

        mySQL += vbCrLf & ",(case when zhgs='3' then '1' else '0' end)" & AppendColName("FX_SFSLHS")
        mySQL += vbCrLf & ",jldw" & AppendColName("FX_SLHSUnit")
        mySQL += vbCrLf & ",(case when zhgs='2' then '1' else '0' end)" & AppendColName("FX_SFQMTH")
        mySQL += vbCrLf & ",wbdm" & AppendColName("FX_WBBZ")

        mySQL += vbCrLf & " FROM a_km "
        mySQL += vbCrLf & " where yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " Order By kmdm"

        Return CurrentTransfer.TranData(mySQL)

    End Function
    ''' <summary>
    ''' Builds one UNION ALL query. It starts with a per-account block from a_kmye, left-joined to
    ''' foreign-currency balances. Six blocks follow, from a_wlye, a_bmye, a_xmye, a_bmwl, a_bmxm
    ''' and a_xmwl, each for accounts carrying exactly that mix of dimension flags. Every block
    ''' computes the opening balance the same way from str and strQty.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim mySQL As String = ""
        '期初余额计算公式：
        '损益类：－本期累计
        '资产、支出类：　期初 ＋ 本期累计
        '负债、收入类：　期初 － 本期累计
        Dim str As String
        str = "(y.ncjfye - y.ncdfye"
        Dim strQty As String
        strQty = "(y.ncjfsl - y.ncdfsl"
        Dim Intbegper As Integer
        ' For use month 4, months 1 to 3 are appended, giving (y.ncjfye - y.ncdfye + y.jfje1 -
        ' y.dfje1 + y.jfje2 - y.dfje2 + y.jfje3 - y.dfje3 ) signed +1 for kmxz 1 or 4 and -1
        ' otherwise. Use month 1 or less appends nothing. The text refers to y and an unqualified
        ' kmxz, so each block embedding it aliases its balance table as y and joins a_km.
        For I As Object = 1 To Common.FormatValue(CurrentRowItem.AcctInfo_UseMonth, Enums.iDataFormat.iInt32) - 1
            str += " + y.jfje" & I & " - y.dfje" & I
            strQty += " + y.jfsl" & I & " - y.dfsl" & I
        Next
        str += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
        strQty += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
        Intbegper = Common.FormatValue(CurrentRowItem.AcctInfo_UseMonth, Enums.iDataFormat.iInt32)

        ' The outer select reads from derived table a, with currency columns taken from z. z has
        ' no row for accounts without a zhgs='2' currency entry, hence the isnull defaults to ''
        ' and 0.
        mySQL = "select a.kmdm " & AppendColName("AcctCode")
        mySQL += vbCrLf & ",a.fzhs1 " & AppendColName("ProjCode1")
        mySQL += vbCrLf & ",a.fzhs2 " & AppendColName("ProjCode2")
        mySQL += vbCrLf & ",a.fzhs3 " & AppendColName("ProjCode3")
        mySQL += vbCrLf & ",a.LJ_JF " & AppendColName("FX_LJ_JF")
        mySQL += vbCrLf & ",a.LJ_DF " & AppendColName("FX_LJ_DF")
        mySQL += vbCrLf & ",a.LJ_JF_SL " & AppendColName("FX_LJ_JF_SL")
        mySQL += vbCrLf & ",a.LJ_DF_SL " & AppendColName("FX_LJ_DF_SL")
        mySQL += vbCrLf & ",(case when isnull(z.wbdm,'')='' then '' else z.wbdm end) " & AppendColName("FX_CurNO")
        mySQL += vbCrLf & ",(case when isnull(z.wbmc,'')='' then '' else z.wbmc end) " & AppendColName("FX_CurName")
        mySQL += vbCrLf & ",(case when isnull(z.wb_yuanbi,0)=0 then 0 else z.wb_yuanbi end) " & AppendColName("FX_BAmount_s")
        mySQL += vbCrLf & ",(case when isnull(z.wb_jje,0)=0 then 0 else z.wb_jje end) " & AppendColName("FX_LJ_JF_WB")
        mySQL += vbCrLf & ",(case when isnull(z.wb_dje,0)=0 then 0 else z.wb_dje end) " & AppendColName("FX_LJ_DF_WB")

        mySQL += vbCrLf & ",a.QCYE " & AppendColName("BegBal")
        mySQL += vbCrLf & ",a.QCSL " & AppendColName("BegQty")
        mySQL += vbCrLf & "from"
        mySQL += vbCrLf & "("
        mySQL += vbCrLf & "("
        mySQL += vbCrLf & "SELECT y.kmdm as kmdm"
        ' Emits three blank dimension columns, fzhs1 to fzhs3, so the account-level block has the
        ' same 15 columns as each dimension block.
        For I As Integer = 1 To 3
            mySQL += vbCrLf & ",'' "
            Select Case I
                Case 1
                    mySQL += vbCrLf & " as fzhs1"
                Case 2
                    mySQL += vbCrLf & " as fzhs2"
                Case 3
                    mySQL += vbCrLf & " as fzhs3"
            End Select
        Next

        Dim strjf As String = "("
        Dim strdf As String = "("
        Dim strsljf As String = "("
        Dim strsldf As String = "("
        ' When the first month is 1 or less the loop below would run zero times and leave each sum as a
        ' lone "(", which is not valid SQL, so zeros are written instead.
        If Intbegper <= 1 Then
            mySQL += vbCrLf & ",0 as LJ_JF"
            mySQL += vbCrLf & ",0 as LJ_DF"
            mySQL += vbCrLf & ",0 as LJ_JF_SL"
            mySQL += vbCrLf & ",0 as LJ_DF_SL"
        Else
            ' The last month closes the parenthesis instead of adding a plus. For example,
            ' Intbegper 3 yields (jfje1+jfje2) for LJ_JF, and likewise for the other three sums.
            For I As Integer = 1 To Intbegper - 1
                If I <> Intbegper - 1 Then
                    strjf += "jfje" & I & "+"
                    strdf += "dfje" & I & "+"
                    strsljf += "jfsl" & I & "+"
                    strsldf += "dfsl" & I & "+"
                Else
                    strjf += "jfje" & I & ")"
                    strdf += "dfje" & I & ")"
                    strsljf += "jfsl" & I & ")"
                    strsldf += "dfsl" & I & ")"
                End If
            Next
            mySQL += vbCrLf & "," & strjf & "as LJ_JF"
            mySQL += vbCrLf & "," & strdf & "as LJ_DF"
            mySQL += vbCrLf & "," & strsljf & "as LJ_JF_SL"
            mySQL += vbCrLf & "," & strsldf & "as LJ_DF_SL"
        End If
        ' The outer query does not select these blank currency columns of a; it takes its currency
        ' values from z.
        mySQL += vbCrLf & ",'' as CurNo"
        mySQL += vbCrLf & ",'' as CurName"
        mySQL += vbCrLf & ",'' as BAmount_s"
        mySQL += vbCrLf & ",'' as LJ_JF_WB"
        mySQL += vbCrLf & ",'' as LJ_DF_WB"
        mySQL += vbCrLf & "," & str & " as QCYE"
        mySQL += vbCrLf & "," & strQty & " as QCSL"
        mySQL += vbCrLf & " FROM a_kmye y"
        mySQL += vbCrLf & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
        mySQL += vbCrLf & " WHERE y.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " )a"
        mySQL += vbCrLf & " left join "
        mySQL += vbCrLf & " ("
        ' z yields one row per account and currency from a_wbye for zhgs='2' accounts. Each such
        ' row produces its own output row after the left join on account code.
        mySQL += vbCrLf & " SELECT y.kmdm as wb_kmdm"
        mySQL += vbCrLf & ",y.wbdm as wbdm"
        mySQL += vbCrLf & ",w.wbmc as wbmc"
        mySQL += vbCrLf & ",(y.ncjfye - y.ncdfye ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end) as wb_yuanbi"

        Dim strfangxiang1 As String = "("
        Dim strfangxiang2 As String = "("
        If Intbegper <= 1 Then
            mySQL += vbCrLf & ",0 as wb_jje"
            mySQL += vbCrLf & ",0 as wb_dje"
        Else
            ' Same closing-parenthesis pattern for the monthly foreign-currency columns. For
            ' example, Intbegper 2 gives (jfwb1) and (dfwb1).
            For I As Integer = 1 To Intbegper - 1
                If I <> Intbegper - 1 Then
                    strfangxiang1 += "jfwb" & I & "+"
                    strfangxiang2 += "dfwb" & I & "+"
                Else
                    strfangxiang1 += "jfwb" & I & ")"
                    strfangxiang2 += "dfwb" & I & ")"
                End If
            Next
            mySQL += vbCrLf & "," & strfangxiang1 & "as wb_jje"
            mySQL += vbCrLf & "," & strfangxiang2 & "as wb_dje"
        End If
        mySQL += vbCrLf & " FROM (a_km k"
        mySQL += vbCrLf & "  inner Join a_wbye y on k.kmdm=y.kmdm and k.yr=y.yr"
        mySQL += vbCrLf & ") inner join a_wb w on y.wbdm=w.wbdm and y.yr=w.yr"
        mySQL += vbCrLf & " where k.yr= " & CurrentRowItem.Year
        mySQL += vbCrLf & " and k.zhgs= '2'"
        mySQL += vbCrLf & " )z"
        mySQL += vbCrLf & " on a.kmdm=z.wb_kmdm"
        ' Closes the parenthesised left-join query. Each following branch is a plain SELECT whose
        ' 15 positions must line up with the first branch: code, three dimension slots, four
        ' cumulative values, two currency texts, three currency amounts, balance and quantity.
        mySQL += vbCrLf & " )"
        mySQL += vbCrLf & vbCrLf & " Union All" & vbCrLf
        ' Accounts with only wl set (wl='1', bm='0', xm='0') fill dimension slot 1 from a_wlye,
        ' limited to a_wl rows with wlmx='1'. Their cumulative and currency columns are zero or
        ' blank.
        mySQL += vbCrLf & " SELECT y.kmdm "
        mySQL += vbCrLf & ",y.wldm "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & "," & str
        mySQL += vbCrLf & "," & strQty
        mySQL += vbCrLf & " FROM (a_km k"
        mySQL += vbCrLf & "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
        mySQL += vbCrLf & " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        mySQL += vbCrLf & " WHERE k.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='0'"
        mySQL += vbCrLf & " and w.wlmx='1'"
        mySQL += vbCrLf & vbCrLf & " Union All" & vbCrLf
        ' Accounts with only bm set fill slot 2 from a_bmye, limited to a_bm rows with bmmx='1'.
        mySQL += vbCrLf & " SELECT y.kmdm "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",y.bmdm "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & "," & str
        mySQL += vbCrLf & "," & strQty
        mySQL += vbCrLf & " FROM (a_km k"
        mySQL += vbCrLf & "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
        mySQL += vbCrLf & " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        mySQL += vbCrLf & " WHERE k.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='0'"
        mySQL += vbCrLf & " and b.bmmx='1'"
        mySQL += vbCrLf & vbCrLf & " Union All" & vbCrLf
        ' Accounts with only xm set fill slot 3 from a_xmye, limited to a_xm rows with xmmx='1'.
        mySQL += vbCrLf & " SELECT y.kmdm "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",y.xmdm "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & "," & str
        mySQL += vbCrLf & "," & strQty
        mySQL += vbCrLf & " FROM (a_km k"
        mySQL += vbCrLf & "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
        mySQL += vbCrLf & " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        mySQL += vbCrLf & " WHERE k.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " and k.wl='0' and k.bm='0' and k.xm='1'"
        mySQL += vbCrLf & " and x.xmmx='1'"
        mySQL += vbCrLf & vbCrLf & " Union All" & vbCrLf
        ' Two-flag accounts follow: a_bmwl fills slots 1 and 2 here, a_bmxm fills slots 2 and 3,
        ' and a_xmwl fills slots 1 and 3. Accounts with all three flags set get no dimension
        ' block, and accounts with none appear only in the first block.
        mySQL += vbCrLf & " SELECT y.kmdm "
        mySQL += vbCrLf & ",y.wldm "
        mySQL += vbCrLf & ",y.bmdm "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & "," & str
        mySQL += vbCrLf & "," & strQty
        mySQL += vbCrLf & " FROM ((a_km k"
        mySQL += vbCrLf & "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
        mySQL += vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        mySQL += vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        mySQL += vbCrLf & " WHERE k.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " and k.wl='1' and k.bm='1' and k.xm='0'"
        mySQL += vbCrLf & " and b.bmmx='1'"
        mySQL += vbCrLf & " and w.wlmx='1'"
        mySQL += vbCrLf & vbCrLf & " Union All" & vbCrLf
        mySQL += vbCrLf & " SELECT y.kmdm "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",y.bmdm "
        mySQL += vbCrLf & ",y.xmdm "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & "," & str
        mySQL += vbCrLf & "," & strQty
        mySQL += vbCrLf & " FROM ((a_km k"
        mySQL += vbCrLf & "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
        mySQL += vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        mySQL += vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        mySQL += vbCrLf & " WHERE k.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='1'"
        mySQL += vbCrLf & " and b.bmmx='1'"
        mySQL += vbCrLf & " and x.xmmx='1'"
        mySQL += vbCrLf & vbCrLf & " Union All" & vbCrLf
        mySQL += vbCrLf & " SELECT y.kmdm "
        mySQL += vbCrLf & ",y.wldm "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",y.xmdm "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",'' "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & ",0 "
        mySQL += vbCrLf & "," & str
        mySQL += vbCrLf & "," & strQty
        mySQL += vbCrLf & " FROM ((a_km k"
        mySQL += vbCrLf & "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
        mySQL += vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        mySQL += vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        mySQL += vbCrLf & " WHERE k.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='1'"
        mySQL += vbCrLf & " and x.xmmx='1'"
        mySQL += vbCrLf & " and w.wlmx='1'"
        ' The loop extends the ordering to order by 1,2,3,4, sorting by account and then by the
        ' three dimension slots.
        mySQL += vbCrLf & " order by 1"
        For I As Integer = 1 To 3
            mySQL += vbCrLf & "," & I + 1
        Next
        Return CurrentTransfer.TranData(mySQL)
    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each gives every a_kmye account's
    ''' opening balance for that period plus that month's debit, credit and quantities. The first
    ''' call passes one argument; later calls add True. Any failed call returns False at once, while
    ''' an empty period range skips the loop and returns True.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        '全年会计金额
        Dim mySQL As String = ""
        Dim strBal As String
        Dim strQty As String
        mySQL = ""

        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            '期初余额计算公式：
            '损益类：－本期累计
            '资产、支出类：　期初 ＋ 本期累计
            '负债、收入类：　期初 － 本期累计

            strBal = "(isnull(y.ncjfye,0) - isnull(y.ncdfye,0)"
            strQty = "(isnull(y.ncjfsl,0) - isnull(y.ncdfsl,0)"
            ' Unlike TransferBalance, each term is wrapped in isnull(...,0), so one null month
            ' does not make the whole sum null. Period 3, for example, adds months 1 and 2 to the
            ' year-opening figures.
            For j As Integer = 1 To i - 1
                strBal += " + isnull(y.jfje" & j & ",0) - isnull(y.dfje" & j & ",0)"
                strQty += " + isnull(y.jfsl" & j & ",0) - isnull(y.dfsl" & j & ",0)"
            Next
            strBal += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
            strQty += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"

            mySQL = "SELECT y.kmdm " & AppendColName("Code")
            ' The period number is written as a literal column so rows from the separate calls
            ' stay distinguishable.
            mySQL += vbCrLf & "," & i & AppendColName("IntPeriod")
            mySQL += vbCrLf & "," & strBal & AppendColName("BegBal")
            mySQL += vbCrLf & "," & strQty & AppendColName("BegQty")
            mySQL += vbCrLf & ",jfje" & i & AppendColName("DebitBal")
            mySQL += vbCrLf & ",dfje" & i & AppendColName("CreditBal")
            mySQL += vbCrLf & ",jfsl" & i & AppendColName("DebitQty")
            mySQL += vbCrLf & ",dfsl" & i & AppendColName("CreditQty")

            mySQL += vbCrLf & " FROM a_kmye y"
            mySQL += vbCrLf & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"

            mySQL += vbCrLf & " WHERE y.yr=" & CurrentRowItem.Year

            mySQL += vbCrLf & " order by 1"

            If i = CurrentRowItem.BegPeriod Then
                If Not Me.CurrentTransfer.TranData(mySQL) Then Return False
            Else
                If Not Me.CurrentTransfer.TranData(mySQL, True) Then Return False
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads voucher headers joined to their lines for the current year and the months BegPeriod
    ''' through EndPeriod. It keeps only headers whose jz is not empty and whose sts is not '作废',
    ''' ordered by date, voucher number and line sequence.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim mySQL As String = ""

        '----------------------------------------
        '提取条件设置
        mySQL = "SELECT NULL" & AppendColName("Flag")
        mySQL += vbCrLf & ",m.pzrq" & AppendColName("MakeDate")
        mySQL += vbCrLf & ",m.mon" & AppendColName("IntPeriod")
        ' pzh is split at a fixed width: the first five characters, right-trimmed, are the group
        ' and the rest is the number. For example, 'ABC  0012' gives group 'ABC' and number
        ' '0012'.
        mySQL += vbCrLf & ",rtrim(left(m.pzh,5))" & AppendColName("VchGroup")
        mySQL += vbCrLf & ",right(m.pzh,Len(m.pzh)-5)" & AppendColName("GroupNum")
        mySQL += vbCrLf & ",m.fj" & AppendColName("AttachmentCount")
        mySQL += vbCrLf & ",b.kmdm" & AppendColName("AcctCode")
        mySQL += vbCrLf & ",b.wl" & AppendColName("ProjCode1")
        mySQL += vbCrLf & ",b.bm" & AppendColName("ProjCode2")
        mySQL += vbCrLf & ",b.xm" & AppendColName("ProjCode3")
        mySQL += vbCrLf & ",b.zy" & AppendColName("Summary")

        mySQL += vbCrLf & ",b.j_je" & AppendColName("DebitBal")
        mySQL += vbCrLf & ",b.d_je" & AppendColName("CreditBal")
        mySQL += vbCrLf & ",b.jfsl" & AppendColName("DebitQty")
        mySQL += vbCrLf & ",b.dfsl" & AppendColName("CreditQty")
        mySQL += vbCrLf & ",m.lr" & AppendColName("MakeUser")

        '外币汇率扩展
        mySQL += vbCrLf & ",round((case when isnull(w.wbfl,0)=0 then 0 else w.wbfl end),6)" & AppendColName("FX_Rate")
        mySQL += vbCrLf & ",(case when k.zhgs='3' then k.jldw else '' end)" & AppendColName("FX_UnitID")
        ' Unit price is debit amount over debit quantity when both are non-zero, else the credit
        ' pair, else 0. For example, a debit of 150 for quantity 3 gives 50.
        mySQL += vbCrLf & ",(case when isnull(b.jfsl,0)<>0 and isnull(b.j_je,0)<>0 then (b.j_je/b.jfsl) "
        mySQL += vbCrLf & "       when isnull(b.dfsl,0)<>0 and isnull(b.d_je,0)<>0 then (b.d_je/b.dfsl) "
        mySQL += vbCrLf & "  else 0 end )" & AppendColName("FX_Price")
        '计算外币金额－本位币
        mySQL += vbCrLf & ",(b.jfwb-b.dfwb) * round((case when isnull(w.wbfl,0)=0 then 0 else w.wbfl end),6)" & AppendColName("FX_Amount_s")
        mySQL += vbCrLf & ",w.wbdm" & AppendColName("FX_CurNO")
        mySQL += vbCrLf & ",w.wbmc" & AppendColName("FX_CurName")

        mySQL += vbCrLf & " FROM ((a_pzHead m "
        mySQL += vbCrLf & " Inner Join a_pzBody b on m.pzh=b.pzh and m.yr=b.yr and m.mon = b.mon "
        mySQL += vbCrLf & " )left join a_wb w on w.wbdm = b.wbdm and w.yr = b.yr"
        mySQL += vbCrLf & " )left join a_km k on b.kmdm=k.kmdm and b.yr =k.yr"
        mySQL += vbCrLf & " WHERE m.jz <> '' "
        mySQL += vbCrLf & " and m.sts <> '作废'"
        mySQL += vbCrLf & " and m.yr=" & CurrentRowItem.Year
        mySQL += vbCrLf & " and m.mon between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        mySQL += vbCrLf & " order by m.pzrq,m.pzh,b.seq"

        Return CurrentTransfer.TranData(mySQL)
    End Function
    ''' <summary>
    ''' This and the inventory, wage and fixed-asset transfers below pass TranData an empty query
    ''' string and return its result as their success flag.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim mySQL As String = ""
        mySQL = ""

        Return CurrentTransfer.TranData(mySQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferICBal() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferICList() As Boolean
        Dim mySQL As String = ""

        Return CurrentTransfer.TranData(mySQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferWage() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function

    ''' <summary>
    ''' Last of the empty-query transfers; like the others, its result depends solely on how
    ''' TranData treats an empty string.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim mySQL As String = ""
        Return CurrentTransfer.TranData(mySQL)
    End Function
End Class
