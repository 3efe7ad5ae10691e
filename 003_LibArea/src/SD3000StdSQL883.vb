' Adapts the shared LibFinCollect collection flow to one SQL Server ledger database layout.
' Initial registers table names with the checkers, InstallResults looks for an installed program
' in the Windows registry, and GetAccounts turns account-set databases found through the master
' catalog into FinRowItem entries, each with its own ItemConn. GetYears, GetPeriods and every
' Transfer method query only through CurrentRowItem.ItemConn, so an account must be current before
' they run. Each Transfer method builds one SELECT whose columns are named with AppendColName and
' hands it to CurrentTransfer.TranData, returning its Boolean. TransferDefine stores the
' accoptions CROPID value in ExpPara("kjzd"), and TransferAccount branches on it, so the define
' step must run before the account step.
Imports Core.Logs
Imports Core.Common
Imports Core.Enums
Imports Core.SQLOperator
Imports Std
Imports Core
Imports System.Runtime.InteropServices
Imports Objects
Imports Core.DataProvider
Imports Std.StdEnum

''' <summary>
''' Nothing in this class calls its own overrides. It only reads and sets the inherited members
''' CurrentMainConfig, CurrentRowItem and CurrentTransfer.
''' </summary>
Public Class SD3000StdSQL883
    Inherits Std.LibFinCollect

#Region "接入参数"
    ''' <summary>
    ''' 子类在该方法中设置DbType,以及各主体信息通道的SQL语句
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Initial()

        ' The database category is set before any checker is registered. GetAccounts later depends
        ' on SQL Server system objects such as the master catalog and sysdatabases.
        CurrentMainConfig.DataBaseType = DbCate.SQL2000

        '关键字段必须于此设置，所以先于Application事件

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "subject"))
        ' Each Checker pairs a numeric code with a table name. Counting the entry above, the
        ' general-ledger list gets fourteen entries, and the tables named (subject, currency,
        ' balance, credence, creditem, credtype) are the ones the ledger transfers below query.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "balance"))
        ' An empty second argument names no table. A code can repeat with different tables, as 106
        ' does five times below.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credtype"))

        ' The inventory list gets nine entries. Its named tables goodstype, goods and STORE are
        ' the tables read by TransferICCate, TransferICItem and TransferICStock.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "goodstype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "STORE"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))


        ' Fixed assets get three codes and wages one, none with a table name, while the matching
        ' transfer methods further down build no query text.
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))


        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))

    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' 安装后的通道设置，主要包括：数据库主程序名称，远程服务器名，用户名，密码等信息
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        ' The result holds at most one entry: the registry display name joined with " V" and the
        ' version. It is added only when a matching program was found and its version contains
        ' "8.8".
        Dim _ResultList As List(Of Std.SearchParameter) = Nothing
        Dim _List As New List(Of Std.SearchParameter)

        Dim xId, xName As String
        xId = "" : xName = ""

        Dim DisVersion As String = ""
        ' The pattern starts with "*", so Like accepts any display name that ends with the given
        ' text. When nothing matches, xName and DisVersion keep their initial empty strings.
        SearchRegedit("*速达3000", xName, DisVersion)
        ' And evaluates both sides, and neither string can be Nothing here. Example: name "Foo"
        ' with version "8.8" from SearchRegedit gives the single entry "Foo V8.8".
        If xName <> "" And DisVersion.Contains("8.8") Then
            _List.Add(New Std.SearchParameter(xName & " V" & DisVersion, ""))
        End If
        _ResultList = _List
        Return _ResultList
    End Function

    '搜索 Uninstall中是否存在，不存在退出
    Private Shared Sub SearchRegedit(ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)

        ' Scans the subkeys of the machine-wide uninstall key in enumeration order. It returns,
        ' through the ByRef arguments, the first display name that matches LikeName and has a
        ' non-empty version. A match with an empty version is recorded, but the scan continues, so
        ' a later match overwrites it.
        Dim rkSub As Microsoft.Win32.RegistryKey = Nothing
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
        ' Without the uninstall key the method returns at once, and the ByRef arguments keep
        ' whatever the caller passed in.
        If rk Is Nothing Then Exit Sub
        Try
            Dim subKeyNames As String() = rk.GetSubKeyNames()
            For Each keyName As String In subKeyNames
                ' The previous subkey is closed before the next is opened, so only one subkey
                ' handle is held at a time. The Finally block closes the last one.
                If rkSub IsNot Nothing Then rkSub.Close()
                rkSub = rk.OpenSubKey(keyName)
                If rkSub Is Nothing Then Continue For
                Dim strName As String = ""
                strName = rkSub.GetValue("DisplayName")
                ' Non-matching names are skipped before DisplayName is assigned, so the ByRef name
                ' is only ever set to a matching entry.
                If Not strName Like LikeName Then Continue For

                DisplayName = strName
                ' An absent DisplayVersion gives an empty version. Any exception in the loop ends
                ' the search silently. Names and versions found until then stay as they are.
                DisplayVersion = Convert.ToString(rkSub.GetValue("DisplayVersion")).Trim
                If DisplayVersion <> "" Then
                    ' Example: display name "Foo V8.8" with version "V8.8" becomes "Foo" after the
                    ' replace and trim. The next step then strips the leading V to leave version
                    ' "8.8".
                    If DisplayName.Contains(DisplayVersion) Then DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    ' The V test runs on an upper-cased copy, so "v8.8" is stripped too.
                    ' Substring(1, Length - 1) drops only the first character.
                    If DisplayVersion.ToUpper.StartsWith("V") Then DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    ' Leaving here keeps the first match that has a version. The Finally block
                    ' still runs and closes both keys.
                    Exit For
                End If
            Next keyName
        Catch
        Finally
            ' Runs on normal completion, after Exit For, and after a swallowed exception alike.
            If rkSub IsNot Nothing Then rkSub.Close()
            If Not rk Is Nothing Then rk.Close()
        End Try
    End Sub
