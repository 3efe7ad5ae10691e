' Adapts a SQL Server accounting database to the shared collection framework by overriding
' LibFinCollect hooks. Initial registers the tables to check. InstallResults finds the
' installation folder from a Start-menu shortcut, and AutoGet copies server, user and password
' from an ini file into the connection settings. GetAccounts lists account sets and gives each its
' own connection (ItemConn); GetYears and GetPeriods then query through CurrentRowItem.ItemConn.
' Each Transfer method builds T-SQL with AppendColName aliases and passes it to
' CurrentTransfer.TranData, scoped by CurrentRowItem.Year and, in places, BegPeriod and EndPeriod.
Imports Std
Imports Core
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Collections
Imports System.IO
Imports System.Data.SqlClient
Imports Extend
Public Class AY6xSQL
    Inherits LibFinCollect
    Protected Overrides Sub Initial()
        ' The provider type is set to SQL Server before any checkers are registered, so later
        ' connections and checks use SQL Server syntax.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer
        'Add Check Items
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "a_km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_kmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_wlye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_wl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_bmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_bm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_xmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_xm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_bmwl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_bmxm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "a_xmwl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "a_kmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "a_km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "a_qj"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "a_bm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "a_wl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "a_xm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "a_bm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "a_wl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "a_xm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "a_pzHead"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "a_pzBody"))
    End Sub
    Protected Overloads Overrides Function AutoGet() As Boolean
        ' xret is never assigned, so the method returns False on every path. Its only effect is
        ' the connection settings it writes.
        Dim xret As Boolean = False
        ' The ini file is only looked for when the search result carries a folder. With an empty
        ' parameter, nothing is read.
        If CurrentSearchResult.Parameter <> "" Then
            Dim sDblinkPath As String = CurrentSearchResult.Parameter + "\dbsql.ini"
            If System.IO.File.Exists(sDblinkPath) = True Then
                Dim Server As String = Trim(Extend.FileOperator.ReadProFile(sDblinkPath, "Setup", "Server"))
                Dim User As String = Trim(Extend.FileOperator.ReadProFile(sDblinkPath, "Setup", "user"))
                Dim Pass As String = Trim(Extend.FileOperator.ReadProFile(sDblinkPath, "Setup", "pass"))

                ' Each value overwrites the current setting only when the ini entry is non-empty
                ' after Trim. A blank or absent key keeps the earlier server, user or password.
                If Server <> "" Then CurrentMainConfig.ConnectParamter.Server = Server
                If User <> "" Then CurrentMainConfig.ConnectParamter.User = User
                If Pass <> "" Then CurrentMainConfig.ConnectParamter.Password = Pass
            End If
        End If
        Return xret
    End Function
    'параметры инсталляции результатов
    Protected Overloads Overrides Function InstallResults() As List(Of SearchParameter)
        Dim plist As List(Of Std.SearchParameter) = Nothing
        Dim xresults As New List(Of Std.SearchParameter)
        Dim xHash As New Hashtable()
        Dim xAL As New ArrayList()

        Dim SProName As String = ""
        Dim SPath As String = ""
        SProName = ""
        SPath = ""
        ' The shortcut is looked for first under the current user's Programs folder. If
        ' GetFolderPath returns an empty string, SPath stays empty and the File.Exists check
        ' fails.
        SPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs)
        If SPath <> "" Then SPath = SPath + "\安易WEB版企业管理系统V6\安易V6控制台.lnk"
        If System.IO.File.Exists(SPath) = True Then
            ' Lnkrder gives the shortcut's target file path, and xGetPath strips the file name
            ' from it, leaving the folder that is reported below.
            SPath = Lnkrder(SPath)
            SPath = xGetPath(SPath)
        Else
            ' Fallback one swaps the user-name path segment for "All Users" to reach the shared
            ' Start menu. If that file is still absent, a fixed ProgramData location is tried.
            SPath = Replace(SPath, "\" + System.Environment.UserName + "\", "\All Users\")
            If System.IO.File.Exists(SPath) = False Then SPath = "C:\ProgramData\Microsoft\Windows\Start Menu\Programs\安易WEB版企业管理系统V6\安易V6控制台.lnk"
            If System.IO.File.Exists(SPath) = True Then
                SPath = Lnkrder(SPath)
                SPath = xGetPath(SPath)
            Else
                ' When no shortcut is found, Exit Function returns Nothing rather than an empty
                ' list, so callers see no installation at all.
                Exit Function
            End If
        End If
        ' Exactly one result is produced: a fixed display name paired with the folder found above.
        SProName = "安易ERP-V6(For SQL)@(SQL Server)"
        xresults.Add(New SearchParameter(SProName, SPath))
        plist = xresults
        Return plist
    End Function

    Private Function xGetPath(ByVal sPath As String) As String
        ' With On Error Resume Next, any runtime error leaves the return value at the empty string
        ' set on the next line.
        On Error Resume Next
        xGetPath = ""
        ' A trailing backslash is removed first, so "C:\a\b\" yields "C:\a" like "C:\a\b" does,
        ' instead of returning the path unchanged.
        If Right(sPath, 1) = "\" Then sPath = Left(sPath, Len(sPath) - 1)
        ' Cuts at the last backslash by finding the first one in the reversed string. For
        ' "C:\a\b\c.exe" (length 12), the reversed text has "\" at position 6, and Left(12 - 6)
        ' gives "C:\a\b". A path with no backslash gives "".
        If InStr(1, sPath, "\") = 0 Then
            xGetPath = ""
        Else : xGetPath = (Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\")))
        End If
    End Function
    ''' <summary>
    ''' 快捷方式解析:获得快捷方式的指向
    ''' </summary>
    ''' <returns>快捷方式的指向</returns>
    Public Shared Function Lnkrder(ByVal LnkPath As String) As String
        Dim str As String = ""
        ' Returns "" without touching COM when the file does not exist or the name does not end in
        ' ".lnk".
        If Not File.Exists(LnkPath) Or Right(LnkPath, 4) <> ".lnk" Then
            Return str
        End If
        Dim oShell, oShortcut As Object
        Try
            ' Late-bound WScript.Shell COM object. CreateShortcut on an existing .lnk loads it,
            ' and its TargetPath property gives the file the shortcut points to.
            oShell = CreateObject("wscript.shell")
            oShortcut = oShell.CreateShortcut(LnkPath)
            str = oShortcut.targetpath
        Catch ex As Exception
            ' On any COM failure, the error text is shown in a message box and the method still
            ' returns "", so callers only ever see a string.
            Common.MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "")
        End Try
        Return str
    End Function

    Protected Overloads Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim res As List(Of FinRowItem) = Nothing
        'new List
        Dim xlist As New List(Of FinRowItem)()
        'get cmd
        Dim cmdtext As String = ""
        'get para
        Dim dt As Object
        ' In S1 mode, account sets are read from the a_dwdm table of the anyisysdb database.
        ' Otherwise, the databases on the server that hold an A_QJ table are listed from master.
        ' Either way, each row is read by column position 0 to 3.
        If AccountLoadCate = StdEnum.LoadCate.S1 Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBaseName, "anyisysdb")
            '------------------------------
            cmdtext = "select distinct dwdm,"
            ' Column 1 is a display label, e.g. dwdm "001" and dwmc "Head Office" give "001 | Head
            ' Office". Column 3 (regno) is later used as the database name.
            cmdtext += vbCrLf + "dwdm + ' | ' + dwmc ,"
            cmdtext += vbCrLf + "dwmc,"
            cmdtext += vbCrLf + "regno"
            cmdtext += vbCrLf + " from a_dwdm"
            cmdtext += vbCrLf + " order by 1"
            '------------------------------
            CurrentMainConfig.MainConn.CommandText = cmdtext
            dt = CurrentMainConfig.MainConn.GetDataTable
        Else
            'joining other
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBaseName, "master")
            dt = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "A_QJ")
        End If
        ' An empty or missing table returns Nothing, not an empty list. The same happens when the
        ' loop adds nothing.
        If Common.CheckEmpty(dt) Then Return res
        Dim xitem As FinRowItem
        For j As Integer = 0 To dt.Rows.Count - 1 Step 1
            ' Each account set gets its own provider. It is copied from the main connection with
            ' only the database name changed to column 3, so later queries for that set run
            ' against its own database.
            Dim xconn As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBaseName, dt.Rows(j).Item(3))
            xitem = New FinRowItem()
            ' Fills the item's start and current year and month by querying that set's database.
            ' If its period tables are empty, these stay at 0.
            OnGetKingDeeOption(dt.Rows(j).Item(3), xconn, xitem.AcctInfo_UseYear, xitem.AcctInfo_UseMonth, xitem.AcctInfo_CurrentYear, xitem.AcctInfo_CurrentMonth)
            xitem.Code = dt.Rows(j).Item(0)
            xitem.Name = dt.Rows(j).Item(1)
            xitem.CompanyName = dt.Rows(j).Item(2)
            xitem.ItemConn = xconn
            ' The database name is also kept in ExpPara under "DBName" for later steps that need
            ' it by key.
            xitem.ExpPara.Add("DBName", dt.Rows(j).Item(3))
            xlist.Add(xitem)
        Next
        If xlist.Count > 0 Then res = xlist
        Return res
    End Function

    Private Sub OnGetKingDeeOption(ByVal str As String, ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        ' All four outputs are reset to 0 first. An empty period table therefore leaves zeros
        ' instead of values from a previous account set.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        ' ny is read as a six-character year-month text: "202003" gives start year 2020 and month
        ' 3. The first open row (yjbz='0') in n_qj is taken as the start.
        db.CommandText = "select   top 1 LEFT(ny,4) as 启用期,RIGHT(ny,2) as 启用月 from n_qj  where yjbz='0' order by ny "
        Dim dtYear As DataTable = db.GetDataTable
        If Common.CheckEmpty(dtYear) = False Then
            FStartYear = Common.FormatValue(dtYear.Rows(0).Item("启用期"), Enums.iDataFormat.Number, Nothing, -1)
            FStartPeriod = Common.FormatValue(dtYear.Rows(0).Item("启用月"), Enums.iDataFormat.Number, Nothing, -1)
        End If
        ' The current period is taken the same way, but from a_qj: the earliest ny whose yjbz is
        ' '0'. If a_qj is empty, the start values are kept and the current values stay 0.
        db.CommandText = "select top 1  LEFT(ny,4) as 当前期,RIGHT(ny,2) as 当前月 from a_qj  where yjbz='0'  order by  ny"
        Dim dtPeriod As DataTable = db.GetDataTable
        If Common.CheckEmpty(dtPeriod) Then Exit Sub
        FCurrYear = Common.FormatValue(dtPeriod.Rows(0).Item("当前期"), Enums.iDataFormat.Number, Nothing, -1)
        FCurrPeriod = Common.FormatValue(dtPeriod.Rows(0).Item("当前月"), Enums.iDataFormat.Number, Nothing, -1)
    End Sub

    Protected Overloads Overrides Function GetCompanyName() As String
        Return ""
    End Function
    Protected Overloads Overrides Function GetYears() As List(Of Integer)
        ' Years are read through CurrentRowItem.ItemConn, so this needs an account set chosen from
        ' GetAccounts.
        Dim res As List(Of Integer) = Nothing
        Dim minyear, maxyear As Integer
        'new List
        Dim xlist As New List(Of Integer)
        'get cmd
        Dim cmdtext As String = "select distinct min(left(ny,4))"
        cmdtext += " ,max(left(ny,4)) "
        cmdtext += " from n_qj "
        cmdtext += " where yjbz='0'"
        cmdtext += " Order by 1"
        CurrentRowItem.ItemConn.CommandText = cmdtext
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Function
        minyear = Common.FormatValue(dt.Rows(0).Item(0), Enums.iDataFormat.Number, Nothing, -1)
        maxyear = Common.FormatValue(dt.Rows(0).Item(1), Enums.iDataFormat.Number, Nothing, -1)

        ' A non-positive minimum or a maximum below the minimum returns Nothing, as does an empty
        ' result.
        If minyear <= 0 Or maxyear < minyear Then
            Exit Function
        End If

        For ayear As Integer = minyear To maxyear
            xlist.Add(ayear)
        Next

        If xlist.Count > 0 Then
            res = xlist
        End If
        Return res
    End Function

    Protected Overloads Overrides Function GetPeriods() As List(Of Integer)
        Dim res As List(Of Integer) = Nothing
        'new List
        Dim xlist As New List(Of Integer)
        'get cmd
        Dim cmdtext As String = "select right(ny,2)"
        cmdtext += " from n_qj"
        cmdtext += " where left(ny,4)='" & CurrentRowItem.Year & "'"
        cmdtext += " and yjbz='0' "
        cmdtext += " order by 1"
        CurrentRowItem.ItemConn.CommandText = cmdtext
        Dim dt As Object = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Function
        For j As Integer = 0 To dt.Rows.Count - 1 Step 1
            ' The value is a string such as "03". It becomes Integer 3 when added to the List(Of
            ' Integer) through late binding.
            xlist.Add(dt.Rows(j).Item(0))
        Next
        If xlist.Count > 0 Then res = xlist
        Return res
    End Function

    Protected Overloads Overrides Function TransferDefine() As Boolean
        ' Delegates entirely to the base class's GetDefineData for the command and passes the
        ' result to TranData.
        Return CurrentTransfer.TranData(GetDefineData())
    End Function
    '----------------------  
    'Balance
    '--------------------
    '-------------------------------------------------------
    ' Перевод имеющихся отчетных периодов
    '-------------------------------------------------------
    Protected Overloads Overrides Function TransferPeriod() As Boolean
        Dim res As Boolean = False
        Dim cmdtext As String = ""
        '------------------------
        cmdtext = ""
        ' Each period row is a_qj row b. The self-join finds the period whose numeric ny is one
        ' higher, e.g. 202003 joins to 202004.
        cmdtext = "select right(b.ny,2)" + AppendColName("IntPeriod")
        cmdtext += vbCrLf + ",b.ksrq" + AppendColName("StartPeriod")
        ' The end date is the next period's start minus one day. When no next period exists (e.g.
        ' 202012 has no 202013), Jan 1 of the following year minus one day is used: for 2020 that
        ' gives 2020-12-31.
        cmdtext += vbCrLf + ",IsNull(e.ksrq,convert(datetime, '" & CurrentRowItem.Year + 1 & "-01-01'))-1" + AppendColName("EndPeriod")
        cmdtext += vbCrLf + ",b.yjbz" + AppendColName("FX_perdStatus")
        cmdtext += vbCrLf + " from a_qj as b "
        cmdtext += vbCrLf + " Left Join a_qj as e On convert(int,b.ny) + 1 = convert(int,e.ny) "
        ' LIKE with the year prefix selects every period of CurrentRowItem.Year, open or closed.
        ' yjbz is passed through as the status column.
        cmdtext += vbCrLf + " where b.ny like '" & CurrentRowItem.Year & "%'"
        '-----------------------
        cmdtext += vbCrLf + " order by b.ny"
        '-----------------------
        res = CurrentTransfer.TranData(cmdtext)
        Return res
    End Function
    '-------------------------------------------------------
    ' Перевод проектных аналитик
    '-------------------------------------------------------
    Protected Overloads Overrides Function TransferProject() As Boolean

        Dim cmdtext As String = ""
        cmdtext = ""
        ' Counterparties, departments and projects become one analytic list with type codes C, D
        ' and P. Column aliases come only from this first SELECT of the UNION ALL.
        cmdtext = "SELECT 'C'" + AppendColName("ProjTypeCode")
        cmdtext += vbCrLf + ",wldm" + AppendColName("ProjCode")
        cmdtext += vbCrLf + ",wlmc" + AppendColName("ProjName")
        ' Every analytic is exported flat: empty parent, level 1, detail flag 1. Only rows flagged
        ' as detail ('1') in each table are included.
        cmdtext += vbCrLf + ",''" + AppendColName("ProjParentCode")
        cmdtext += vbCrLf + ",1" + AppendColName("ProjLevel")
        cmdtext += vbCrLf + ",1" + AppendColName("ProjIsDetail")
        cmdtext += vbCrLf + " FROM a_wl"
        cmdtext += vbCrLf + " where yr = " & CurrentRowItem.Year
        cmdtext += vbCrLf + " and WLMX='1'"

        cmdtext += vbCrLf + " union all"
        cmdtext += vbCrLf + " SELECT 'D'"
        cmdtext += vbCrLf + ",BMDM"
        cmdtext += vbCrLf + ",BMMC"
        cmdtext += vbCrLf + ",''"
        cmdtext += vbCrLf + ",1"
        cmdtext += vbCrLf + ",1"
        cmdtext += vbCrLf + " FROM a_bm"
        cmdtext += vbCrLf + " where yr = " & CurrentRowItem.Year
        cmdtext += vbCrLf + " and BMMX='1'"

        cmdtext += vbCrLf + " union all"
        cmdtext += vbCrLf + " SELECT 'P'"
        cmdtext += vbCrLf + ",XMDM"
        cmdtext += vbCrLf + ",XMMC"
        cmdtext += vbCrLf + ",''"
        cmdtext += vbCrLf + ",1"
        cmdtext += vbCrLf + ",1"
        cmdtext += vbCrLf + " FROM a_xm"
        cmdtext += vbCrLf + " where yr = " & CurrentRowItem.Year
        cmdtext += vbCrLf + " and XMMX='1'"

        ' Ordered by type code, then analytic code.
        cmdtext += vbCrLf + " order by 1,2"

        Return CurrentTransfer.TranData(cmdtext)

    End Function
    Protected Overloads Overrides Function TransferProjectType() As Boolean
        Dim cmdtext As String = ""
        cmdtext = ""
        ' DISTINCT over a constant yields at most one row per table, and only when that table has
        ' rows for the year. A type with no analytics in the year is not exported.
        cmdtext = "SELECT distinct 'C'" + AppendColName("ProjTypeCode")
        cmdtext += vbCrLf + ",'往来单位'" + AppendColName("ProjTypeName")
        cmdtext += vbCrLf + " FROM a_wl"
        cmdtext += vbCrLf + " where yr = " & CurrentRowItem.Year

        cmdtext += vbCrLf + " union all"
        cmdtext += vbCrLf + " SELECT distinct 'D'"
        cmdtext += vbCrLf + ",'部门核算'"
        cmdtext += vbCrLf + " FROM a_bm"
        cmdtext += vbCrLf + " where yr = " & CurrentRowItem.Year

        cmdtext += vbCrLf + " union all"
        cmdtext += vbCrLf + " SELECT distinct 'P'"
        cmdtext += vbCrLf + ",'项目核算'"
        cmdtext += vbCrLf + " FROM a_xm"
        cmdtext += vbCrLf + " where yr = " & CurrentRowItem.Year

        cmdtext += vbCrLf + " ORDER BY 1"

        Return CurrentTransfer.TranData(cmdtext)
    End Function
    '-------------------------------------------------------
    ' Перевод списка счетов
    '-------------------------------------------------------
    Protected Overloads Overrides Function TransferAccount() As Boolean
        Dim cmdtext As String = ""
        cmdtext = "SELECT kmdm" + AppendColName("AcctCode")
        cmdtext += vbCrLf + ",kmmc" + AppendColName("AcctName")
        ' KMXZ is passed through as the account category. The same codes '1' and '4' decide the
        ' debit/credit direction below.
        cmdtext += vbCrLf + ",KMXZ" + AppendColName("AcctCate")
        ' The foreign-currency flag is 1 whenever wbdm is non-empty. Quantity tracking is flagged
        ' only when zhgs is '3'.
        cmdtext += vbCrLf + ",case  when k.wbdm <> ''   then 1 else 0 end " + AppendColName("FX_SFQMTH")
        cmdtext += vbCrLf + ",k.wbdm" + AppendColName("FX_WBBZ")
        cmdtext += vbCrLf + ",case when k.zhgs='3' then 1 else  0 end  " + AppendColName("FX_SFSLHS")
        cmdtext += vbCrLf + ",k.jldw" + AppendColName("FX_SLHSUnit")
        cmdtext += vbCrLf + ",case when kmxz= '1' or kmxz='4' then 1 else -1 end" + AppendColName("AcctDC")
        ' Adds the three 0/1 flags, e.g. wl='1', bm='1', xm='0' gives 2. Slots 1 to 3 always hold
        ' C, D and P in that order, matching ProjCode1 to ProjCode3 in the voucher and balance
        ' queries.
        cmdtext += vbCrLf + ",convert(int,wl)+convert(int,bm)+convert(int,xm) " + AppendColName("AcctProjCount")
        cmdtext += vbCrLf + ",case when wl='1' then 'C' else NULL end " + AppendColName("AcctProjTypeCode1")
        cmdtext += vbCrLf + ",case when bm='1' then 'D' else NULL end " + AppendColName("AcctProjTypeCode2")
        cmdtext += vbCrLf + ",case when xm='1' then 'P' else NULL end " + AppendColName("AcctProjTypeCode3")


        cmdtext += vbCrLf + " FROM a_km k"
        cmdtext += vbCrLf + " where yr=" & CurrentRowItem.Year

        cmdtext += vbCrLf + " Order By kmdm"

        Return CurrentTransfer.TranData(cmdtext)
    End Function
    '-------------------------------------------------------
    ' Перевод остатков по счетам
    '-------------------------------------------------------
    Protected Overloads Overrides Function TransferBalance() As Boolean  '0 strjk= ncjfye - ncdfye  + jfje02 - dfje02 strsl= ncjfsl - ncdfsl  + jfsl02 - dfsl02 

        Dim tsql As String = ""
        ' Cumulative debit/credit expressions start as the literal "0 " and grow by one term per
        ' period before BegPeriod. With BegPeriod = 1, they stay at 0.
        Dim LJJF As String = "0 "
        Dim LJDF As String = "0 "
        Dim LJJFSL As String = "0 "
        Dim LJDFSL As String = "0 "
        Dim LJJFWB As String = "0 "
        Dim LJDFWB As String = "0 "

        Dim ncje As String
        Dim ncsl As String

        ' Opening balance at the start of BegPeriod: year opening debit minus credit plus each
        ' earlier period's net movement. For BegPeriod = 3, this is ncjfye - ncdfye + jfje1 -
        ' dfje1 + jfje2 - dfje2.
        ncje = "(y.ncjfye - y.ncdfye"
        ncsl = "(y.ncjfsl - y.ncdfsl"
        For j As Integer = 1 To CurrentRowItem.BegPeriod - 1
            ncje += " + y.jfje" & j & " - y.dfje" & j
            ncsl += " + y.jfsl" & j & " - y.dfsl" & j

            LJDF += "+ y.dfje" & j
            LJDFSL += "+ y.dfsl" & j

            LJJF += "+ y.jfje" & j
            LJJFSL += "+ y.jfsl" & j

            LJDFWB += "+ w.dfwb" & j
            LJJFWB += "+ w.jfwb" & j
        Next
        ' The sign stays as debit-minus-credit for kmxz '1' or '4' and is negated for every other
        ' category. This matches AcctDC in TransferAccount.
        ncje += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
        ncsl += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
        tsql = "SELECT y.kmdm " & AppendColName("AcctCode")
        ' Emits three empty project-code columns, aliased AcctProjTypeCode1 to 3, so the first
        ' SELECT fixes the column names for all branches of the UNION ALL.
        For k As Integer = 1 To 3
            tsql += vbCrLf + ",'' "
            Select Case k - 1
                Case 0
                    tsql += vbCrLf + AppendColName("AcctProjTypeCode1")
                Case 1
                    tsql += vbCrLf + AppendColName("AcctProjTypeCode2")
                Case 2
                    tsql += vbCrLf + AppendColName("AcctProjTypeCode3")
            End Select
        Next

        tsql += vbCrLf + ",k.wbdm" + AppendColName("FX_CurName")
        ' Foreign-currency opening and cumulative amounts come from a_wbye joined as w. They
        ' appear only in this first branch, because later branches reuse the alias w for a_wl and
        ' put 0 in these seven columns.
        tsql += vbCrLf + ",w.ncjfwb" + AppendColName("FX_BAmount_s")

        tsql += vbCrLf + "," + LJDF + AppendColName("FX_LJ_DF")
        tsql += vbCrLf + "," + LJDFSL + AppendColName("FX_LJ_DF_SL")
        tsql += vbCrLf + "," + LJDFWB + AppendColName("FX_LJ_DF_WB")
        tsql += vbCrLf + "," + LJJF + AppendColName("FX_LJ_JF")
        tsql += vbCrLf + "," + LJJFSL + AppendColName("FX_LJ_JF_SL")
        tsql += vbCrLf + "," + LJJFWB + AppendColName("FX_LJ_JF_WB")
        tsql += vbCrLf + "," + ncje + AppendColName("BegBal")
        tsql += vbCrLf + "," + ncsl + AppendColName("BegQty")
        'a_kmye
        tsql += vbCrLf + " FROM a_kmye y"
        tsql += vbCrLf + " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
        tsql += vbCrLf + " left join a_wbye w on w.kmdm=y.kmdm and w.yr=y.yr  "
        tsql += vbCrLf + " WHERE y.yr=" & CurrentRowItem.Year

        ' Each later branch must keep the same 14 columns in order: account, three analytic codes,
        ' currency, seven zeros, balance and quantity. It names its balance table y so the shared
        ' ncje and ncsl text resolves.
        tsql += vbCrLf + vbCrLf + " Union All" & vbCrLf
        tsql += vbCrLf + " SELECT y.kmdm "
        tsql += vbCrLf + ",y.wldm "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",k.wbdm"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + "," + ncje
        tsql += vbCrLf + "," + ncsl
        'a_wlye
        tsql += vbCrLf + " FROM (a_km k"
        tsql += vbCrLf + "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
        tsql += vbCrLf + " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        tsql += vbCrLf + " WHERE k.yr=" & CurrentRowItem.Year
        ' The flag filter matches each branch to exactly one analytic combination. Here, accounts
        ' with only counterparty tracking read a_wlye, and each branch keeps only detail
        ' analytics.
        tsql += vbCrLf + " and k.wl='1' and k.bm='0' and k.xm='0'"
        tsql += vbCrLf + " and w.wlmx='1'"
        tsql += vbCrLf + vbCrLf + " Union All" & vbCrLf
        tsql += vbCrLf + " SELECT y.kmdm "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",y.bmdm "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",k.wbdm"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + "," + ncje
        tsql += vbCrLf + "," + ncsl
        'a_bmye
        tsql += vbCrLf + " FROM (a_km k"
        tsql += vbCrLf + "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
        tsql += vbCrLf + " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        tsql += vbCrLf + " WHERE k.yr=" & CurrentRowItem.Year
        tsql += vbCrLf + " and k.wl='0' and k.bm='1' and k.xm='0'"
        tsql += vbCrLf + " and b.bmmx='1'"
        tsql += vbCrLf + vbCrLf + " Union All" & vbCrLf
        tsql += vbCrLf + " SELECT y.kmdm "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",y.xmdm "
        tsql += vbCrLf + ",k.wbdm"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + "," + ncje
        tsql += vbCrLf + "," + ncsl
        'a_xmye
        tsql += vbCrLf + " FROM (a_km k"
        tsql += vbCrLf + "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
        tsql += vbCrLf + " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        tsql += vbCrLf + " WHERE k.yr=" & CurrentRowItem.Year
        tsql += vbCrLf + " and k.wl='0' and k.bm='0' and k.xm='1'"
        tsql += vbCrLf + " and x.xmmx='1'"

        ' The two-analytic branches join both dimension tables and require both to be detail rows.
        ' This one covers department plus counterparty from a_bmwl.
        tsql += vbCrLf + vbCrLf + " Union All" & vbCrLf
        tsql += vbCrLf + " SELECT y.kmdm "
        tsql += vbCrLf + ",y.wldm "
        tsql += vbCrLf + ",y.bmdm "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",k.wbdm"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + "," + ncje
        tsql += vbCrLf + "," + ncsl
        'a_bmwl
        tsql += vbCrLf + " FROM ((a_km k"
        tsql += vbCrLf + "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
        tsql += vbCrLf + ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        tsql += vbCrLf + ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        tsql += vbCrLf + " WHERE k.yr=" & CurrentRowItem.Year
        tsql += vbCrLf + " and k.wl='1' and k.bm='1' and k.xm='0'"
        tsql += vbCrLf + " and b.bmmx='1'"
        tsql += vbCrLf + " and w.wlmx='1'"
        tsql += vbCrLf + vbCrLf + " Union All" & vbCrLf
        tsql += vbCrLf + " SELECT y.kmdm "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",y.bmdm "
        tsql += vbCrLf + ",y.xmdm "
        tsql += vbCrLf + ",k.wbdm"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + "," + ncje
        tsql += vbCrLf + "," + ncsl
        'a_bmxm
        tsql += vbCrLf + " FROM ((a_km k"
        tsql += vbCrLf + "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
        tsql += vbCrLf + ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        tsql += vbCrLf + ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        tsql += vbCrLf + " WHERE k.yr=" & CurrentRowItem.Year
        tsql += vbCrLf + " and k.wl='0' and k.bm='1' and k.xm='1'"
        tsql += vbCrLf + " and b.bmmx='1'"
        tsql += vbCrLf + " and x.xmmx='1'"
        ' Project plus counterparty from a_xmwl. Accounts with all three flags set match no branch
        ' and get only the plain a_kmye row.
        tsql += vbCrLf + vbCrLf + " Union All" & vbCrLf
        tsql += vbCrLf + " SELECT y.kmdm "
        tsql += vbCrLf + ",y.wldm "
        tsql += vbCrLf + ",'' "
        tsql += vbCrLf + ",y.xmdm "
        tsql += vbCrLf + ",k.wbdm"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + ",0"
        tsql += vbCrLf + "," + ncje
        tsql += vbCrLf + "," + ncsl
        'a_xmwl
        tsql += vbCrLf + " FROM ((a_km k"
        tsql += vbCrLf + "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
        tsql += vbCrLf + ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        tsql += vbCrLf + ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        tsql += vbCrLf + " WHERE k.yr=" & CurrentRowItem.Year
        tsql += vbCrLf + " and k.wl='1' and k.bm='0' and k.xm='1'"
        tsql += vbCrLf + " and x.xmmx='1'"
        tsql += vbCrLf + " and w.wlmx='1'"
        'order
        tsql += vbCrLf + " order by 1"

        ' Appends ",2", ",3", ",4", so the final clause reads "order by 1,2,3,4": account code,
        ' then the three analytic codes.
        For j As Integer = 1 To 3 Step 1
            tsql += vbCrLf + "," & j + 1
        Next
        Return CurrentTransfer.TranData(tsql)
    End Function
    '-------------------------------------------------------
    ' Перевод остатков по счетам по периодам
    '-------------------------------------------------------
    Protected Overloads Overrides Function TransferBalanceFull() As Boolean
        Dim res As Boolean = False
        Dim cmdText As String = ""
        Dim ncje As String
        Dim ncsl As String
        ' One query per period from BegPeriod to EndPeriod. Each period's opening balance is
        ' rebuilt from the year opening, so period 2 adds only jfje1 - dfje1.
        For CurrentPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod Step 1
            ncje = "(y.ncjfye - y.ncdfye"
            ncsl = "(y.ncjfsl - y.ncdfsl"
            For j As Integer = 1 To CurrentPeriod - 1 Step 1
                ncje += " + y.jfje" & j & " - y.dfje" & j
                ncsl += " + y.jfsl" & j & " - y.dfsl" & j
            Next
            ncje += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
            ncsl += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
            cmdText = "SELECT y.kmdm " + AppendColName("Code")
            cmdText += vbCrLf + "," & CurrentPeriod & AppendColName("IntPeriod")
            cmdText += vbCrLf + "," & ncje & AppendColName("BegBal")
            cmdText += vbCrLf + "," & ncsl & AppendColName("BegQty")
            ' DebitBal, CreditBal and the quantities read that period's own numbered columns, e.g.
            ' jfje4 and dfje4 for period 4.
            cmdText += vbCrLf + ",jfje" & CurrentPeriod & AppendColName("DebitBal")
            cmdText += vbCrLf + ",dfje" & CurrentPeriod & AppendColName("CreditBal")
            cmdText += vbCrLf + ",jfsl" & CurrentPeriod & AppendColName("DebitQty")
            cmdText += vbCrLf + ",dfsl" & CurrentPeriod & AppendColName("CreditQty")
            cmdText += vbCrLf + " FROM a_kmye y"
            cmdText += vbCrLf + " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            cmdText += vbCrLf + " WHERE y.yr=" & CurrentRowItem.Year
            ' The first period calls TranData without the flag and every later period passes True.
            ' The first failing period stops the loop and returns False.
            If CurrentPeriod = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(cmdText) Then Return res
            Else
                If Not CurrentTransfer.TranData(cmdText, True) Then Return res
            End If
        Next
        res = True
        Return res
    End Function
    '----------------------  
    '凭证处理及记账记录
    '--------------------
    '-------------------------------------------------------
    ' Перевод проводок
    '-------------------------------------------------------
    Protected Overloads Overrides Function TransferVoucher() As Boolean
        Dim cmdtext As String = ""

        cmdtext = "SELECT NULL" + AppendColName("Flag")
        cmdtext += vbCrLf + ",m.pzrq" + AppendColName("MakeDate")
        cmdtext += vbCrLf + ",m.mon" + AppendColName("IntPeriod")
        ' Voucher numbers are split at a fixed width of 8: the right-trimmed first 8 characters
        ' are the group, and the rest is the number within it. For a 10-character pzh, the number
        ' is the last 2 characters.
        cmdtext += vbCrLf + ",rtrim(left(m.pzh,8))" + AppendColName("VchGroup")
        cmdtext += vbCrLf + ",right(m.pzh,Len(m.pzh)-8)" + AppendColName("GroupNum")
        cmdtext += vbCrLf + ",m.fj" + AppendColName("AttachmentCount")
        cmdtext += vbCrLf + ",b.kmdm" + AppendColName("AcctCode")
        ' The three analytic codes are placed in slot order counterparty, department, project,
        ' matching AcctProjTypeCode1 to 3.
        cmdtext += vbCrLf + ",b.wl" + AppendColName("ProjCode1")
        cmdtext += vbCrLf + ",b.bm" + AppendColName("ProjCode2")
        cmdtext += vbCrLf + ",b.xm" + AppendColName("ProjCode3")
        cmdtext += vbCrLf + ",b.zy" + AppendColName("Summary")

        cmdtext += vbCrLf + ",b.j_je" + AppendColName("DebitBal")
        cmdtext += vbCrLf + ",b.d_je" + AppendColName("CreditBal")
        cmdtext += vbCrLf + ",b.jfsl" + AppendColName("DebitQty")
        cmdtext += vbCrLf + ",b.dfsl" + AppendColName("CreditQty")

        cmdtext += vbCrLf + ",m.lr" + AppendColName("MakeUser")

        cmdtext += vbCrLf + " FROM a_pzHead m "
        ' Header and lines are matched on voucher number, year and month together, since the
        ' number alone is joined within a period.
        cmdtext += vbCrLf + " Inner Join a_pzBody b on m.pzh=b.pzh and m.yr=b.yr and m.mon = b.mon "
        cmdtext += vbCrLf + " WHERE m.yr=" & CurrentRowItem.Year
        ' Only months in the chosen BegPeriod to EndPeriod range are read, in date, voucher and
        ' line order.
        cmdtext += vbCrLf + " and m.mon between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod

        cmdtext += vbCrLf + " order by m.pzrq,m.pzh,b.seq"
        Return CurrentTransfer.TranData(cmdtext)
    End Function
    ''' <summary>
    ''' No source query is built for this module. An empty command text is passed to TranData, as in
    ''' each of the inventory, wage and fixed-asset methods below.
    ''' </summary>
    Protected Overloads Overrides Function TransferICCate() As Boolean
        Dim cmdText As String = ""
        Return CurrentTransfer.TranData(cmdText)
    End Function
    Protected Overloads Overrides Function TransferICType() As Boolean
        Dim cmdText As String = ""
        cmdText = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function
    Protected Overloads Overrides Function TransferICItem() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function
    Protected Overloads Overrides Function TransferICStock() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function
    Protected Overloads Overrides Function TransferICBussType() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function

    Protected Overloads Overrides Function TransferICBal() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function

    Protected Overloads Overrides Function TransferICList() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function

    Protected Overloads Overrides Function TransferIC_Buy() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function

    Protected Overloads Overrides Function TransferIC_Sale() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function

    ''' <summary>
    ''' Wage data also gets empty command text. What TranData does with it is decided by the
    ''' transfer object.
    ''' </summary>
    Protected Overloads Overrides Function TransferWage() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function

    Protected Overloads Overrides Function TransferFA_Cate() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)
    End Function

    Protected Overloads Overrides Function TransferFA_Card() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)

    End Function

    ''' <summary>
    ''' Depreciation transfer follows the same pattern as the other fixed-asset methods: empty
    ''' command text passed to TranData.
    ''' </summary>
    Protected Overloads Overrides Function TransferFA_Depreciation() As Boolean
        Dim cmdText As String = ""

        Return CurrentTransfer.TranData(cmdText)

    End Function


End Class
