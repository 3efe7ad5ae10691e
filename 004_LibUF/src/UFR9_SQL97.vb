' Adapts the LibFinCollect base to a SQL Server accounting database: it registers checker entries,
' finds the server in the current user's registry, lists account sets with their databases, and
' builds the SQL text for each transfer step. Each Transfer override builds a query string from
' CurrentRowItem (Year, BegPeriod, EndPeriod and ExpPara values) and returns the result of
' CurrentTransfer.TranData. GetAccounts fills ExpPara and ItemConn for each row it lists.
' TransferProjectType then stores the enabled project type codes in ExpPara, and TransferAccount
' reads them to add one column per code. Several helpers repoint the shared
' CurrentMainConfig.MainConn, so later queries on it run against whichever database was selected
' last.
Imports Std
Imports Core
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Public Class UFR9_SQL97
    Inherits LibFinCollect

    ''' <summary>
    ''' Sets the database kind to SQL Server and fills the four checker lists of
    ''' CurrentMainConfig.CheckService. Each entry pairs a numeric code with a table name, or with
    ''' an empty name for codes that take no table; the codes are passed through as given.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer

        ' General ledger checkers. Several codes repeat with different tables, so one code can be
        ' checked against more than one table.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "GL_Kmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GL_Kmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GL_Yeb"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "GL_Kmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "GL_Yeb"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "PubBmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "GL_Xmzl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "PubZyxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "PubKszl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "PubBmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "GL_Fzxzl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "PubBmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "gl_xmzl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "PubZYXX"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "PubKszl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "GL_Fzxlb"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_Pzml"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_Pznr"))

        ' Inventory checkers all carry an empty table name, and the codes are added out of numeric
        ' order; the list keeps the order written here.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, ""))

        ' Fixed-asset checkers; code 406 is paired with three tables, including the period table
        ' PubKjqj that GetYears and GetPeriods also read.
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "FA_kp"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "FA_Zjff"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, "FA_Gdlb"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "PubKjqj"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "FA_Zjfp"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "FA_kp"))


        ' The wage list gets a single checker with no table.
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, ""))

    End Sub

    ''' <summary>
    ''' Server and user are read from the current user's registry only when no search parameter is
    ''' set and ServerName there is not empty. The function returns True only when it read them.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim vRet As Boolean = False
        Dim vParameter As String
        Dim vServer As String
        ' A search parameter that is already set skips the registry, so the function returns False
        ' and the connection parameters stay unchanged.
        If CurrentSearchResult.Parameter = "" Then
            vServer = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
            If vServer <> "" Then
                ' ServerName is read again from the registry rather than reused from vServer; both
                ' reads name the same key and value.
                CurrentMainConfig.ConnectParamter.Server = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
                CurrentMainConfig.ConnectParamter.User = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
                vRet = True
            Else
                vParameter = CurrentSearchResult.Parameter
            End If
        End If

        Return vRet
    End Function

    ''' <summary>
    ''' Returns an empty list when the registry has no ServerName, otherwise exactly one
    ''' SearchParameter whose value is the server name and whose text is a fixed label. The list is
    ''' never Nothing.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim vRet As List(Of SearchParameter) = Nothing
        Dim vList As New List(Of SearchParameter)
        Dim vText As String
        Dim vValue As String
        Dim vServername As String

        vServername = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
        If vServername <> "" Then
            vText = "安易2000ERP"
            vValue = vServername
            vList.Add(New SearchParameter(vText, vValue))
        End If
        vRet = vList

        Return vRet
    End Function

    ''' <summary>
    ''' Trims the table name and, when an alias is given, appends it after one space, for example
    ''' ("GL_Yeb", "y") gives "GL_Yeb y". Several callers instead pass the alias inside sTable
    ''' ("GL_Kmxx k"), which gives the same text.
    ''' </summary>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        Dim vRet As String = Trim(sTable)
        If sAliasName <> "" Then
            vRet = vRet & " " & sAliasName
        End If
        Return vRet
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, for example
    ''' O'Neil becomes O''Neil. Convert.ToString turns Nothing into an empty string, so a missing
    ''' value yields ''.
    ''' </summary>
    Private Function fn_SqlText(ByVal vValue As Object) As String
        Return Replace(Convert.ToString(vValue), "'", "''")
    End Function

    ''' <summary>
    ''' Returns "" at once for an empty database name. Otherwise it points MainConn at that
    ''' database, reads the first ZTMC value from GL_ZTCS through GetSQLValues, and leaves MainConn
    ''' on that database afterwards.
    ''' </summary>
    Private Function xGetCompanyName(ByVal sDBName As String) As String
        Dim vRet As String = ""
        Dim vSQL As String

        If sDBName = "" Then Return vRet
        ' Only the database part of the connection changes; server and user stay as AutoGet or the
        ' caller set them.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyDataBase, CStr(Common.FormatValue(sDBName, Enums.iDataFormat.Text, Nothing, -1)))

        vSQL = "select ZTMC from " & fn_TbName("GL_ZTCS")

        vRet = GetSQLValues(vSQL)

        Return vRet
    End Function

    ''' <summary>
    ''' Runs sSQL on MainConn and returns the single value as text, or "" when the value is DBNull
    ''' or formats to an empty string. Callers cannot tell a missing row from an empty value.
    ''' </summary>
    Private Function GetSQLValues(ByVal sSQL As String) As String
        Dim vRet As String = ""
        Dim vValue As String

        CurrentMainConfig.MainConn.CommandText = sSQL
        ' GetValue is called here and again on the next line, so the query text is used by two
        ' separate calls.
        If CurrentMainConfig.MainConn.GetValue Is DBNull.Value Then Return vRet
        vValue = CStr(Common.FormatValue(CurrentMainConfig.MainConn.GetValue.ToString, Enums.iDataFormat.Text, Nothing, -1))
        If vValue = "" Then Return vRet

        vRet = vValue

        Return vRet
    End Function

    '获得账套数据源
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        ' Builds one FinRowItem per account set. Each item gets a code, a name, the database name
        ' in ExpPara("mDBName"), a connection to that database in ItemConn, and zero placeholders
        ' for the keys that later steps overwrite.
        Dim vRet As System.Collections.Generic.List(Of FinRowItem) = Nothing
        Dim vRow As System.Data.DataRow
        Dim vTable As DataTable
        Dim vItem As FinRowItem

        Dim i As Integer


        Dim sSQL As String = ""
        Dim vList As New List(Of FinRowItem)


        ' The account list is read from the system database anyisys first, so MainConn is
        ' repointed there before either branch runs.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyDataBase, CStr(Common.FormatValue("anyisys", Enums.iDataFormat.Text, Nothing, -1)))

        ' In load mode C, the AnyiGL table supplies code (column 0), "code|name" (column 1),
        ' trimmed name (column 2) and database name (column 3), ordered by code.
        If (AccountLoadCate = Std.StdEnum.LoadCate.C) Then
            sSQL = "SELECT zth"
            sSQL = sSQL & vbCrLf & ",rtrim(zth+'|'+ztmc)"
            sSQL = sSQL & vbCrLf & ",rtrim(ztmc) "
            sSQL = sSQL & vbCrLf & ",rtrim(dbname)"
            sSQL = sSQL & vbCrLf & " FROM  " & fn_TbName("AnyiGL")
            sSQL = sSQL & vbCrLf & " ORDER BY 1"

            CurrentMainConfig.MainConn.CommandText = sSQL
            vTable = CurrentMainConfig.MainConn.GetDataTable()
            ' An empty AnyiGL result falls back to scanning the server: MainConn moves to master
            ' and GetDataBases lists databases that hold a GL_ZTCS table.
            If Common.CheckEmpty(vTable) Then
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyDataBase, CStr(Common.FormatValue("master", Enums.iDataFormat.Text, Nothing, -1)))
                vTable = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")
            End If
        Else
            ' Outside mode C the AnyiGL table is not read; databases are found only by the GL_ZTCS
            ' scan on the current MainConn.
            vTable = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")

        End If

        ' Column 0 becomes Code and column 2 becomes Name in both modes; only the source column of
        ' the database name differs.
        For i = 0 To vTable.Rows.Count - 1
            vItem = New FinRowItem()
            vItem.Code = CStr(Common.FormatValue(vTable.Rows(i)(0), Enums.iDataFormat.Text, Nothing, -1))
            vItem.Name = CStr(Common.FormatValue(vTable.Rows(i)(2), Enums.iDataFormat.Text, Nothing, -1))
            ' Mode C takes the database name from column 3 and the other mode takes it from column
            ' 2, so the two row layouts put the database name in different columns.
            If (AccountLoadCate = Std.StdEnum.LoadCate.C) Then
                vItem.ExpPara.Add("mDBName", vTable.Rows(i)(3))
                vItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyDataBase, CStr(Common.FormatValue(vTable.Rows(i)(3), Enums.iDataFormat.Text, Nothing, -1)))
            Else
                vItem.ExpPara.Add("mDBName", vTable.Rows(i)(2))
                vItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyDataBase, CStr(Common.FormatValue(vTable.Rows(i)(2), Enums.iDataFormat.Text, Nothing, -1)))
            End If
            ' CompanyName holds column 1 alone, or column 1, a '|' and the ZTMC value read from
            ' the database named by mDBName when that value is not empty. Each xGetCompanyName
            ' call repoints CurrentMainConfig.MainConn to that database and leaves it there, and
            ' the call runs twice per row when a name is found.
            vItem.ExpPara.Add("CompanyName", IIf(xGetCompanyName(Convert.ToString(vItem.ExpPara("mDBName"))) <> "", vTable.Rows(i)(1) & "|" & xGetCompanyName(Convert.ToString(vItem.ExpPara("mDBName"))), vTable.Rows(i)(1)))
            ' Placeholder values; m_PK_Corp is later spliced into the gsdm filters through
            ' fn_SqlText, and vProj with iMaxProjectCount are replaced by TransferProjectType.
            vItem.ExpPara.Add("m_PK_Corp ", 0)
            vItem.ExpPara.Add("iMaxProjectCount ", 0)
            vItem.ExpPara.Add("vProj", 0)
            ' ItemConn is rebuilt from the stored mDBName after xGetCompanyName has moved
            ' MainConn, so each item still ends up connected to its own database.
            vItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyDataBase, CStr(Common.FormatValue(vItem.ExpPara("mDBName"), Enums.iDataFormat.Text, Nothing, -1)))

            vList.Add(vItem)
        Next

        vRet = vList

        Return vRet

    End Function
    '获得账套名称
    Protected Overrides Function GetCompanyName() As String
        Dim vRet = ""
        Dim vStrName As String
        Dim nPos As Integer

        ' Reads the text that GetAccounts stored under "CompanyName" for the current row.
        vStrName = CStr(CurrentRowItem.ExpPara("CompanyName"))
        ' With a '|' it returns the trimmed second piece, for example "001|Head Office" gives
        ' "Head Office" and "a|b|c" gives "b"; without one it returns the whole value trimmed.
        vRet = If(InStr(vStrName, "|") <> 0, Trim(Split(vStrName, "|")(1)), Trim(vStrName))

        Return vRet
    End Function
    ''' <summary>
    ''' Builds a continuous year list from the smallest to the largest kjnd in PubKjqj on MainConn.
    ''' Stored values 1 and 3 give 1, 2, 3 even when 2 has no rows.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim vRet As List(Of Integer) = Nothing
        Dim vYear As List(Of Integer)
        Dim vMin As Integer
        Dim vMax As Integer

        ' The query returns one row of two aggregates, so DISTINCT and ORDER BY have no effect on
        ' the result.
        Dim sSQL As String = "Select distinct min(kjnd),max(kjnd) "
        Dim vTable As DataTable

        sSQL = sSQL & vbCrLf & " from " & fn_TbName("PubKjqj")
        sSQL = sSQL & vbCrLf & " order by 1"

        CurrentMainConfig.MainConn.CommandText = sSQL
        vTable = CurrentMainConfig.MainConn.GetDataTable()

        ' An empty table leaves the function through Exit Function, which returns Nothing rather
        ' than an empty list.
        If Common.CheckEmpty(vTable) Then Exit Function

        vMin = CInt(Common.FormatValue(vTable.Rows(0)(0), Enums.iDataFormat.Number, Nothing, -1))
        vMax = CInt(Common.FormatValue(vTable.Rows(0)(1), Enums.iDataFormat.Number, Nothing, -1))

        vYear = New List(Of Integer)
        ' When the minimum is greater than the maximum the loop does not run and an empty list is
        ' returned.
        For i As Integer = vMin To vMax
            vYear.Add(i)
        Next

        vRet = vYear

        Return vRet

    End Function

    ''' <summary>
    ''' Returns the kjqjxh period numbers of CurrentRowItem.BegYear in ascending order, read from
    ''' PubKjqj on MainConn.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim vRet As List(Of Integer) = Nothing
        Dim vTable As Object
        Dim sSQL As String = "select kjqjxh"
        Dim vPeriod As List(Of Integer)

        sSQL = sSQL & vbCrLf & " from " & fn_TbName("PubKjqj")
        ' BegYear is concatenated without quotes, so kjnd is compared as a number literal here,
        ' while other queries quote the year.
        sSQL = sSQL & vbCrLf & " where kjnd=" & CurrentRowItem.BegYear

        sSQL = sSQL & vbCrLf & " order by 1"

        CurrentMainConfig.MainConn.CommandText = sSQL

        vTable = CurrentMainConfig.MainConn.GetDataTable()

        ' No periods for the year returns Nothing through Exit Function.
        If Common.CheckEmpty(vTable) Then Exit Function

        vPeriod = New List(Of Integer)

        For i As Integer = 0 To vTable.Rows.Count - 1
            ' Each value is added through late binding, so a value that is not an integer fails
            ' here at run time.
            vPeriod.Add(vTable.Rows(i).Item(0))
        Next

        vRet = vPeriod

        Return vRet

    End Function

    ''' <summary>
    ''' Delegates entirely to the base class's GetDefineData query.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(Me.GetDefineData)
    End Function

    ''' <summary>
    ''' Period rows come from the base GetPeriodSQL with monthly periods and 0 as second argument.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim vRet As Boolean = False

        vRet = Me.CurrentTransfer.TranData(Me.GetPeriodSQL(Enums.ePeriodType.Month, 0))

        Return vRet

    End Function

    '基于SQL获取数据
    Protected Overrides Function TransferProject() As Boolean
        ' Returns all project items in one union: fixed types '0' to '3' from four flat tables,
        ' followed by GL_Fzxzl items whose parent, level and detail flag are derived from code
        ' prefixes.
        Dim sSQL As String = ""

        sSQL = ""
        ' The leading empty line before SELECT is harmless; the AppendColName aliases on this
        ' first branch name the columns of the whole union.
        sSQL = sSQL & vbCrLf & " SELECT '0'" & Me.AppendColName("ProjTypeCode")
        sSQL = sSQL & vbCrLf & ",BMDM" & Me.AppendColName("ProjCode")
        sSQL = sSQL & vbCrLf & ",BMMC" & Me.AppendColName("ProjName")
        sSQL = sSQL & vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        sSQL = sSQL & vbCrLf & ",1" & Me.AppendColName("ProjLevel")
        sSQL = sSQL & vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubBmxx")
        ' A row matches when gsdm equals the year, the m_PK_Corp value, the empty string, 'SY1' or
        ' '_'. The same five-way filter repeats in every branch.
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
        sSQL = sSQL & vbCrLf & " union "
        ' Types '1' to '3' are flat lists like type '0': no parent, level 1, every item a detail
        ' item. UNION also drops duplicate rows across branches.
        sSQL = sSQL & vbCrLf & " SELECT '1'"
        sSQL = sSQL & vbCrLf & ",xmdm"
        sSQL = sSQL & vbCrLf & ",xmmc"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Xmzl")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & vbCrLf & " union "
        sSQL = sSQL & vbCrLf & " SELECT '2'"
        sSQL = sSQL & vbCrLf & ",zydm"
        sSQL = sSQL & vbCrLf & ",zyxm"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubZyxx")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & vbCrLf & " union "
        sSQL = sSQL & vbCrLf & " SELECT '3'"
        sSQL = sSQL & vbCrLf & ",dwdm"
        sSQL = sSQL & vbCrLf & ",dwmc"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubKszl")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & vbCrLf & " union  "

        ' GL_Fzxzl items carry their own category code lbdm as the type; the correlated subqueries
        ' below compare each row o with the codes of its own category.
        sSQL = sSQL & vbCrLf & " SELECT lbdm"
        sSQL = sSQL & vbCrLf & ",fzdm"
        sSQL = sSQL & vbCrLf & ",fzmc"
        ' The parent is the longest code that is a prefix of o.fzdm other than itself, found as
        ' the largest such code. For codes 01, 0101 and 010101, item 010101 gets parent 0101 and
        ' item 01 gets NULL.
        sSQL = sSQL & vbCrLf & ",(select max(fzdm) "
        sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Fzxzl")
        sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
        sSQL = sSQL & vbCrLf & " and lbdm =o.lbdm"
        sSQL = sSQL & vbCrLf & " and o.fzdm like ltrim(rtrim(fzdm)) + '%'"
        sSQL = sSQL & vbCrLf & " and fzdm <>o.fzdm)"

        ' The level counts the codes that are prefixes of o.fzdm, itself included, so 01 is level
        ' 1 and 010101 is level 3.
        sSQL = sSQL & vbCrLf & ",(select count(*) "
        sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Fzxzl")
        sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
        sSQL = sSQL & vbCrLf & " and lbdm =o.lbdm"
        sSQL = sSQL & vbCrLf & " and o.fzdm like ltrim(rtrim(fzdm)) + '%')"

        ' An item is a detail item (1) only when no other code in its category starts with it;
        ' 0101 has the descendant 010101, so it gets 0.
        sSQL = sSQL & vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Fzxzl")
        sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
        sSQL = sSQL & vbCrLf & " and lbdm =o.lbdm"
        sSQL = sSQL & vbCrLf & " and fzdm like ltrim(rtrim(o.fzdm)) + '%')"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Fzxzl o")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
        ' Ordering by type then code keeps each parent ahead of its children, since a prefix sorts
        ' before longer codes that start with it.
        sSQL = sSQL & vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Collects the project type codes in use into ExpPara("vProj") and their count into
    ''' ExpPara("iMaxProjectCount"), then transfers the enabled GL_Fzxlb categories. TransferAccount
    ''' depends on both values, so this step has to run before it.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""
        Dim vTable As DataTable
        Dim vIsPara As Boolean
        Dim vProjAry As ArrayList

        Dim i As Integer

        vProjAry = New ArrayList
        ' Each fixed type '0' to '3' appears at most once, and only when its table has at least
        ' one row matching the company filter.
        sSQL = "SELECT distinct '0'"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubBmxx")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1'"

        sSQL = sSQL & vbCrLf & " union "
        sSQL = sSQL & vbCrLf & " SELECT distinct '1'"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("gl_xmzl")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1'"

        sSQL = sSQL & vbCrLf & " union "
        sSQL = sSQL & vbCrLf & " SELECT distinct '2'"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubZYXX")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1'"

        sSQL = sSQL & vbCrLf & " union "
        sSQL = sSQL & vbCrLf & " SELECT distinct '3'"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubKszl")
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1'"


        sSQL = sSQL & vbCrLf & " union "

        ' The kjnd and SFQY conditions appended below attach only to this last union branch,
        ' because AND binds inside its WHERE clause; the fixed types are not filtered by them.
        sSQL = sSQL & vbCrLf & " SELECT distinct lbdm"
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Fzxlb")
        sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1')"
        ' The year filter is added only when GL_Fzxlb has a kjnd column, so the same code works
        ' whether or not the table is split by year.
        vIsPara = SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Fzxlb"), "kjnd")
        If vIsPara = True Then
            sSQL = sSQL & vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        End If
        ' Only categories with SFQY = 1 become project types.
        sSQL = sSQL & vbCrLf & " and SFQY =1"

        CurrentRowItem.ItemConn.CommandText = sSQL
        vTable = CurrentRowItem.ItemConn.GetDataTable()
        vIsPara = Not Common.CheckEmpty(vTable)
        ' When the query returns no rows, vProj becomes an empty list.
        If (vIsPara) Then
            vProjAry = New ArrayList
            For i = 0 To vTable.Rows.Count - 1
                vProjAry.Add(vTable.Rows(i)(0))
            Next

        End If
        ' The list order follows the union's result order, and TransferAccount later assigns
        ' column positions from that order.
        CurrentRowItem.ExpPara.Item("vProj") = vProjAry

        ' The count is stored as an integer; with types '0', '1' and '05' in use it is 3, and
        ' TransferAccount adds that many columns.
        CurrentRowItem.ExpPara.Item("iMaxProjectCount") = CInt(CurrentRowItem.ExpPara.Item("vProj").count.ToString())
        ' The transferred rows come from GL_Fzxlb only, with the same year and SFQY conditions as
        ' above; the fixed types '0' to '3' are not sent as type rows here.
        sSQL = " SELECT distinct lbdm" & Me.AppendColName("ProjTypeCode")
        sSQL = sSQL & vbCrLf & ",lbmc" & Me.AppendColName("ProjTypeName")
        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Fzxlb")
        sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1')"
        vIsPara = SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Fzxlb"), "kjnd")
        If vIsPara = True Then
            sSQL = sSQL & vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        End If
        sSQL = sSQL & vbCrLf & " and SFQY =1"
        sSQL = sSQL & vbCrLf & " ORDER BY 1"

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Transfers the chart of accounts from GL_Kmxx: code, name, kind, balance direction, the
    ''' number of project types each account uses, and one column per type code in vProj.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT distinct kmdm" & Me.AppendColName("AcctCode")
        sSQL = sSQL & vbCrLf & ",kmmc" & Me.AppendColName("AcctName")
        sSQL = sSQL & vbCrLf & ",kmxz" & Me.AppendColName("AcctCate")
        ' Balance direction maps yefx 'J' to 1 and any other value, NULL included, to -1.
        sSQL = sSQL & vbCrLf & ",case when yefx= 'J' then 1 else -1 end" & Me.AppendColName("AcctDC")
        sSQL = sSQL & vbCrLf & ",0"

        ' Each type code adds 1 when fzhs contains it wrapped in commas. With vProj of 0 and 3 and
        ' fzhs ",0,3,", AcctProjCount is 0+1+1 = 2. The comma match needs fzhs to hold leading and
        ' trailing commas.
        For k = 0 To CurrentRowItem.ExpPara.Item("iMaxProjectCount") - 1
            sSQL = sSQL & vbCrLf & " + case when fzhs like '%," & CurrentRowItem.ExpPara.Item("vProj")(k).ToString().Trim() & ",%' then 1 else 0 end "
        Next
        sSQL = sSQL & vbCrLf & Me.AppendColName("AcctProjCount")

        ' For each type code, the column holds that code when the account uses it and NULL
        ' otherwise.
        For k = 0 To CurrentRowItem.ExpPara.Item("iMaxProjectCount") - 1
            sSQL = sSQL & vbCrLf & ",case when fzhs like '%," & CurrentRowItem.ExpPara.Item("vProj")(k).ToString().Trim() & ",%' then '" & CurrentRowItem.ExpPara.Item("vProj")(k).ToString().Trim() & "' else NULL end "
            ' Only positions 1 to 6 get AcctProjTypeCode aliases; columns at other positions keep
            ' no alias from here.
            Select Case k
                Case 1
                    sSQL = sSQL & vbCrLf & Me.AppendColName("AcctProjTypeCode1")
                Case 2
                    sSQL = sSQL & vbCrLf & Me.AppendColName("AcctProjTypeCode2")
                Case 3
                    sSQL = sSQL & vbCrLf & Me.AppendColName("AcctProjTypeCode3")
                Case 4
                    sSQL = sSQL & vbCrLf & Me.AppendColName("AcctProjTypeCode4")
                Case 5
                    sSQL = sSQL & vbCrLf & Me.AppendColName("AcctProjTypeCode5")
                Case 6
                    sSQL = sSQL & vbCrLf & Me.AppendColName("AcctProjTypeCode6")
            End Select

        Next

        sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Kmxx")

        ' The gsdm filter is the same five-way match used by the project queries.
        sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & vbCrLf & " Order By 1"

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Builds the opening balances as of BegPeriod per account and auxiliary code set. Four UNION
    ''' ALL branches give amount and quantity, first without and then with auxiliary codes, and the
    ''' outer query sums them by kmdm and fzdm0 to fzdm10.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        sSQL = "select kmdm" & Me.AppendColName("AcctCode")
        ' Only fzdm1 to fzdm6 receive the names ProjCode1 to ProjCode6; fzdm0 and fzdm7 to fzdm10
        ' are still selected under their own names.
        For i = 0 To 10
            sSQL = sSQL & vbCrLf & ",fzdm" & i
            Select Case i
                Case 1
                    sSQL = sSQL & vbCrLf & Me.AppendColName("ProjCode1")
                Case 2
                    sSQL = sSQL & vbCrLf & Me.AppendColName("ProjCode2")
                Case 3
                    sSQL = sSQL & vbCrLf & Me.AppendColName("ProjCode3")
                Case 4
                    sSQL = sSQL & vbCrLf & Me.AppendColName("ProjCode4")
                Case 5
                    sSQL = sSQL & vbCrLf & Me.AppendColName("ProjCode5")
                Case 6
                    sSQL = sSQL & vbCrLf & Me.AppendColName("ProjCode6")
            End Select
        Next
        sSQL = sSQL & vbCrLf & ",sum(fAmt)" & Me.AppendColName("BegBal")
        sSQL = sSQL & vbCrLf & ",sum(fQty)" & Me.AppendColName("BegQty")
        ' The derived table a lines up eleven fzdm columns plus fAmt and fQty in each branch, so
        ' the UNION ALL columns match by position.
        sSQL = sSQL & vbCrLf & " from ("
        sSQL = sSQL & vbCrLf & vbCrLf
        sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
        For j = 0 To 10
            sSQL = sSQL & vbCrLf & ",''  fzdm" & j
        Next j

        ' The opening value is the year-start balance plus the net of each earlier period. With
        ' BegPeriod 3 it is ncj - ncd + yj1 - yd1 + yj2 - yd2; with BegPeriod 1 it is ncj - ncd
        ' alone.
        sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "
        For l = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL & vbCrLf & " + y.yj" & l & " - y.yd" & l
        Next

        ' The sum is multiplied by 1 for debit-side accounts (yefx 'J') and by -1 otherwise, so it
        ' is expressed in the account's own direction.
        sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        sSQL = sSQL & vbCrLf & ",0 fQty"
        sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
        sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
        ' The prefix join rolls sub-accounts into each account: account 101 takes the rows of 101
        ' and of 10101.
        sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) + '%' "

        sSQL = sSQL & vbCrLf & " where "
        sSQL = sSQL & vbCrLf & " y.yeblx = 'B' "
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Kmxx"), "kjnd") = True Then
            sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
        End If
        sSQL = sSQL & vbCrLf & " and  y.zdydm='' "

        sSQL = sSQL & vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"

        sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "' " & " or k.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
        sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"

        ' The second branch repeats the first on yeblx 'S' rows and puts the result in fQty, with
        ' fAmt fixed at 0.
        sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf

        sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
        For k = 0 To 10
            sSQL = sSQL & vbCrLf & ",'' fzdm" & k
        Next k

        sSQL = sSQL & vbCrLf & ",0 fAmt"
        sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "
        For m = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL & vbCrLf & " + y.yj" & m & " - y.yd" & m
        Next

        sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
        sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
        sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
        sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) + '%' "

        sSQL = sSQL & vbCrLf & " where "
        sSQL = sSQL & vbCrLf & " y.yeblx = 'S' and y.zdydm='' "

        sSQL = sSQL & vbCrLf & " and y.kjnd='" & CurrentRowItem.Year & "'"
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Kmxx"), "kjnd") = True Then
            sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
        End If
        sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "' " & " or k.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
        sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"

        sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf

        ' The third and fourth branches keep each balance row's own fzdm values without grouping,
        ' and only rows with at least one non-empty fzdm pass the OR filter.
        sSQL = sSQL & vbCrLf & " SELECT k.kmdm"

        For k = 0 To 10
            sSQL = sSQL & vbCrLf & ",fzdm" & k
        Next k

        sSQL = sSQL & vbCrLf & ",(y.ncj - y.ncd "
        For m = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL & vbCrLf & " + y.yj" & m & " - y.yd" & m
        Next

        sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        sSQL = sSQL & vbCrLf & ",0 fQty"
        sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
        sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
        sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) + '%' "

        sSQL = sSQL & vbCrLf & " where "
        sSQL = sSQL & vbCrLf & " y.yeblx = 'B'"
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Kmxx"), "kjnd") = True Then
            sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
        End If
        sSQL = sSQL & vbCrLf & " and  y.kjnd ='" & CurrentRowItem.Year & "'"
        sSQL = sSQL & vbCrLf & " and  y.zdydm='' "
        sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "' " & " or k.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
        ' The loop writes "y.fzdm0 <> '' or y.fzdm1 <> '' ... or y.fzdm10 <> ''" inside the
        ' parentheses.
        sSQL = sSQL & vbCrLf & " and ("
        For i = 0 To 10
            sSQL = sSQL & vbCrLf & IIf(i = 0, " ", " or ")
            sSQL = sSQL & vbCrLf & " y.fzdm" & i & " <> ''"
        Next
        sSQL = sSQL & vbCrLf & " )"
        sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf
        sSQL = sSQL & vbCrLf & " SELECT k.kmdm"


        For k = 0 To 10
            sSQL = sSQL & vbCrLf & ",fzdm" & k
        Next k

        sSQL = sSQL & vbCrLf & ",0 fAmt"
        sSQL = sSQL & vbCrLf & ",(y.ncj - y.ncd "
        For m = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL & vbCrLf & " + y.yj" & m & " - y.yd" & m
        Next

        sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
        sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
        sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
        sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) + '%'"

        sSQL = sSQL & vbCrLf & " where "
        sSQL = sSQL & vbCrLf & " y.yeblx = 'S' "
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Kmxx"), "kjnd") = True Then
            sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
        End If
        sSQL = sSQL & vbCrLf & " and  y.kjnd = '" & CurrentRowItem.Year & "'"
        sSQL = sSQL & vbCrLf & " and  y.zdydm='' "
        sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "' " & " or k.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
        sSQL = sSQL & vbCrLf & " and ("

        For l = 0 To 10
            sSQL = sSQL & vbCrLf & IIf(l = 0, " ", " or ")
            sSQL = sSQL & vbCrLf & " y.fzdm" & l & " <> ''"
        Next
        sSQL = sSQL & vbCrLf & " )"

        sSQL = sSQL & vbCrLf & vbCrLf & " ) a"

        ' Grouping by kmdm and all eleven fzdm columns merges the amount and quantity rows of the
        ' same account and code set into one row.
        sSQL = sSQL & vbCrLf & " group by kmdm"

        For m = 0 To 10
            sSQL = sSQL & vbCrLf & ",fzdm" & m
        Next m

        ' Rows are sorted by account and then by each auxiliary code column.
        sSQL = sSQL & vbCrLf & " order by kmdm"

        For n = 0 To 10
            sSQL = sSQL & vbCrLf & ",fzdm" & n
        Next n

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each gives, per account, the opening
    ''' amount and quantity before that period and the period's debit and credit amounts and
    ''' quantities. It stops and returns False at the first failed transfer.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""

        ' With BegPeriod 2 and EndPeriod 4 three queries run; sSQL is rebuilt from scratch on
        ' every pass.
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = "select kmdm" & Me.AppendColName("Code")
            sSQL = sSQL & vbCrLf & "," & i & Me.AppendColName("IntPeriod")

            sSQL = sSQL & vbCrLf & ",sum(fAmt)" & Me.AppendColName("BegBal")
            sSQL = sSQL & vbCrLf & ",sum(fQty)" & Me.AppendColName("BegQty")
            sSQL = sSQL & vbCrLf & ",sum(jf)" & Me.AppendColName("DebitBal")
            sSQL = sSQL & vbCrLf & ",sum(df)" & Me.AppendColName("CreditBal")
            sSQL = sSQL & vbCrLf & ",sum(jfsl)" & Me.AppendColName("DebitQty")
            sSQL = sSQL & vbCrLf & ",sum(dfsl)" & Me.AppendColName("CreditQty")

            sSQL = sSQL & vbCrLf & " from ("
            sSQL = sSQL & vbCrLf & vbCrLf

            sSQL = sSQL & vbCrLf & " SELECT k.kmdm"

            sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "

            ' The opening value for period i includes periods 1 to i-1. For i = 3 that is ncj -
            ' ncd + yj1 - yd1 + yj2 - yd2, and the period's debit and credit are yj3 and yd3.
            For j As Integer = 1 To i - 1
                sSQL = sSQL & vbCrLf & " + y.yj" & j & " - y.yd" & j
            Next

            sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSQL = sSQL & vbCrLf & ",0 fQty"

            sSQL = sSQL & vbCrLf & ",sum(y.yj" & i & ") as jf"
            sSQL = sSQL & vbCrLf & ",sum(y.yd" & i & ") as df"
            sSQL = sSQL & vbCrLf & ",0 as jfsl"
            sSQL = sSQL & vbCrLf & ",0 as dfsl"

            ' This branch uses a comma join with the prefix condition in WHERE. Its company filter
            ' admits the year, m_PK_Corp and '_' only, without the empty and 'SY1' codes used
            ' elsewhere.
            sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Yeb", "y")
            sSQL = sSQL & vbCrLf & " ," & fn_TbName("GL_Kmxx", "k")
            sSQL = sSQL & vbCrLf & " where y.kjnd = '" & CurrentRowItem.Year & "'"
            sSQL = sSQL & vbCrLf & " and y.yeblx = 'B'"
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Kmxx"), "kjnd") = True Then
                sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
            End If

            sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "' " & " or k.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or k.gsdm='_')"

            sSQL = sSQL & vbCrLf & " and y.kmdm like rtrim(k.kmdm) + '%'"

            ' Period i's yj and yd are summed over the sub-accounts of each account.
            sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"

            sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf

            sSQL = sSQL & vbCrLf & " SELECT k.kmdm"

            sSQL = sSQL & vbCrLf & ",0 fAmt"

            sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "

            For j As Integer = 1 To i - 1
                sSQL = sSQL & vbCrLf & " + y.yj" & j & " - y.yd" & j
            Next

            sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSQL = sSQL & vbCrLf & ",0 as jf"
            sSQL = sSQL & vbCrLf & ",0 as df"

            ' Quantity rows (yeblx 'S') fill jfsl and dfsl while the amount columns stay 0, so the
            ' outer sums keep amounts and quantities apart.
            sSQL = sSQL & vbCrLf & ",sum(y.yj" & i & ") as jfsl"
            sSQL = sSQL & vbCrLf & ",sum(y.yd" & i & ") as dfsl"

            sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx", "k")

            sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb", "y")
            sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) + '%'"
            sSQL = sSQL & vbCrLf & " where y.kjnd = '" & CurrentRowItem.Year & "'"
            sSQL = sSQL & vbCrLf & " and y.yeblx = 'S'"
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, fn_TbName("GL_Kmxx"), "kjnd") = True Then
                sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
            End If
            sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "' " & " or k.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "' or k.gsdm='_')"
            sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"
            sSQL = sSQL & vbCrLf & ") a"
            sSQL = sSQL & vbCrLf & " group by kmdm "
            sSQL = sSQL & vbCrLf & " order by 1,2"

            ' The first period is transferred with the one-argument call and every later period
            ' with True as second argument, so the first query is handled differently from the
            ' rest.
            If i = CurrentRowItem.BegPeriod Then
                If Not Me.CurrentTransfer.TranData(sSQL) Then Return False
            Else
                If Not Me.CurrentTransfer.TranData(sSQL, True) Then Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Builds a SQL expression that inserts dashes into an eight-character date field, so a value
    ''' "abcdefgh" becomes "abcd-ef-gh". It works only on character fields in that layout.
    ''' </summary>
    Private Function fn_ToDate(ByVal sField As String) As String
        fn_ToDate = "left(" & sField & ",4) +'-' + substring(" & sField & ",5,2) + '-' + substring(" & sField & ",7,2)"
    End Function

    ''' <summary>
    ''' Transfers voucher lines for the year between BegPeriod and EndPeriod, joining headers (m)
    ''' with their lines (b), and splits each line's amount and quantity into debit and credit
    ''' columns.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT NULL" & Me.AppendColName("Flag")
        sSQL = sSQL & vbCrLf & "," & fn_ToDate("m.pzrq") & Me.AppendColName("MakeDate")
        sSQL = sSQL & vbCrLf & ",right(m.kjqj,2)" & Me.AppendColName("IntPeriod")

        ' The first four characters of pzh become the group and the rest the number, trimmed:
        ' "abcd0012" gives group "abcd" and number "0012". A pzh shorter than four characters
        ' makes the Len expression negative.
        sSQL = sSQL & vbCrLf & ",rtrim(left(m.pzh,4))" & Me.AppendColName("VchGroup")
        sSQL = sSQL & vbCrLf & ",ltrim(right(m.pzh,Len(m.pzh)-4))" & Me.AppendColName("GroupNum")

        sSQL = sSQL & vbCrLf & ",m.fjzs" & Me.AppendColName("AttachmentCount")

        sSQL = sSQL & vbCrLf & ",b.kmdm" & Me.AppendColName("AcctCode")
        sSQL = sSQL & vbCrLf & ",b.bmdm"

        sSQL = sSQL & vbCrLf & ",b.xmdm" & Me.AppendColName("ProjCode1")
        sSQL = sSQL & vbCrLf & ",b.zydm"
        sSQL = sSQL & vbCrLf & ",b.wldm"
        sSQL = sSQL & vbCrLf & ",b.fzdm4"
        sSQL = sSQL & vbCrLf & ",b.fzdm5"
        sSQL = sSQL & vbCrLf & ",b.fzdm6"
        sSQL = sSQL & vbCrLf & ",b.fzdm7"
        sSQL = sSQL & vbCrLf & ",b.fzdm8"
        sSQL = sSQL & vbCrLf & ",b.fzdm9"
        sSQL = sSQL & vbCrLf & ",b.fzdm10"
        sSQL = sSQL & vbCrLf & ",b.zy" & Me.AppendColName("Summary")
        ' jdbz holds one of two marker strings; one sends je and sl to the debit columns, the
        ' other to the credit columns, and any other value gives 0 on both sides.
        sSQL = sSQL & vbCrLf & ",case when b.jdbz='借' then b.je else 0 end" & Me.AppendColName("DebitBal")
        sSQL = sSQL & vbCrLf & ",case when b.jdbz='贷' then b.je else 0 end" & Me.AppendColName("CreditBal")
        sSQL = sSQL & vbCrLf & ",case when b.jdbz='借' then b.sl else 0 end" & Me.AppendColName("DebitQty")
        sSQL = sSQL & vbCrLf & ",case when b.jdbz='贷' then b.sl else 0 end" & Me.AppendColName("CreditQty")

        sSQL = sSQL & vbCrLf & ",m.sr" & Me.AppendColName("MakeUser")
        sSQL = sSQL & vbCrLf & " From " & fn_TbName("GL_Pzml m")
        sSQL = sSQL & vbCrLf & "," & fn_TbName("GL_Pznr b")

        sSQL = sSQL & vbCrLf & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "

        ' The voucher filter matches gsdm on the empty string, 'SY1', '_' or m_PK_Corp only,
        ' without the year match used by the ledger queries.
        sSQL = sSQL & vbCrLf & " and (m.gsdm='' or m.gsdm='SY1' or m.gsdm='_' or m.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "')"

        ' kjqj is compared as text built from a four-digit year and a two-digit period; with
        ' BegPeriod 1 and EndPeriod 3 the bounds end in "01" and "03". This assumes kjqj stores
        ' year then period in that form.
        sSQL = sSQL & vbCrLf & " and (m.kjqj between '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.EndPeriod, "00") & "') "

        ' Lines with both amount and quantity zero are left out, as are headers whose zt is 0.
        sSQL = sSQL & vbCrLf & " and (b.je <> 0 or b.sl <> 0)"
        sSQL = sSQL & vbCrLf & " and m.zt <> 0 "
        sSQL = sSQL & vbCrLf & " order by m.pzrq,m.pzh,b.flh"

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function
    Protected Overrides Function TransferICCate() As Boolean
        Dim vSQL As String = ""

        Return Me.CurrentTransfer.TranData(vSQL)

    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim vSQL As String = ""

        vSQL = ""

        Return Me.CurrentTransfer.TranData(vSQL)

    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim vSQL As String = ""
        Return Me.CurrentTransfer.TranData(vSQL)

    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim vSQL As String = ""

        Return Me.CurrentTransfer.TranData(vSQL)

    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim vSQL As String = ""

        Return Me.CurrentTransfer.TranData(vSQL)

    End Function


    Protected Overrides Function TransferICBal() As Boolean
        Dim vsql As String = ""

        Return Me.CurrentTransfer.TranData(vsql)

    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim vsql As String = ""

        Return Me.CurrentTransfer.TranData(vsql)

    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim vsql As String = ""

        Return Me.CurrentTransfer.TranData(vsql)

    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim vsql As String = ""

        Return Me.CurrentTransfer.TranData(vsql)

    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim vSQL As String = ""

        Return Me.CurrentTransfer.TranData(vSQL)
    End Function

    ''' <summary>
    ''' Transfers the fixed-asset category tree from FA_Gdlb, deriving parent, level and detail flag
    ''' from code prefixes as TransferProject does for GL_Fzxzl.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim vSQL As String = ""
        vSQL = "select lbdm" & Me.AppendColName("FACode")
        vSQL = vSQL & vbCrLf & ",lbmc" & Me.AppendColName("FAName")
        ' The parent is the largest other category code that is a prefix of o.lbdm; for 01, 0101
        ' and 010101, item 0101 gets 01.
        vSQL = vSQL & vbCrLf & ",(select max(lbdm) "
        vSQL = vSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb")
        vSQL = vSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "')"
        vSQL = vSQL & vbCrLf & " and o.lbdm like lbdm+'%'"
        vSQL = vSQL & vbCrLf & " and lbdm <>o.lbdm)" & Me.AppendColName("FAParent")

        ' The level counts the prefixes of o.lbdm, itself included, so 010101 is level 3. Unlike
        ' the project query, lbdm is not trimmed before the LIKE.
        vSQL = vSQL & vbCrLf & ",(select count(*) "
        vSQL = vSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb")
        vSQL = vSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "')"
        vSQL = vSQL & vbCrLf & " and o.lbdm like lbdm+'%')" & Me.AppendColName("FALevel")

        ' A category is a detail one only when no other code begins with it.
        vSQL = vSQL & vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        vSQL = vSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb")
        vSQL = vSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "')"
        vSQL = vSQL & vbCrLf & " and lbdm like o.lbdm+'%')" & Me.AppendColName("FAIsDetail")
        vSQL = vSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb o")
        vSQL = vSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "')"
        vSQL = vSQL & vbCrLf & " order by 1"

        Return Me.CurrentTransfer.TranData(vSQL)
    End Function

    ''' <summary>
    ''' Transfers asset cards joined to their depreciation method by method code and company.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim vSQL As String = ""

        vSQL = "select c.lbdm" & Me.AppendColName("FACate")
        vSQL = vSQL & vbCrLf & ",c.kpbh" & Me.AppendColName("FACardNO")
        vSQL = vSQL & vbCrLf & ",c.gddm" & Me.AppendColName("FACode")
        vSQL = vSQL & vbCrLf & ",c.gdmc" & Me.AppendColName("FAName")
        vSQL = vSQL & vbCrLf & ",c.gdgg" & Me.AppendColName("FAModel")
        vSQL = vSQL & vbCrLf & ",''" & Me.AppendColName("FAUnit")
        vSQL = vSQL & vbCrLf & ",c.gdsl" & Me.AppendColName("FAQty")
        vSQL = vSQL & vbCrLf & "," & fn_ToDate("c.ksrq") & Me.AppendColName("FADate")
        vSQL = vSQL & vbCrLf & ",z.zjffmc " & Me.AppendColName("FADeprMethod")
        ' yjnx is multiplied by 12, so a value of 5 is sent as 60 under FAYear.
        vSQL = vSQL & vbCrLf & ",c.yjnx*12" & Me.AppendColName("FAYear")
        vSQL = vSQL & vbCrLf & ",c.yz" & Me.AppendColName("FAOrgValue")
        vSQL = vSQL & vbCrLf & ",c.ljzj" & Me.AppendColName("FASumDepr")
        vSQL = vSQL & vbCrLf & ",c.jczl" & Me.AppendColName("FARate")
        vSQL = vSQL & vbCrLf & " from " & fn_TbName("FA_kp c")
        vSQL = vSQL & vbCrLf & "," & fn_TbName("FA_Zjff z")

        ' The company filter tests c.gsdm for the empty and 'SY1' codes and z.gsdm for '_' and
        ' m_PK_Corp; the join makes both sides equal.
        vSQL = vSQL & vbCrLf & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        vSQL = vSQL & vbCrLf & " and (c.gsdm='' or c.gsdm='SY1' or z.gsdm='_' or z.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "')"

        vSQL = vSQL & vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(vSQL)
    End Function

    ''' <summary>
    ''' Builds one SELECT per period from BegPeriod to at most 12, joined by UNION ALL, giving each
    ''' card's depreciation rate and amount for that period from the ZJLnn and ZJnn columns of
    ''' FA_Zjfp.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim vSQL As String = ""
        Dim vEndPeriod As Integer = 0
        Dim i As Integer
        Dim j As Integer

        vSQL = ""

        ' Periods above 12 are cut off, so BegPeriod 11 with EndPeriod 14 yields periods 11 and 12
        ' only.
        If CurrentRowItem.EndPeriod > 12 Then
            vEndPeriod = 12
        Else
            vEndPeriod = CurrentRowItem.EndPeriod
        End If

        For i = CurrentRowItem.BegPeriod To vEndPeriod
            ' "union all" goes only between SELECTs, so the first branch starts the statement and
            ' nothing precedes it.
            If vSQL <> "" Then
                vSQL = vSQL & vbCrLf & vbCrLf & " union all"
            End If
            vSQL = vSQL & vbCrLf & " select " & i & Me.AppendColName("FAPeriod")
            ' FADate is the end date jsrq of period i in PubKjqj for the year, reformatted by
            ' fn_ToDate.
            vSQL = vSQL & vbCrLf & ",(select "
            vSQL = vSQL & vbCrLf & " " & fn_ToDate("jsrq")
            vSQL = vSQL & vbCrLf & " from " & fn_TbName("PubKjqj")
            vSQL = vSQL & vbCrLf & " where kjnd ='" & CurrentRowItem.Year & "'"
            vSQL = vSQL & vbCrLf & " and kjqjxh =" & i
            vSQL = vSQL & vbCrLf & ")" & Me.AppendColName("FADate")
            vSQL = vSQL & vbCrLf & ",k.kpbh" & Me.AppendColName("FACardNo")
            vSQL = vSQL & vbCrLf & ",k.yz" & Me.AppendColName("FABegOrgValue")
            ' Format pads the period to two digits, so period 3 reads ZJL03 and ZJ03.
            vSQL = vSQL & vbCrLf & ",z.ZJL" & Format(i, "00") & Me.AppendColName("FACurRate")
            vSQL = vSQL & vbCrLf & ",z.ZJ" & Format(i, "00") & Me.AppendColName("FACurDepr")
            vSQL = vSQL & vbCrLf & ",''" & Me.AppendColName("FAGroup")
            vSQL = vSQL & vbCrLf & ",''" & Me.AppendColName("FAGroupNum")
            vSQL = vSQL & vbCrLf & " from " & fn_TbName("FA_Zjfp z")

            vSQL = vSQL & vbCrLf & "," & fn_TbName("FA_kp k")
            vSQL = vSQL & vbCrLf & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            vSQL = vSQL & vbCrLf & " and (z.gsdm='' or z.gsdm='SY1' or z.gsdm='_' or z.gsdm='" & fn_SqlText(CurrentRowItem.ExpPara("m_PK_Corp")) & "')"
            vSQL = vSQL & vbCrLf & " and z.kjnd='" & CurrentRowItem.Year & "'"
            ' Cards with no depreciation in period i produce no row for that period.
            vSQL = vSQL & vbCrLf & " and z.zj" & Format(i, "00") & " <> 0 "
        Next

        ' ORDER BY applies to the whole union, sorting by period and then by card number.
        vSQL = vSQL & vbCrLf & vbCrLf & " order by 1,3"

        Return Me.CurrentTransfer.TranData(vSQL)

    End Function

End Class