#End Region

#Region "期间与账套"

    '''<summary>
    ''' 获取账套（机构，核算单位）列表，如果没有，的返回一个虚拟账套（确认虚拟账套信息，包括代码，名称，数据库信息，公司名称）
    '''</summary>
    ''' Code 通常是sql下的Catalog.dbName。Name 通常是具有识别性的字符，数据库的名称 ，CompanyName 公司名称
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        ' Builds one FinRowItem per usable account-set database. It returns Nothing, the
        ' function's implicit value, rather than an empty list whenever a lookup finds no rows.
        ' Databases that CheckDataBase rejects, or whose accinfo row cannot be read, are dropped.
        Dim CurrentRowItemConnTemp As Core.DataProvider
        Dim _ResultList As List(Of FinRowItem) = Nothing
        Dim _List As New List(Of FinRowItem)
        Dim xSQL As String = ""
        Dim dt As DataTable

        ' Replaces CurrentMainConfig.MainConn itself with a provider on the master catalog, so
        ' later users of MainConn see master. The system table sysdatabases is read there.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CatalogOnly, "master")

        '近回多帐套选择
        If Me.AccountLoadCate = StdEnum.LoadCate.Default Then
            '查询所有数据库，排除系统数据库，以及未初始化完成的数据库（获取 ACCINFO表中CurrYear年份建立下的的Version ）
            xSQL = "select name "
            xSQL &= vbCrLf & " from sysdatabases"
            ' Comparing upper(name) makes the match case-insensitive. Database names are unique,
            ' so at most one row comes back.
            xSQL &= vbCrLf & " where  upper(name) = 'SD11001N_SDACCSET' "
            xSQL &= vbCrLf & " order by name"
            CurrentMainConfig.MainConn.CommandText = xSQL
            dt = CurrentMainConfig.MainConn.GetDataTable
            ' Exit Function returns Nothing here, so callers must handle a null list.
            If CheckEmpty(dt) Then Exit Function '退出
            xSQL = ""
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Adds one SELECT per database row, joined with Union All; the first SELECT has no
                ' leading Union. The columns are a running number, ACCSETNAME, CORPNAME and a
                ' quoted name part, which the loop below reads as Item(0) to Item(3).
                If i <> 0 Then xSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf
                xSQL &= vbCrLf & " select "
                ' Format yields 001, 002 and so on, inserted without quotes.
                xSQL &= vbCrLf & Format(i + 1, "000")
                xSQL &= vbCrLf & ", ACCSETNAME "
                xSQL &= vbCrLf & ", CORPNAME"
                ' Keeps the text of the database name before the first occurrence of "SDAccset",
                ' or the whole name when that text does not occur.
                xSQL &= vbCrLf & ",'" & Split(FormatValue(dt.Rows(i).Item(0)).ToString, "SDAccset")(0) & "'"
                ' A three-part name (database.dbo.ACCSET) lets a single query on the master
                ' connection read each account-set database.
                xSQL &= vbCrLf & " from " & FormatValue(dt.Rows(i).Item(0)) & ".dbo.ACCSET "
            Next i
            ' Ordering by the first column keeps the union in running-number order.
            xSQL &= vbCrLf & " order by 1"

            CurrentMainConfig.MainConn.CommandText = xSQL : dt = CurrentMainConfig.MainConn.GetDataTable

        Else
            '返回单帐套选择
            dt = GetDataBases(CurrentMainConfig.MainConn, "ACCINFO")
            If Not CheckEmpty(dt) Then
                '摘取COL1列字符开头为SD11001的行
                dt = New DataView(dt, "COL1 like 'SD11001N%' ", "", DataViewRowState.CurrentRows).ToTable
            End If
        End If

        ' Both load paths converge here; no rows means Nothing is returned.
        If CheckEmpty(dt) Then Exit Function

        Dim dbId, dbName, coname As String
        For i As Integer = 0 To dt.Rows.Count - 1
            ' ID,NAME( YY年 MM月，data日 )，COL4(数据库名)，COL2（公司名称） COL1 COL3 COL2
            dbName = dt.Rows(i).Item(1).ToString
            ' Example: a name "ABC" with a fourth column "X" becomes "XABC", while a name that
            ' already contains "X" is left unchanged. The resulting dbName is both the catalog
            ' checked next and the value stored in ExpPara("DBName").
            If Not dbName.Contains(dt.Rows(i).Item(3)) Then dbName = dt.Rows(i).Item(3) + dbName '给所有的dbName添加SD11001前缀，避免重名

            '实例化需要跨库转移的连接通道,如果原通道已经针对跨库操作，则不作改变
            If CheckDataBase(ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CatalogOnly, "master"), dbName, "") Then
                CurrentRowItemConnTemp = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CatalogOnly, dbName)
            Else
                ' A database that fails the check gets no entry but does not stop the loop.
                Continue For
            End If

            Dim NewRowItem As New FinRowItem
            With NewRowItem
                ' On the union path, column 0 is the running number, column 1 the account-set name
                ' and column 2 the company name.
                .Code = dt.Rows(i).Item(0) '实际数据库名称
                .Name = dt.Rows(i).Item(1) '数据库标示
                .CompanyName = dt.Rows(i).Item(2) '公司名称
                .ExpPara.Add("DBName", dbName)
                ' kjzd starts empty here. TransferDefine later fills it from accoptions, and
                ' TransferAccount reads it.
                .ExpPara.Add("kjzd", "")
                'RowItem默认参数
                .ItemConn = CurrentRowItemConnTemp
                '检验SubAccount下的SubData，保存七个参数 (检验子帐套的数据期间，只提供，启用，当前期间的设值)
                If Not OnGetKingDeeOption(NewRowItem, CurrentRowItemConnTemp, NewRowItem.AcctInfo_UseYear, NewRowItem.AcctInfo_UseMonth, NewRowItem.AcctInfo_CurrentYear, NewRowItem.AcctInfo_CurrentMonth) Then Continue For
            End With

            ' This line is reached only when the period read succeeded. Every returned item
            ' therefore has its four AcctInfo period fields filled from accinfo.
            _List.Add(NewRowItem)
        Next


        _ResultList = _List
        Return _ResultList
    End Function

    ''' <summary>
    ''' 检测账套数据库软件配置参数
    ''' </summary>
    ''' <param name="db"></param>
    ''' <param name="FStartYear"></param>
    ''' <param name="FStartPeriod"></param>
    ''' <param name="FCurrYear"></param>
    ''' <param name="FCurrPeriod"></param>
    ''' <remarks></remarks>
    Private Function OnGetKingDeeOption(ByRef r As Std.FinRowItem, ByVal db As Core.DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer) As Boolean

        ' All four outputs are zeroed first, so a failed read leaves zeros rather than stale
        ' values in the FinRowItem fields passed by reference.
        FStartYear = 0 : FStartPeriod = 0 : FCurrYear = 0 : FCurrPeriod = 0
        '接管数据库配置
        Dim result As Boolean = False
        ' Only the first row returned from accinfo is used.
        db.CommandText = "Select curryear,currmon,startdate from accinfo"
        Dim dt = db.GetDataTable
        If CheckEmpty(dt) Then
            Return result
        End If
        ' Start year and period come from the year and month of startdate, while the current year
        ' and period come from the separate curryear and currmon columns. For example, a startdate
        ' in month 4 gives FStartPeriod 4.
        FStartYear = FormatValue(Year(dt.Rows(0)("startdate")), iDataFormat.itgr)
        FStartPeriod = FormatValue(Month(dt.Rows(0)("startdate")), iDataFormat.itgr)
        FCurrYear = FormatValue(dt.Rows(0)("curryear"), iDataFormat.itgr)
        FCurrPeriod = FormatValue(dt.Rows(0)("currmon"), iDataFormat.itgr)

        ' True only means a row existed; the four values are not range-checked.
        result = True
        Return result
    End Function

    '获取公司名称
    Protected Overrides Function GetCompanyName() As String

        '此函数不会在Society调用，可作自定义

        Return ""
    End Function

    '获取当前账套会计年份列表
    Protected Overrides Function GetYears() As List(Of Integer)
        ' Returns the inclusive range from the year of startdate up to curryear, taken from the
        ' first ACCINFO row in startdate order. Example: start year Y and curryear Y+2 give Y, Y+1
        ' and Y+2.
        Dim _ResultList As List(Of Integer) = Nothing
        Dim LYears, HYears As Integer
        Dim _List As New List(Of Integer)
        Dim xSql As String

        xSql = "select distinct startdate,curryear,Version "
        xSql &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = xSql
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        ' No ACCINFO rows, or a start year of zero or less, returns Nothing. A curryear below the
        ' start year yields an empty list, because the loop never runs.
        If CheckEmpty(dt) Then
            Exit Function
        End If
        ' HYears holds the start year, which is the lower bound, and LYears holds curryear, the
        ' upper bound.
        HYears = Year(FormatValue(dt.Rows(0).Item(0), iDataFormat.dte))
        LYears = FormatValue(dt.Rows(0).Item(1), iDataFormat.itgr)
        If HYears <= 0 Then Exit Function
        For i As Integer = HYears To LYears
            _List.Add(i)
        Next i

        _ResultList = _List

        Return _ResultList
    End Function

    '获取当前账套建账期间列表
    Protected Overrides Function GetPeriods() As List(Of Integer)
        ' Lists the periods open in CurrentRowItem.Year, using the same ACCINFO bounds as
        ' GetYears. The start year begins at AcctInfo_UseMonth, and later years run from 1 to 12.
        Dim _ResultList As List(Of Integer) = Nothing
        Dim _List As New List(Of Integer)
        Dim xYear, LYear, HYear As Integer
        xYear = CurrentRowItem.Year
        Dim xSql As String
        Dim LPeriods As New ArrayList
        xSql = "select distinct startdate,curryear,Version "
        xSql &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = xSql
        ' dt is declared As Object, so Rows and Item are resolved late-bound at run time.
        Dim dt As Object = CurrentRowItem.ItemConn.GetDataTable

        If CheckEmpty(dt) Then
            Exit Function
        End If

        HYear = FormatValue(Year(dt.Rows(0).Item(0)), iDataFormat.itgr)
        LYear = FormatValue(dt.Rows(0).Item(1), iDataFormat.itgr)

        ' A year outside the range from start year to curryear returns Nothing, not an empty list.
        If xYear < HYear Or xYear > LYear Then
            Exit Function
        Else

            ' Example: with AcctInfo_UseMonth 4, set from startdate in GetAccounts, the start year
            ' yields periods 4 to 12, nine in all. Every later year up to curryear yields all
            ' twelve periods.
            If HYear = xYear Then
                '将启用期间后的期间加入例表
                For i As Integer = CurrentRowItem.AcctInfo_UseMonth To 12
                    _List.Add(i)
                Next i
            Else
                For i As Integer = 1 To 12
                    _List.Add(i)
                Next
            End If
            _ResultList = _List
        End If
        Return _ResultList
    End Function

#End Region

#Region "FinData"

#Region "基础数据"

    '获取当前帐套所属期间范围，基础数据转移，
    '基础数据主要包括科目接口定义、结算方式接口定义、自定义项、币别、期间、科目、
    Protected Overrides Function TransferDefine() As Boolean
        Dim xSql As String

        ' Reads the CROPID option before the define data is sent and stores it in ExpPara("kjzd"),
        ' where TransferAccount picks its category mapping.
        xSql = "SELECT optionvalue FROM accoptions  where optionname='CROPID'"
        CurrentRowItem.ItemConn.CommandText = xSql
        CurrentRowItem.ExpPara.Item("kjzd") = FormatValue(CurrentRowItem.ItemConn.GetValue)
        Return CurrentTransfer.TranData(GetDefineData) '采用父类的默认定义名称数据
    End Function

    '获取会计期间，没有会计期间，从年度会计／期的函数入手，可获取该账套的会计期间，
    '获取账套的会计期间和获取期间数据
    Protected Overrides Function TransferPeriod() As Boolean
        '每个账套的期间是唯一的，没有期间序列，但是可以自定义期间
        Dim xResult As Boolean = False
        ' The period query comes entirely from the inherited GetPeriodSQL, called with
        ' ePeriodType.start and 0; no account table is named here.
        xResult = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.start, 0))

        Return xResult
    End Function

    '获取职员信息
    Protected Overrides Function TransferProject() As Boolean
        Dim xSQL As String
        xSQL = ""
        ' No query text is built for projects or project types. TranData receives an empty string,
        ' and its result is returned unchanged.
        Return CurrentTransfer.TranData(xSQL)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim xSQL As String
        xSQL = ""
        Return CurrentTransfer.TranData(xSQL)
    End Function

    '获取科目
    Protected Overrides Function TransferAccount() As Boolean
        Dim xSql As String = ""
        ' Every code expression in this query uses subcode when CheckTable confirms it on subject,
        ' and subid otherwise. This keeps account codes in the same form as the balance and
        ' voucher transfers.
        xSql = " SELECT  " & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & AppendColName("AcctCode")
        xSql &= vbCrLf & " ,a.name" & AppendColName("AcctName")
        ' AcctCate depends on the kjzd value saved by TransferDefine. Values 0 and 1 pass through
        ' the first character of the code, 2 remaps it, and anything else gives 0.
        Select Case CurrentRowItem.ExpPara.Item("kjzd")
            Case 0
                xSql &= vbCrLf & ",left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) "
            Case 1
                xSql &= vbCrLf & ",left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) "
            Case 2
                ' Mapping for value 2, by first digit: 1→1, 2→2, 3→6, 4→3, 5→4, 6→5, anything else
                ' 0. For example, a code starting with 4 gets category 3, and one starting with 3
                ' gets 6.
                xSql &= vbCrLf & ",case when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=1 then 1 "
                xSql &= vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=2 then 2 "
                xSql &= vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=3 then 6 "
                xSql &= vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=4 then 3 "
                xSql &= vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=5 then 4 "
                xSql &= vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=6 then 5 "
                xSql &= vbCrLf & "else 0 end"
            Case Else
                xSql &= vbCrLf & ",0 "
        End Select
        ' The AcctCate name is appended after the Select Case, so it names whichever expression
        ' was chosen.
        xSql &= AppendColName("AcctCate")
        ' dcflag 'T' gives 1, and any other value, NULL included, gives -1. TransferBalance and
        ' TransferBalanceFull multiply balances by the same factor.
        xSql &= vbCrLf & ",case when a.dcflag = 'T' then 1 else -1 end" & AppendColName("AcctDC")
        xSql &= vbCrLf & ",0 " & AppendColName("AcctProjCount") '科目核算项目数
        ' When hswbflag is not 2, the account's joined currency supplies the name and rate.
        ' Otherwise the first currency whose moneyid is neither 0 nor 99 is used, and a NULL
        ' hswbflag also takes that branch.
        xSql &= vbCrLf & " ,case when a.hswbflag<>2 then c.name else (select top 1 name from currency where moneyid<>0 and moneyid<>99) end" & AppendColName("FX_WBBZ")
        xSql &= vbCrLf & " ,case when a.hswbflag<>2 then c.rate else (select top 1 rate from currency where moneyid<>0 and moneyid<>99) end" '汇率
        xSql &= vbCrLf & " ,0" & AppendColName("FX_SFSLHS") '是否数量核算
        xSql &= vbCrLf & " ,''" & AppendColName("FX_SLHSUnit")  '计量单位
        xSql &= vbCrLf & " ,0" & AppendColName("FX_SFQMTH")
        xSql &= vbCrLf & " FROM subject a"
        ' The left join keeps accounts whose moneyid has no currency row. Their currency name and
        ' rate come out NULL unless hswbflag is 2.
        xSql &= vbCrLf & " left join currency c on a.moneyid=c.moneyid "
        xSql &= vbCrLf & " Order By 1 "
        Return CurrentTransfer.TranData(xSql)
    End Function

#End Region

#Region "总账数据"

    Protected Overrides Function TransferBalance() As Boolean
        Dim xSql As String = ""
        ' Both branches return the same columns. They differ only in whether the account code is
        ' subid or subcode, and in the join order, which does not change an inner join's rows.
        If Not CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") Then
            xSql = "SELECT b.subid" & AppendColName("AcctCode")
            ' BegBal is opening debit minus opening credit, times the dcflag factor. For example,
            ' bdebit 500 and bcredit 200 give 300 for a 'T' account and -300 for any other. ISNULL
            ' treats a missing side as 0.
            xSql &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal") '期初
            xSql &= vbCrLf & ",0" & AppendColName("BegQty")
            xSql &= vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO") '币别代码
            xSql &= vbCrLf & ",c.name" & AppendColName("FX_CurName") '币别名称
            xSql &= vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s") '原币期初
            ' Each accumulated column subtracts the period's own movement from the year-to-date
            ' figure; for example, ydebit 900 and debit 100 give 800. The four columns cover local
            ' and raw amounts on each side.
            xSql &= vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF") '累计借方
            xSql &= vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF") '累计贷方
            xSql &= vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB") '累计借方
            xSql &= vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB") '累计贷方
            xSql &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL") '累计数量借
            xSql &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL") '累计数量贷 
            xSql &= vbCrLf & " FROM  subject s  inner join balance b on b.subid = s.subid "
            xSql &= vbCrLf & " left  join currency c on b.moneyid=c.moneyid"
            ' Rows with moneyid 99 are excluded here, while TransferBalanceFull reads only those
            ' rows.
            xSql &= vbCrLf & " where b.moneyid<>99 "

            ' yearmon is matched as text: the year padded to four digits, followed by BegPeriod
            ' padded to two, so period 3 contributes '03'.
            xSql &= vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            ' Sorting by code, then balance, keeps the currency rows of one account together.
            xSql &= vbCrLf & " ORDER BY 1,2"
        Else
            xSql = "SELECT s.subcode" & AppendColName("AcctCode")
            xSql &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal") '期初
            xSql &= vbCrLf & ",0" & AppendColName("BegQty")
            xSql &= vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO") '币别代码
            xSql &= vbCrLf & ",c.name" & AppendColName("FX_CurName") '币别名称
            xSql &= vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s") '原币期初
            xSql &= vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF") '累计借方
            xSql &= vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF") '累计贷方
            xSql &= vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB") '累计借方
            xSql &= vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB") '累计贷方
            xSql &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL") '累计数量借
            xSql &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL") '累计数量贷 
            xSql &= vbCrLf & " FROM balance b   inner join subject s  on b.subid = s.subid "
            xSql &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            xSql &= vbCrLf & " where b.moneyid<>99 "

            xSql &= vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            xSql &= vbCrLf & " ORDER BY 1,2"
        End If

        Return CurrentTransfer.TranData(xSql)
    End Function

    '全年（全建账期间）
    '获取科目期初
    Protected Overrides Function TransferBalanceFull() As Boolean
        ' Sends one query per period from BegPeriod to EndPeriod. If BegPeriod is greater than
        ' EndPeriod, nothing is sent and True is returned.
        Dim xSql As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' xSql is rebuilt from scratch on each pass, so each period's query stands alone.
            xSql = "SELECT s." & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "subcode", "subid") & "" & AppendColName("Code")
            ' The period number goes into the query as a constant, so every row carries the period
            ' it was fetched for.
            xSql &= vbCrLf & ", " & i & AppendColName("IntPeriod")
            xSql &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end) " & AppendColName("BegBal") '期初
            xSql &= vbCrLf & ",0" & AppendColName("BegQty")
            ' DebitBal and CreditBal take the period's own debit and credit columns, not
            ' year-to-date totals.
            xSql &= vbCrLf & " ,debit" & AppendColName("DebitBal")
            xSql &= vbCrLf & " ,credit" & AppendColName("CreditBal")
            xSql &= vbCrLf & " ,0" & AppendColName("DebitQty")
            xSql &= vbCrLf & " ,0" & AppendColName("CreditQty")
            xSql &= vbCrLf & " FROM balance b   inner join subject s  on b.subid = s.subid "
            xSql &= vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(i, "00") & "'"

            '期末过账发生的累计，取当期借贷可以实现无分类帐的等额数据转移
            xSql &= vbCrLf & " and b.moneyid=99"
            xSql &= vbCrLf & " order by 1,2"
            ' A failed transfer ends the loop, and the function returns False.
            If Not CurrentTransfer.TranData(xSql, i <> CurrentRowItem.BegPeriod) Then Return False
        Next
        Return True
    End Function

    '转移凭证信息 
    Protected Overrides Function TransferVoucher() As Boolean
        Dim xSql As String = ""

        ' Returns one row per voucher line (creditem) joined to its header (credence). IntPeriod
        ' is derived from the month of the voucher date, not from a stored period.
        xSql = "SELECT ''" & AppendColName("Flag")
        xSql &= vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        xSql &= vbCrLf & ",Month(m.creddate)" & AppendColName("IntPeriod")
        xSql &= vbCrLf & ",t.name" & AppendColName("VchGroup")
        xSql &= vbCrLf & ",m.credcode" & AppendColName("GroupNum")
        xSql &= vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")
        ' When subcode exists, a correlated subquery turns each line's subid into the account
        ' code, matching the codes sent by TransferAccount.
        xSql &= vbCrLf & "," & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "(select subcode from subject where subid=b.subid)", "b.subid") & "" & AppendColName("AcctCode")
        xSql &= vbCrLf & ",b.brief" & AppendColName("Summary")
        xSql &= vbCrLf & ",b.debit" & AppendColName("DebitBal")
        xSql &= vbCrLf & ",b.credit" & AppendColName("CreditBal")
        xSql &= vbCrLf & ",0" & AppendColName("DebitQty")
        xSql &= vbCrLf & ",0" & AppendColName("CreditQty")
        xSql &= vbCrLf & ",m.billmaker" & AppendColName("MakeUser")
        ' FX_VchState is 1 only when the line summary equals that exact text, and 0 otherwise.
        xSql &= vbCrLf & ",case when b.brief ='结转本期损益' then 1 else 0 end " & AppendColName("FX_VchState")

        xSql &= vbCrLf & " ,b.rate" & AppendColName("FX_Rate") '汇率(Double)
        xSql &= vbCrLf & " ,''" & AppendColName("FX_UnitID") '计量单位
        xSql &= vbCrLf & " ,''" & AppendColName("FX_Price") '单价(Double) 
        ' The raw amount follows the side that holds money: rawdebit when debit is non-zero,
        ' otherwise rawcredit.
        xSql &= vbCrLf & " ,case when debit<>0 then rawdebit else rawcredit end " & AppendColName("FX_Amount_s") '原币金额(Double)
        xSql &= vbCrLf & " ,c.moneyid" & AppendColName("FX_CurNO") '币别代码
        xSql &= vbCrLf & " ,c.name" & AppendColName("FX_CurName") '币别名称

        xSql &= vbCrLf & " From credence m inner join creditem b on m.credid = b.credid"
        ' The left joins keep lines whose voucher type or currency is missing, with NULL names.
        xSql &= vbCrLf & " left join credtype t on m.credtypeid = t.id"
        xSql &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
        ' BETWEEN is inclusive at both ends. The bounds come from GetBegDate for BegPeriod and
        ' GetEndDate for EndPeriod of CurrentRowItem.Year.
        xSql &= vbCrLf & " where (m.creddate between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        xSql &= vbCrLf & " and '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        ' Ordering by credid, then fenluno, keeps each voucher's lines together and in fenluno
        ' order.
        xSql &= vbCrLf & " order by m.credid,b.fenluno"
        Return CurrentTransfer.TranData(xSql)
    End Function

#End Region

#Region "存货"

    Protected Overrides Function TransferICCate() As Boolean

        Dim xSQL As String = ""
        ' Categories come from goodstype keyed by goodstypeid, and are sent in lcode order rather
        ' than id order.
        xSQL = "SELECT goodstypeid" & AppendColName("ICCode")
        xSQL &= vbCrLf & ",Name" & AppendColName("ICName")
        xSQL &= vbCrLf & " FROM goodstype"
        xSQL &= vbCrLf & " Order by lcode"
        Return CurrentTransfer.TranData(xSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim xSql As String = ""

        ' No query text is built for item types; an empty string goes to TranData.
        Return CurrentTransfer.TranData(xSql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim xSQL As String = ""
        xSQL = "SELECT g.code" & AppendColName("ICItemCode")
        xSQL &= vbCrLf & ",g.name" & AppendColName("ICItemName")
        ' ICCateCode is left empty, while goodstypeid fills ICTypeCode, the same ids
        ' TransferICCate sends as ICCode.
        xSQL &= vbCrLf & ",''" & AppendColName("ICCateCode")
        xSQL &= vbCrLf & ",g.goodstypeid" & AppendColName("ICTypeCode")
        xSQL &= vbCrLf & ",''" & AppendColName("ICItemModel")
        xSQL &= vbCrLf & ",g.unit" & AppendColName("ICItemUnit")
        xSQL &= vbCrLf & ",g.aprice" & AppendColName("PlanPrice") '计划价格
        xSQL &= vbCrLf & ",0" & AppendColName("SalePrice")
        xSQL &= vbCrLf & ",0" & AppendColName("BuyPrice")
        ' Maps INF_COSTINGTYPEID 1 to 3 and 2 to 2. Every other value, NULL included, gives 6.
        xSQL &= vbCrLf & ",case when INF_COSTINGTYPEID=1 then 3 when INF_COSTINGTYPEID=2 then 2 else 6 end " & AppendColName("PriceFlag")
        xSQL &= vbCrLf & " FROM goods g "

        xSQL &= vbCrLf & " Order by 1 "
        Return CurrentTransfer.TranData(xSQL)

    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim xSQL As String = ""
        ' Stock locations come from STORE, sent in STOREID order.
        xSQL = "SELECT STOREID" & AppendColName("ICStockCode")
        xSQL &= vbCrLf & ",name " & AppendColName("ICStockName")
        xSQL &= vbCrLf & "FROM STORE  " & " Order by 1 "
        Return CurrentTransfer.TranData(xSQL)
    End Function

    '转移存货单据类型
    Protected Overrides Function TransferICBussType() As Boolean
        Dim xSQL As String = ""
        '先关联单据头,再关联凭证
        xSQL = "Select '001'" & AppendColName("ICBussCode")
        xSQL &= vbCrLf & ",'采购收货单'" & AppendColName("ICBussName")
        ' The flag is 0 for 001, 002 and 008 and 1 for 003 to 007. The union rows take their
        ' column names from this first SELECT.
        xSQL &= vbCrLf & ",0" & AppendColName("ICBussTypeFlag")  '单据表示 0 收  1发
        xSQL &= vbCrLf & " union all  Select '002','现款采购单',0  union all  Select '003','采购退货单',1"
        xSQL &= vbCrLf & " union all  Select '004','往来销售单',1  union all  Select '005','现款销售单',1  "
        xSQL &= vbCrLf & " union all  Select '006','代销结算单',1  union all  Select '007','POS销售单',1  union all  Select '008','销售退货单',0  Order by 1"
        Return CurrentTransfer.TranData(xSQL)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        ' GetVersion returns text, and the test against "8.6" is a string comparison. "8.5" takes
        ' the first branch and "8.8" the second, and an empty version (no ACCINFO rows) also
        ' counts as below "8.6".
        Dim sType As String = GetVersion()
        Dim xSQL As String = ""
        If sType < "8.6" Then
            ' Older layout: opening and closing figures per month are read directly from GOODSINIT
            ' for the selected year and period range.
            If CheckTable(CurrentRowItem.ItemConn, "GOODSINIT") Then
                xSQL = "SELECT  G.MONTHNUM" & AppendColName("ICBalPeriod")
                xSQL &= vbCrLf & " , D.CODE " & AppendColName("ICItemCode")
                xSQL &= vbCrLf & " ,G.BQTY" & AppendColName("ICBegQty")
                xSQL &= vbCrLf & " ,G.BAMOUNT" & AppendColName("ICBegBal")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICSumRecQty")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICSumRecBal")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICSumSendQty")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICSumSendBal")
                ' Receipt and issue figures are summed from purchase and sale detail lines for the
                ' same goods, year and month. A month with no lines gives NULL, not 0.
                xSQL &= vbCrLf & " ,(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM) " & AppendColName("ICRecQty")
                xSQL &= vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICRecBal")
                xSQL &= vbCrLf & " ,(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendQty")
                xSQL &= vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendBal")
                xSQL &= vbCrLf & ",G.EQTY" & AppendColName("ICEndQty")
                xSQL &= vbCrLf & " ,G.EAMOUNT " & AppendColName("ICEndBal")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICBegDiff")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICSumRecDiff")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICSumSendDiff")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICRecDiff")
                xSQL &= vbCrLf & " ,0" & AppendColName("ICSendDiff")
                xSQL &= vbCrLf & " ,0  " & AppendColName("ICEndDiff")
                xSQL &= vbCrLf & " FROM GOODSINIT G "
                ' The left join keeps GOODSINIT rows whose goods record is missing, with a NULL
                ' item code.
                xSQL &= vbCrLf & " LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID WHERE G.YEARNUM = " & CurrentRowItem.Year & " and G.MONTHNUM Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & " ORDER BY 1,2 "
            Else
                ' Without GOODSINIT, the empty query text is passed on.
                xSQL = ""
            End If
        Else
            ' Newer layout: no stored balances are used. Opening and closing values are rebuilt
            ' from the goods' current onhand figure and the bill flow.
            If CheckTable(CurrentRowItem.ItemConn, "detailbillflow") And CheckTable(CurrentRowItem.ItemConn, "GOODS") Then
                xSQL = "select monthnum" & AppendColName("ICBalPeriod")
                xSQL &= vbCrLf & ",GOODS_CODE" & AppendColName("ICItemCode")

                ' Opening is onhand minus inflow plus outflow over flow rows that pass the year >=
                ' and month >= monthnum tests; closing uses month > monthnum instead. Example:
                ' onhand 100, month m with in 20 and out 5, later months with in 10 and out 5.
                ' Opening is 100-30+10 = 80, closing is 100-10+5 = 95, and 80+20-5 = 95 agrees.
                xSQL &= vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                xSQL &= vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                xSQL &= vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)) " & AppendColName("ICBegQty")


                ' Amounts follow the same rule, with onhand*aprice as the current value and inamt
                ' and outamt as the movements.
                xSQL &= vbCrLf & ",(select onhand*aprice From goods where goodsid=T.goodsid)"
                xSQL &= vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                xSQL &= vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0) " & AppendColName("ICBegBal")
                xSQL &= vbCrLf & ",0" & AppendColName("ICSumRecQty")
                xSQL &= vbCrLf & ",0" & AppendColName("ICSumRecBal")
                xSQL &= vbCrLf & ",0" & AppendColName("ICSumSendQty")
                xSQL &= vbCrLf & ",0" & AppendColName("ICSumSendBal")

                xSQL &= vbCrLf & ",(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecQty")
                xSQL &= vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecBal")
                xSQL &= vbCrLf & ",(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendQty")
                xSQL &= vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendBal")

                xSQL &= vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                xSQL &= vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                xSQL &= vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndQty")


                xSQL &= vbCrLf & ",((select onhand*aprice From goods where goodsid=T.goodsid)"
                xSQL &= vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                xSQL &= vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndBal")
                xSQL &= vbCrLf & ",0" & AppendColName("ICBegDiff")
                xSQL &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                xSQL &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                xSQL &= vbCrLf & ",0" & AppendColName("ICRecDiff")
                xSQL &= vbCrLf & ",0" & AppendColName("ICSendDiff")
                xSQL &= vbCrLf & ",0" & AppendColName("ICEndDiff")
                ' Derived table t holds one row per year, month and goods with flow in the chosen
                ' range, so a month without movement produces no balance row.
                xSQL &= vbCrLf & " from (SELECT  year(g.billdate) as yearnum,month(g.billdate) as monthnum,g.goodsid,D.CODE AS GOODS_CODE  FROM detailbillflow G  LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID "
                xSQL &= vbCrLf & " WHERE year(g.billdate)= " & CurrentRowItem.Year & " and month(g.billdate) Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & "  group by year(g.billdate),month(g.billdate),g.goodsid,D.CODE) as t ORDER BY 1,2  "
            Else
                xSQL = ""
            End If
        End If


        ' If a required table is missing, xSQL is still empty here.
        Return CurrentTransfer.TranData(xSQL)
    End Function

    ''' <summary>
    ''' Reads Version from the first ACCINFO row in Version order, and returns "" when the table has
    ''' no rows.
    ''' </summary>
    Private Function GetVersion() As String
        Dim xSQL As String
        xSQL = "select Version "
        xSQL &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = xSQL
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        If CheckEmpty(dt) Then Return ""

        Return dt.Rows(0).Item(0)
    End Function

    Protected Overrides Function TransferICList() As Boolean

        Dim xSql As String = ""
        Dim sType As String = GetVersion()
        ' The same text comparison as in TransferICBal chooses between the two table layouts.
        If sType < "8.6" Then
            ' Every table checked must exist. If any check fails, the whole list is skipped with
            ' an empty query.
            If CheckTable(CurrentRowItem.ItemConn, "Recieved") And CheckTable(CurrentRowItem.ItemConn, "Goods") And CheckTable(CurrentRowItem.ItemConn, "Vendor") And CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") Then
                ' The eight SELECTs are joined by Union All and matched by position, so each must
                ' keep these fifteen columns in this order; only the first SELECT's names count.
                xSql = "SELECT null" & AppendColName("ICListID")
                xSql &= vbCrLf & ",Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                xSql &= vbCrLf & ", R.Code " & AppendColName("ICListNo")
                xSql &= vbCrLf & ",Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                ' For receipt sources 001 to 003, STOREID fills ICStockCode and ICSendStockCode is
                ' empty. Sources 004 to 008 swap the two positions.
                xSql &= vbCrLf & ",R.STOREID" & AppendColName("ICStockCode")
                xSql &= vbCrLf & ", ''" & AppendColName("ICSendStockCode")
                xSql &= vbCrLf & ",V.SHORTNAME " & AppendColName("ICCustomName")
                xSql &= vbCrLf & ", G.Code " & AppendColName("ICItemCode")
                xSql &= vbCrLf & ",S.UnitPrice " & AppendColName("ICPrice")
                xSql &= vbCrLf & ",S.UnitQty " & AppendColName("ICQty")
                xSql &= vbCrLf & ",S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")

                xSql &= vbCrLf & ",0" & AppendColName("ICPlanPrice")
                xSql &= vbCrLf & ",0" & AppendColName("ICPlanAmount")

                xSql &= vbCrLf & ",R.MEMO" & AppendColName("ICSummary")
                xSql &= vbCrLf & ",R.OPERATOR " & AppendColName("ICMaker")
                ' Dates are compared as text after CONVERT style 23, which gives yyyy-mm-dd,
                ' against the GetBegDate and GetEndDate strings. Both ends are inclusive.
                xSql &= vbCrLf & " FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' POS rows (007) come from DetailBillFlow filtered on BillType 14. They use
                ' OutPrice and Unitqty, fixed customer and summary text, and an empty maker.
                xSql &= vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS Vendor_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR  FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' The Order by that ends this last SELECT sorts the whole union by type code, bill
                ' number and date.
                xSql &= vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
            Else
                xSql = ""
            End If
        Else
            ' Newer layout: the client table replaces Vendor for the receipt sources, and the
            ' maker is OPNAME from operator, joined on opid. Both tables must exist.
            If CheckTable(CurrentRowItem.ItemConn, "Recieved") And CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") And CheckTable(CurrentRowItem.ItemConn, "Goods") And CheckTable(CurrentRowItem.ItemConn, "client") And CheckTable(CurrentRowItem.ItemConn, "operator") Then
                xSql = "SELECT null" & AppendColName("ICListID")
                xSql &= vbCrLf & " ,Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                xSql &= vbCrLf & " , R.Code " & AppendColName("ICListNo")
                xSql &= vbCrLf & " ,Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                xSql &= vbCrLf & " ,R.STOREID" & AppendColName("ICStockCode")
                xSql &= vbCrLf & " , ''" & AppendColName("ICSendStockCode")
                xSql &= vbCrLf & " ,V.SHORTNAME " & AppendColName("ICCustomName")
                xSql &= vbCrLf & " , G.Code " & AppendColName("ICItemCode")
                xSql &= vbCrLf & " ,S.UnitPrice " & AppendColName("ICPrice")
                xSql &= vbCrLf & " ,S.UnitQty " & AppendColName("ICQty")
                xSql &= vbCrLf & " ,S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")

                xSql &= vbCrLf & " ,0" & AppendColName("ICPlanPrice")
                xSql &= vbCrLf & " ,0" & AppendColName("ICPlanAmount")

                xSql &= vbCrLf & " ,R.MEMO" & AppendColName("ICSummary")
                ' The left join on operator keeps bills without a matching operator, with a NULL
                ' maker.
                xSql &= vbCrLf & " ,O.OPNAME " & AppendColName("ICMaker")
                xSql &= vbCrLf & "  FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID  LEFT JOIN operator o on o.opid=R.opid where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS client_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR  FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                xSql &= vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId   LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
            Else
                xSql = ""
            End If
        End If

        ' If the table checks failed, the empty query string is what reaches TranData.
        Return CurrentTransfer.TranData(xSql)

    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        ' Neither the purchase nor the sale transfer builds query text; each passes an empty
        ' string and returns TranData's result.
        Dim xSQL As String = ""


        Return CurrentTransfer.TranData(xSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim xSQL As String = ""

        Return CurrentTransfer.TranData(xSQL)
    End Function

#End Region

#Region "工资"

    Protected Overrides Function TransferWage() As Boolean
        ' Wages are registered with a checker in Initial, yet no wage query is built here.
        Dim xSQL As String = ""
        Return CurrentTransfer.TranData(xSQL)
    End Function

#End Region

#Region "固定资产"

    '返回固定资产录入 本期变动；
    '固定资产类别/设备从固定资产从卡片表
    Protected Overrides Function TransferFA_Cate() As Boolean
        ' All three fixed-asset transfers pass an empty string to TranData, matching the three
        ' checker codes that carry no table name.
        Dim xSQL As String = ""


        Return CurrentTransfer.TranData(xSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim xSQL As String = ""

        Return CurrentTransfer.TranData(xSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim xSQL As String = ""

        Return CurrentTransfer.TranData(xSQL)

    End Function

#End Region

#End Region



End Class
