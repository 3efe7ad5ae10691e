' Connects one family of SQL Server 2000 accounting databases to the shared collection framework
' by overriding LibFinCollect hooks. Initial fills the checker lists, and GetAccounts then finds
' the account databases from the master catalog. Each FinRowItem it builds gets its own
' catalog-specific connection, which the later calls reach through CurrentRowItem.ItemConn.
' GetYears and GetPeriods work out the selectable range from AM_SYSPARAM rows. Each Transfer
' method builds one SQL SELECT whose columns are aliased through AppendColName and hands it to
' CurrentTransfer.TranData. Year, BegPeriod and EndPeriod on CurrentRowItem must be set before any
' transfer runs, because they are spliced straight into the WHERE clauses.
Imports Core
Imports Std
Imports Std.StdEnum
Imports System.Data

''' <summary>
''' The class declares no fields of its own; every piece of shared state is inherited, chiefly
''' CurrentMainConfig, CurrentRowItem and CurrentTransfer.
''' </summary>
Public Class SDCWBasSQL
    Inherits LibFinCollect

#Region "核心器件"
    ''' <summary>
    ''' 初始化器件
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Initial()
        ' Sets the provider type, then fills four checker lists. Each Checker pairs a numeric code
        ' with a table name, and the same table may appear under several codes.
        With CurrentMainConfig
            ' SQL2000 matches the T-SQL dialect used below: sysdatabases, ISNULL,
            ' convert(datetime, ...) and [db]..table naming.
            .DataBaseType = DataProvider.DbCate.SQL2000
            With .CheckService
                With .GLChecker
                    ' Codes in this list are in the 100s, the IC list uses the 200s, wages 301 and
                    ' fixed assets the 400s.
                    .Add(New Checker(104, "AL_SUBJECT"))
                    .Add(New Checker(105, "AA_CRED"))
                    .Add(New Checker(105, "AA_CREDITEM"))
                    .Add(New Checker(105, "AL_SUBJECT"))
                    .Add(New Checker(105, "L_TRADER"))
                    .Add(New Checker(105, "L_EMPLOY"))
                    .Add(New Checker(105, "L_GOODS"))
                    .Add(New Checker(110, "AA_CRED"))
                    .Add(New Checker(110, "AA_CREDITEM"))
                    .Add(New Checker(110, "AL_SUBJECT"))
                    .Add(New Checker(101, ""))
                    .Add(New Checker(108, "L_TRADER"))
                    .Add(New Checker(108, "L_DEPARTMENT"))
                    .Add(New Checker(108, "L_EMPLOY"))
                    .Add(New Checker(108, "L_GOODS"))
                    .Add(New Checker(108, "AL_PROJECT"))
                    .Add(New Checker(109, "L_TRADER"))
                    .Add(New Checker(109, "L_DEPARTMENT"))
                    .Add(New Checker(109, "L_EMPLOY"))
                    .Add(New Checker(109, "L_GOODS"))
                    .Add(New Checker(109, "AL_PROJECT"))

                    ' The tables under 106 are the ones TransferVoucher reads, plus L_DEPARTMENT.
                    .Add(New Checker(106, "AA_CRED"))
                    .Add(New Checker(106, "AA_CREDITEM"))
                    .Add(New Checker(106, "AL_SUBJECT"))
                    .Add(New Checker(106, "AL_CREDTYPE"))
                    .Add(New Checker(106, "M_OPERATOR"))
                    .Add(New Checker(106, "L_TRADER"))
                    .Add(New Checker(106, "L_DEPARTMENT"))
                    .Add(New Checker(106, "L_EMPLOY"))
                    .Add(New Checker(106, "L_GOODS"))
                End With
                ' Several groups mirror the IC queries below: 209 lists p_purchase and
                ' p_purchasedetail, read by TransferIC_Buy, and 210 lists s_sale and s_saledetail,
                ' read by TransferIC_Sale.
                With .ICChecker
                    .Add(New Checker(206, "aa_storebalance"))
                    .Add(New Checker(204, "aa_billflow"))
                    .Add(New Checker(204, "l_billtype"))
                    .Add(New Checker(209, "l_trader"))
                    .Add(New Checker(209, "am_kind"))
                    .Add(New Checker(209, "l_goods"))
                    .Add(New Checker(209, "l_unit"))
                    .Add(New Checker(209, "m_operator"))
                    .Add(New Checker(209, "p_purchasedetail"))
                    .Add(New Checker(209, "p_purchase"))
                    .Add(New Checker(201, "l_GoodsType"))
                    .Add(New Checker(203, "l_goodstype"))
                    .Add(New Checker(203, "am_kind"))
                    .Add(New Checker(203, "l_goods"))
                    .Add(New Checker(207, "l_Store"))
                    .Add(New Checker(207, "l_goods"))
                    .Add(New Checker(207, "aa_billflow"))
                    .Add(New Checker(210, "am_kind"))
                    .Add(New Checker(210, "l_trader"))
                    .Add(New Checker(210, "l_goods"))
                    .Add(New Checker(210, "l_unit"))
                    .Add(New Checker(210, "m_operator"))
                    .Add(New Checker(210, "s_sale"))
                    .Add(New Checker(210, "s_saledetail"))
                    .Add(New Checker(205, "l_STORE"))
                    .Add(New Checker(202, "am_kind"))
                End With
                ' 404 lists the four tables TransferFA_Card touches, 406 the two that
                ' TransferFA_Depreciation joins, and 401 the al_fatype table that TransferFA_Cate
                ' reads.
                With .FAChecker
                    .Add(New Checker(404, "aa_msfasset"))
                    .Add(New Checker(404, "af_fixedasset"))
                    .Add(New Checker(404, "al_fatype"))
                    .Add(New Checker(404, "al_fadeprmethod"))
                    .Add(New Checker(401, "al_fatype"))
                    .Add(New Checker(406, "aa_msfasset"))
                    .Add(New Checker(406, "af_fixedasset"))

                End With
                With .WageChecker
                    .Add(New Checker(301, ""))
                End With
            End With
        End With
    End Sub
    ''' <summary>
    ''' 加载分区
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function AutoGet() As Boolean
        '【注意：】不能在此处添加Check方法，否则会出现重复添加检测行。
        Return False
    End Function
    ''' <summary>
    ''' 安装结果
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        InstallResults = Nothing
        ' The result holds at most one entry and is empty when no matching uninstall entry is
        ' found.
        Dim sCurrParam As New List(Of SearchParameter)
        Dim strVer As String = ""

        Dim strDispName As String = ""
        Dim strView As String = ""
        ' GetUninstall takes a wildcard display-name pattern and fills strDispName and strView by
        ' reference. An empty strDispName is treated as not installed.
        GetUninstall("*速达财务*", strDispName, strView)
        If strDispName <> "" Then
            ' The version is read from the DisplayVersion value of the entry that was found, so a
            ' display name X with version 8.0 is reported as "X V8.0".
            GetUninstallPropValue(strView, "DisplayVersion", strVer)
            sCurrParam.Add(New SearchParameter(strDispName + " V" + strVer, ""))
        End If
        InstallResults = sCurrParam
    End Function
    ''' <summary>
    ''' 搜索账套信息
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim iDb As DataProvider
        GetAccounts = Nothing
        Dim sCurrAccount As New List(Of FinRowItem)

        Dim i As Integer
        Dim acitem As FinRowItem
        Dim strsql As String = ""
        ' Repoints the main connection at the master catalog, because both branches query
        ' server-wide metadata rather than a single account database. MainConn itself is replaced,
        ' so later uses of it also see master.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, "master")
        ' The DataBase mode reads account sets from the ACCSET table of a central database. The
        ' other mode looks at the databases GetDataBases reports and keeps those whose names start
        ' with SDCW6008.
        If AccountLoadCate = LoadCate.DataBase Then
            ' The filter compares against one fixed name, so the loop below normally builds a
            ' single SELECT. The Union All separator matters only if more rows come back.
            strsql = "select name "
            strsql += vbCrLf + " from sysdatabases"
            strsql += vbCrLf + " where upper(name) = 'SDCW6008_CWACCSET'"
            strsql += vbCrLf + " order by name"
            CurrentMainConfig.MainConn.CommandText = strsql
            Dim dt1 As Object = CurrentMainConfig.MainConn.GetDataTable()
            If CheckEmpty(dt1) = False Then
                strsql = ""
                For i = 0 To dt1.Rows.Count - 1
                    If i <> 0 Then strsql += vbCrLf + vbCrLf + " Union All " + vbCrLf
                    ' Mid drops the last 8 characters of the database name and prefixes the rest
                    ' to each ACCSET NAME. For a 17-character name the first 9 characters are
                    ' kept. Column 0 is later used as the catalog of each account's connection.
                    strsql += vbCrLf + " select '" + Mid(dt1.Rows(i).item(0), 1, Len(dt1.Rows(i).item(0)) - 8) + "' + NAME "
                    ' Deleted sets stay in the list, but their display name gets a (已删除) suffix
                    ' when DELFLAG is '1'.
                    strsql += vbCrLf + ", NAME + case when DELFLAG='1' then '(已删除)' else '' end "
                    strsql += vbCrLf + ", CORPNAME"
                    ' Three-part naming db.dbo.ACCSET lets the query run while the connection is
                    ' on master.
                    strsql &= vbCrLf & " from " & dt1.Rows(i).item(0) & ".dbo.ACCSET "

                Next
                ' Ordering by column 1 sorts by the generated database name, and that order fixes
                ' the 000, 001, ... codes assigned below.
                strsql += vbCrLf + " order by 1"
                CurrentMainConfig.MainConn.CommandText = strsql
                dt1 = CurrentMainConfig.MainConn.GetDataTable()
                For i = 0 To dt1.Rows.Count - 1

                    ' Each account gets its own provider, derived from MainConn with only the
                    ' catalog changed to that account's database.
                    iDb = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, dt1.Rows(i).Item(0))
                    acitem = New FinRowItem

                    ' The code is the zero-based row index padded to three digits: row 0 becomes
                    ' 000 and row 12 becomes 012. Codes therefore depend on sort order, not on any
                    ' stored key.
                    acitem.Code = Format(i, "000")
                    acitem.Name = dt1.Rows(i).Item(1)
                    acitem.CompanyName = dt1.Rows(i).Item(2)
                    ' DBName keeps the raw database name next to the connection for later lookups
                    ' through ExpPara.
                    acitem.ExpPara.Add("DBName", dt1.Rows(i).Item(0))
                    ' The helper below fills the start and current year and month by reference
                    ' from the account database's AM_SYSPARAM. They stay 0 when those parameters
                    ' are absent.
                    OnGetKingDeeOption(iDb, acitem.AcctInfo_UseYear, acitem.AcctInfo_UseMonth, acitem.AcctInfo_CurrentYear, acitem.AcctInfo_CurrentMonth)
                    acitem.ItemConn = iDb
                    sCurrAccount.Add(acitem)
                Next
            End If
        Else
            ' GetDataBases receives two table names, and its result is then filtered in memory on
            ' its COL1 column.
            Dim dt1 As Object = GetDataBases(CurrentMainConfig.MainConn, "aa_cred,AM_SYSPARAM")
            If CheckEmpty(dt1) = False Then
                ' The row filter keeps rows whose COL1 starts with SDCW6008, and ToTable copies
                ' them into a new table that replaces dt1.
                dt1 = New DataView(dt1, "COL1 like 'SDCW6008%'", "", DataViewRowState.CurrentRows).ToTable
            End If

            ' Checked again because the filter can leave no rows.
            If CheckEmpty(dt1) = False Then
                strsql = ""
                For i = 0 To dt1.Rows.Count - 1
                    ' Databases whose name contains Template are skipped. String.Contains is
                    ' case-sensitive, so other casings of the word are not skipped.
                    If dt1.rows(i).item(0).ToString.Contains("Template") = True Then Continue For
                    ' The separator is added only once strsql already holds a SELECT, so skipped
                    ' rows never produce a leading union all.
                    If strsql <> "" Then strsql += vbCrLf + " union all "
                    ' Single quotes are doubled for the string literal, and ] is doubled inside
                    ' the bracketed identifier on the next lines. Names containing those
                    ' characters still form valid T-SQL this way.
                    strsql &= vbCrLf & "Select '" & Replace(dt1.rows(i).item(0).ToString, "'", "''")
                    ' Each branch returns the database name plus a scalar subquery for its
                    ' COMPANYNAME parameter. The subquery gives NULL when that parameter row does
                    ' not exist.
                    strsql += "',(select DATAVALUE "
                    strsql &= vbCrLf & " from [" & Replace(dt1.rows(i).item(0).ToString, "]", "]]") & "]..AM_SYSPARAM"
                    strsql += vbCrLf + " WHERE upper(NAME)='COMPANYNAME')"
                Next
                ' ORDER BY is appended only when at least one SELECT was built, and sorts by
                ' database name, which sets the order of the codes below.
                If strsql <> "" Then strsql += vbCrLf + " order by 1"
                CurrentMainConfig.MainConn.CommandText = strsql
                dt1 = CurrentMainConfig.MainConn.GetDataTable()
                If CheckEmpty(dt1) = False Then
                    For i = 0 To dt1.Rows.Count - 1
                        iDb = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, dt1.Rows(i).Item(0))
                        acitem = New FinRowItem
                        acitem.Code = Format(i, "000")
                        ' Name and CompanyName both take the company name here. In the DataBase
                        ' branch they come from separate ACCSET columns.
                        acitem.Name = dt1.Rows(i).Item(1)
                        acitem.CompanyName = dt1.Rows(i).Item(1)
                        acitem.ExpPara.Add("DBName", dt1.Rows(i).Item(0))
                        OnGetKingDeeOption(iDb, acitem.AcctInfo_UseYear, acitem.AcctInfo_UseMonth, acitem.AcctInfo_CurrentYear, acitem.AcctInfo_CurrentMonth)
                        acitem.ItemConn = iDb
                        sCurrAccount.Add(acitem)
                    Next
                End If
            End If
        End If

        GetAccounts = sCurrAccount
    End Function
    ''' <summary>
    ''' Reads the start and current year and month of one account database into the four ByRef
    ''' outputs. GetAccounts calls it once for every account it creates.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        ' The outputs are zeroed first, so an empty result leaves 0 rather than whatever the
        ' caller passed in.
        FStartYear = 0 : FStartPeriod = 0
        FCurrYear = 0 : FCurrPeriod = 0
        ' NAME is compared upper-cased so that parameter names match in any case. The second
        ' column returns that upper-cased name for the Select Case below.
        db.CommandText = "Select DATAVALUE, upper(NAME) from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'" _
        + " or upper(NAME)='STARTMONTH' or upper(NAME)='CURRACCYEAR' or upper(NAME)='CURRACCMONTH' "
        Dim dt As DataTable = db.GetDataTable
        If CheckEmpty(dt) Then Exit Sub
        ' Values are matched to the outputs by parameter name, so row order does not matter and
        ' a missing row leaves its output at zero.
        For Each dr As DataRow In dt.Rows
            ' Each row sets at most one output. If a name came back twice, the row read last would
            ' win.
            Select Case CStr(FormatValue(dr.Item(1), iDataFormat.iString, Nothing, -1))
                Case "STARTYEAR" : FStartYear = CInt(FormatValue(dr.Item(0), iDataFormat.iAutoFormat, Nothing, -1))
                Case "STARTMONTH" : FStartPeriod = CInt(FormatValue(dr.Item(0), iDataFormat.iAutoFormat, Nothing, -1))
                Case "CURRACCYEAR" : FCurrYear = CInt(FormatValue(dr.Item(0), iDataFormat.iAutoFormat, Nothing, -1))
                Case "CURRACCMONTH" : FCurrPeriod = CInt(FormatValue(dr.Item(0), iDataFormat.iAutoFormat, Nothing, -1))
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Returns an empty string; company names are set per account in GetAccounts instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' 获取年份列表
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function GetYears() As List(Of Integer)
        ' Returns Nothing, not an empty list, when STARTYEAR is absent or not positive. Otherwise
        ' the list holds every year from the start year to CURRACCYEAR inclusive.
        GetYears = Nothing
        Dim tmpYearList As New List(Of Integer)
        Dim FCurrYear As Integer, FBeginYearv As Integer
        ' STARTYEAR is read directly and CURRACCYEAR through SD_Option. Both use the connection of
        ' the currently selected account.
        Dim strsql As String = " Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'"
        CurrentRowItem.ItemConn.CommandText = strsql
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Exit Function
        FBeginYearv = CInt(FormatValue(dt.Rows(0).Item(0), iDataFormat.iAutoFormat, Nothing, -1))
        FCurrYear = CInt(FormatValue(SD_Option("CURRACCYEAR"), iDataFormat.iAutoFormat, Nothing, -1))
        ' Guards against a start year that converts to zero or a negative number.
        If FBeginYearv <= 0 Then Exit Function
        ' A start year Y with current year Y+2 gives Y, Y+1 and Y+2. If the current year is below
        ' the start year, the loop does not run and an empty list is returned.
        For i As Integer = FBeginYearv To FCurrYear
            tmpYearList.Add(i)
        Next
        GetYears = tmpYearList
    End Function
    ''' <summary>
    ''' Returns the DATAVALUE of one AM_SYSPARAM parameter from the current account database, or an
    ''' empty string when no row matches.
    ''' </summary>
    Private Function SD_Option(ByVal str As String) As String
        ' The name is upper-cased to match upper(NAME), and its quotes are doubled so it can sit
        ' inside a string literal.
        CurrentRowItem.ItemConn.CommandText = "Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='" + Replace(UCase(str), "'", "''") + "'"
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Return ""
        ' If the parameter appears more than once, only the first row returned is used.
        Return dt.Rows(0).Item(0)
    End Function
    ''' <summary>
    ''' 获取期间列表
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        ' Returns Nothing when the selected year lies outside the start-to-current range.
        ' Otherwise it returns month numbers.
        GetPeriods = Nothing
        Dim FCurrYear As Integer, FStartYear As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Period As New List(Of Integer)
        FStartYear = CInt(FormatValue(SD_Option("STARTYEAR"), iDataFormat.iAutoFormat, Nothing, -1))
        FCurrYear = CInt(FormatValue(SD_Option("CURRACCYEAR"), iDataFormat.iAutoFormat, Nothing, -1))

        ' The selected year comes from CurrentRowItem.Year; the start and current years come from
        ' AM_SYSPARAM through SD_Option.
        i = CurrentRowItem.Year
        If i < FStartYear OrElse i > FCurrYear Then Exit Function

        If FStartYear = i Then  '启用年份
            ' In the start year, months begin at AcctInfo_UseMonth, which GetAccounts filled from
            ' STARTMONTH. A start month of 4 gives periods 4 through 12, which is nine periods.
            For j = CurrentRowItem.AcctInfo_UseMonth To 12
                Period.Add(j)
            Next
        Else
            ' Every later year lists all twelve months, including the current year, because only
            ' the year is checked against CURRACCYEAR.
            For j = 1 To 12
                Period.Add(j)
            Next
        End If
        Return Period
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' The SQL comes from GetDefineData, and the result is whatever TranData reports.
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        ' The result of TranData replaces the False set on the line above.
        TransferPeriod = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Month, 0))
    End Function

#End Region

#Region "账务数据转移"

    ''' <summary>
    ''' Builds one UNION ALL of five flat dimension lists. The leading literal '1' to '5' is the
    ''' type code, the same codes used in TransferProjectType and in the AcctProjTypeCode columns of
    ''' TransferAccount.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim strsql As String = ""
        ' Only the first SELECT carries aliases. UNION ALL takes its column names from the first
        ' branch, so the later branches only have to match column position.
        strsql = "Select '1'" + AppendColName("ProjTypeCode")
        ' SD_Cast turns every code into varchar(40), so numeric ids such as DEPARTMENTID and
        ' PROJECTID line up with text codes in the same column.
        strsql += vbCrLf + "," + SD_Cast("CODE") + AppendColName("ProjCode")
        strsql += vbCrLf + "," + SD_Cast("NAME") + AppendColName("ProjName")
        ' Every item is sent with no parent, at level 1, and flagged as a detail item.
        strsql += vbCrLf + ",''" + AppendColName("ProjParentCode")
        strsql += vbCrLf + " ,1" + AppendColName("ProjLevel")
        strsql += vbCrLf + " ,1" + AppendColName("ProjIsDetail")
        strsql += vbCrLf + " From L_TRADER  "
        strsql += vbCrLf + vbCrLf + " union all" + vbCrLf
        strsql += vbCrLf + " Select '2'"
        strsql += vbCrLf + "," + SD_Cast("DEPARTMENTID")
        strsql += vbCrLf + "," + SD_Cast("NAME")
        strsql += vbCrLf + ",''"
        strsql += vbCrLf + " ,1"
        strsql += vbCrLf + " ,1"
        strsql += vbCrLf + " From L_DEPARTMENT"
        strsql += vbCrLf + vbCrLf + " union all" + vbCrLf
        strsql += vbCrLf + " Select '3'"
        strsql += vbCrLf + "," + SD_Cast("CODE")
        strsql += vbCrLf + "," + SD_Cast("NAME")
        strsql += vbCrLf + ",'',1,1"
        strsql += vbCrLf + " From L_EMPLOY"
        strsql += vbCrLf + vbCrLf + " union all" + vbCrLf
        strsql += vbCrLf + " Select '4'"
        strsql += vbCrLf + "," + SD_Cast("CODE")
        strsql += vbCrLf + "," + SD_Cast("NAME")
        strsql += vbCrLf + ",'',1,1"
        strsql += vbCrLf + " From L_GOODS"
        strsql += vbCrLf + vbCrLf + " union all" + vbCrLf
        strsql += vbCrLf + " Select '5'"
        strsql += vbCrLf + "," + SD_Cast("PROJECTID")
        strsql += vbCrLf + "," + SD_Cast("NAME")
        strsql += vbCrLf + ",'',1,1"
        strsql += vbCrLf + " From AL_PROJECT"
        ' Sorts by type code, then item code. Both are strings, so codes compare as text, and '10'
        ' sorts before '9'.
        strsql += vbCrLf + vbCrLf + " Order by 1,2"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim strsql As String = ""

        ' DISTINCT over constants gives one row per source table when that table has rows, and
        ' none when it is empty. A type is therefore sent only if it has at least one item.
        strsql += vbCrLf + " SELECT distinct '1'" + AppendColName("ProjTypeCode")
        strsql += vbCrLf + ",'往来核算'" + AppendColName("ProjTypeName")
        strsql += vbCrLf + " FROM L_TRADER"
        strsql += vbCrLf + " union all "
        strsql += vbCrLf + " SELECT distinct '2','部门核算'"
        strsql += vbCrLf + " FROM L_DEPARTMENT "
        strsql += vbCrLf + " union all "
        strsql += vbCrLf + " SELECT distinct '3','人员核算'"
        strsql += vbCrLf + " FROM L_EMPLOY "
        strsql += vbCrLf + " union all "
        strsql += vbCrLf + " SELECT distinct '4','产品核算'"
        strsql += vbCrLf + " FROM L_GOODS "
        strsql += vbCrLf + " union all "
        strsql += vbCrLf + " SELECT distinct '5','项目核算'"
        strsql += vbCrLf + " FROM AL_PROJECT "
        strsql += vbCrLf + " ORDER BY 1"
        Return CurrentTransfer.TranData(strsql)
    End Function
    ''' <summary>
    ''' Wraps a column or literal expression in cast(... as varchar(40)). Longer values are cut to
    ''' 40 characters by the cast.
    ''' </summary>
    Private Function SD_Cast(ByVal sFeild As String) As String
        Return "cast(" & sFeild & " as varchar(40))"
    End Function
    Protected Overrides Function TransferAccount() As Boolean
        Dim strsql As String = ""
        ' DISTINCT collapses subject rows that are identical in every selected column.
        strsql = "SELECT distinct SUBCODE" + AppendColName("AcctCode")
        strsql += vbCrLf + ",name" + AppendColName("AcctName")
        ' The category is the first character of the subject code, so SUBCODE 1001 gives 1.
        strsql += vbCrLf + ",left(SUBCODE,1) " + AppendColName("AcctCate")
        ' Maps isdebit from 1/0 to +1/-1: 1*2-1 = 1 for a debit-side subject and 0*2-1 = -1 for a
        ' credit-side one.
        strsql += vbCrLf + ",isdebit * 2 - 1 " + AppendColName("AcctDC")
        ' Adding the five TO flags counts the attached dimensions when each flag is 0 or 1. A
        ' subject with trader and department flags set gives 2.
        strsql += vbCrLf + ",TOTRADER + TODEPARTMENT + TOEMP + TOGOODS + TOPROJECT" + AppendColName("AcctProjCount")
        ' Each flag emits its fixed type code or an empty string, so the five columns line up with
        ' codes 1 to 5 from TransferProject.
        strsql += vbCrLf + ",case when TOTRADER =1 then '1' else '' end" + AppendColName("AcctProjTypeCode1")
        strsql += vbCrLf + ",case when TODEPARTMENT =1 then '2' else '' end" + AppendColName("AcctProjTypeCode2")
        strsql += vbCrLf + ",case when TOEMP =1 then '3' else '' end" + AppendColName("AcctProjTypeCode3")
        strsql += vbCrLf + ",case when TOGOODS =1 then '4' else '' end" + AppendColName("AcctProjTypeCode4")
        strsql += vbCrLf + ",case when TOPROJECT =1 then '5' else '' end" + AppendColName("AcctProjTypeCode5")
        strsql += vbCrLf + " FROM AL_SUBJECT"
        Return CurrentTransfer.TranData(strsql)
    End Function

    ''' <summary>
    ''' Sends opening balances before BegPeriod as one UNION ALL. The first branch rolls lines up
    ''' into non-detail subjects; the second gives totals for each subject and dimension
    ''' combination.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim strsql As String = ""

        strsql = "select p.subCode" + AppendColName("AcctCode")
        ' The first branch has no dimensions, so it emits five empty varchar(40) placeholders
        ' aliased ProjCode1 to ProjCode5. The union's column names come from this branch because
        ' it is first.
        For i As Integer = 1 To 5
            strsql += vbCrLf + "," + SD_Cast("''")
            Select Case i
                Case 1
                    strsql += vbCrLf + AppendColName("ProjCode1")
                Case 2
                    strsql += vbCrLf + AppendColName("ProjCode2")
                Case 3
                    strsql += vbCrLf + AppendColName("ProjCode3")
                Case 4
                    strsql += vbCrLf + AppendColName("ProjCode4")
                Case 5
                    strsql += vbCrLf + AppendColName("ProjCode5")
            End Select
        Next
        ' The net amount is signed by the parent subject's direction. For a credit-side subject,
        ' debit 100 and credit 30 give -1*70 = -70.
        strsql += vbCrLf + ",Sum((p.isdebit*2-1)*(B.debit-B.credit))" + AppendColName("BegBal")
        ' Quantity is signed twice: TODEBIT*2-1 gives +1 on debit lines and -1 on credit lines,
        ' then the subject direction applies. NULL quantities count as 0.
        strsql += vbCrLf + ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))" + AppendColName("BegQty")
        ' The parenthesised join pairs each voucher line with its own subject S. The comma then
        ' cross-joins every AL_SUBJECT row as p, and the WHERE keeps only pairs where p's code is
        ' a prefix of S's code.
        strsql += vbCrLf + " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        strsql += vbCrLf + " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
        strsql += vbCrLf + " ,AL_SUBJECT p "
        ' credyearmonth is compared as text against a four-digit-year, two-digit-month literal
        ' built from Year and BegPeriod. TransferVoucher reads the last two characters of the same
        ' column as the period.
        strsql += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000")
        strsql += Format(CurrentRowItem.BegPeriod, "00") + "'"

        ' Only non-detail subjects act as p, so this branch gives roll-up totals; totals for each
        ' subject's own lines come from the second branch.
        strsql += vbCrLf + " and ( p.isdetail=0 "
        strsql += vbCrLf + ")"

        ' A line on subject 100201 is counted under 1002 and under 10 alike, so each non-detail
        ' ancestor level gets its own total.
        strsql += vbCrLf + " and s.subCode like p.subCode + '%'"
        strsql += vbCrLf + " Group By p.subCode"

        strsql += vbCrLf + vbCrLf + " union all" + vbCrLf
        ' The second branch sums each subject's own lines grouped by every dimension value, so one
        ' subject may appear in several rows.
        strsql += vbCrLf + " select S.subCode"
        strsql += vbCrLf + "," + SD_Cast("t.code")
        ' Department and project use their stored ids directly, while trader, employee and goods
        ' are turned into codes through the left joins.
        strsql += vbCrLf + "," + SD_Cast("b.DEPARTMENTID")
        strsql += vbCrLf + "," + SD_Cast("e.code")
        strsql += vbCrLf + "," + SD_Cast("g.code")
        strsql += vbCrLf + "," + SD_Cast("b.PROJECTID")
        strsql += vbCrLf + ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
        strsql += vbCrLf + ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"
        strsql += vbCrLf + " From AA_CRED M "
        strsql += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        strsql += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
        strsql += vbCrLf + " Left join L_TRADER T on B.TRADERID=T.TRADERID"
        strsql += vbCrLf + " Left join L_EMPLOY E on B.EMPID = E.EMPID"
        strsql += vbCrLf + " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
        strsql += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000")
        strsql += Format(CurrentRowItem.BegPeriod, "00") + "'"
        ' Grouping on the nullable dimension columns keeps lines without a dimension in their own
        ' group, with NULL codes.
        strsql += vbCrLf + " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
        ' The ORDER BY applies to the whole union and sorts by subject code.
        strsql += vbCrLf + " ORDER BY 1"
        Return CurrentTransfer.TranData(strsql)
    End Function
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strsql As String = ""

        ' One query is built per period. The first passes no second argument to TranData and
        ' later ones pass True. The method returns False as soon as a TranData call fails,
        ' otherwise True.
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' Each pass computes the same roll-up as the first branch of TransferBalance, but for
            ' the opening of period i, and tags it with i in IntPeriod.
            strsql = "select p.subCode" + AppendColName("Code")
            strsql += vbCrLf + ", " + CStr(i) + AppendColName("IntPeriod")
            strsql += vbCrLf + ",Sum((p.isdebit*2-1)*(B.debit-B.credit))" + AppendColName("BegBal")
            strsql += vbCrLf + ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))" + AppendColName("BegQty")
            ' The debit and credit sums use the same WHERE, so they cover all lines dated before
            ' period i.
            strsql += vbCrLf + " ,sum(B.debit)" + AppendColName("DebitBal")
            strsql += vbCrLf + " ,sum(B.credit)" + AppendColName("CreditBal")
            ' Quantity movements are sent as 0.
            strsql += vbCrLf + " ,0" + AppendColName("DebitQty")
            strsql += vbCrLf + " ,0" + AppendColName("CreditQty")
            strsql += vbCrLf + " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            strsql += vbCrLf + " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
            strsql += vbCrLf + " ,AL_SUBJECT p "
            strsql += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000")
            strsql += Format(i, "00") + "'"

            strsql += vbCrLf + " and ( p.isdetail=0 "
            strsql += vbCrLf + ")"

            strsql += vbCrLf + " and s.subCode like p.subCode + '%'"
            strsql += vbCrLf + " Group By p.subCode"
            If i = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(strsql) Then Return False
            Else
                If Not CurrentTransfer.TranData(strsql, True) Then Return False
            End If
        Next
        Return True
    End Function
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strsql As String = ""

        ' Each output row is one voucher line. credid goes out as Flag, so all lines of one
        ' voucher share that value.
        strsql = "SELECT m.credid" + AppendColName("Flag")
        strsql += vbCrLf + ",m.BILLDATE" + AppendColName("MakeDate")
        ' The period is the last two characters of CREDYEARMONTH, for example 07.
        strsql += vbCrLf + ",right(m.CREDYEARMONTH,2)" + AppendColName("IntPeriod")
        strsql += vbCrLf + ",L.NAME" + AppendColName("VchGroup")
        strsql += vbCrLf + ",M.CREDNO" + AppendColName("GroupNum")
        strsql += vbCrLf + ",M.ORIGINBILLNO" + AppendColName("AttachmentCount")
        strsql += vbCrLf + ",S.SUBCODE" + AppendColName("AcctCode")
        strsql += vbCrLf + "," + SD_Cast("t.code") + AppendColName("ProjCode1")
        strsql += vbCrLf + "," + SD_Cast("b.DEPARTMENTID") + AppendColName("ProjCode2")
        strsql += vbCrLf + "," + SD_Cast("e.code") + AppendColName("ProjCode3")
        strsql += vbCrLf + "," + SD_Cast("g.code") + AppendColName("ProjCode4")
        strsql += vbCrLf + "," + SD_Cast("b.PROJECTID") + AppendColName("ProjCode5")
        strsql += vbCrLf + ",B.BRIEF" + AppendColName("Summary")
        strsql += vbCrLf + ",B.debit" + AppendColName("DebitBal")
        strsql += vbCrLf + ",B.credit" + AppendColName("CreditBal")
        ' Quantity is split by side: TODEBIT 1 puts it in DebitQty, and TODEBIT 0 puts it in
        ' CreditQty. Without ISNULL, a NULL QUANTITY gives NULL in both columns.
        strsql += vbCrLf + ",B.TODEBIT * B.QUANTITY" + AppendColName("DebitQty")
        strsql += vbCrLf + ",(1 - B.TODEBIT) * B.QUANTITY" + AppendColName("CreditQty")
        strsql += vbCrLf + ",o.OPNAME" + AppendColName("MakeUser")

        strsql += vbCrLf + " From AA_CRED M  "
        strsql += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        ' The inner join keeps only lines whose SubjectID has an AL_SUBJECT row. The other lookups
        ' are left joins, so a missing type, dimension or operator row gives NULL columns.
        strsql += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID"
        strsql += vbCrLf + " Left Join AL_CREDTYPE L on M.CREDTYPEID = L.CREDTYPEID"
        strsql += vbCrLf + " Left join L_TRADER T on B.TRADERID=T.TRADERID"
        strsql += vbCrLf + " Left join L_EMPLOY E on B.EMPID = E.EMPID"
        strsql += vbCrLf + " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
        strsql += vbCrLf + " Left join M_OPERATOR o on M.WRITERID=O.OPID"

        ' Filters on BILLDATE between the dates that GetBegDate and GetEndDate build for the
        ' selected range. The balance queries filter on credyearmonth instead.
        strsql += vbCrLf + " Where m.BILLDATE between '" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) + "'"
        strsql += vbCrLf + " and '" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "'"
        ' Keeps each voucher's lines together and in item order.
        strsql += vbCrLf + " order by M.CREDID,B.itemno"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim strsql As String = ""

        strsql = "SELECT code" + AppendColName("ICCode")
        strsql += vbCrLf + ",name " + AppendColName("ICName")
        strsql += vbCrLf + " From l_GoodsType "
        strsql += vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim strsql As String = ""

        strsql = "SELECT id" + AppendColName("ICTypeCode")
        strsql += vbCrLf + ",name " + AppendColName("ICTypeName")
        strsql += vbCrLf + " From am_kind "
        strsql += vbCrLf + " where kind =104 "
        strsql += vbCrLf + " Order by 1"

        strsql = ""
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim strsql As String = ""
        ' Two table layouts are handled. When the MainVer parameter is 3, units and prices come
        ' from l_goodsunit; otherwise they come from l_goods and l_unit. Val gives 0 for
        ' non-numeric text, which takes the Else branch.
        If Val(SD_Option("MainVer")) = 3 Then
            strsql = "SELECT code" + AppendColName("ICItemCode")
            strsql += vbCrLf + ",name" + AppendColName("ICItemName")
            ' Scalar subqueries look up the category code and the kind id. A kind without a
            ' kind-104 row in am_kind gives NULL.
            strsql += vbCrLf + ",(select code from l_goodstype where gdtypeid = o.gdtypeid)" + AppendColName("ICCateCode")
            strsql += vbCrLf + ",(select id from am_kind where kind=104 and id = o.kind )" + AppendColName("ICTypeCode")
            strsql += vbCrLf + ",specs" + AppendColName("ICItemModel")
            strsql += vbCrLf + ",u.unitname" + AppendColName("ICItemUnit")
            strsql += vbCrLf + ",0" + AppendColName("PlanPrice")
            strsql += vbCrLf + ",u.sprice" + AppendColName("SalePrice")
            strsql += vbCrLf + ",u.pprice" + AppendColName("BuyPrice")
            ' Maps costtype to PriceFlag as 1→3, 2→6, 3→2 and 4→4. Any other value, NULL included,
            ' gives 2.
            strsql += vbCrLf + ",case when costtype=1 then 3"
            strsql += vbCrLf + " when costtype=2 then 6"
            strsql += vbCrLf + " when costtype=3 then 2"
            strsql += vbCrLf + " when costtype=4 then 4"
            strsql += vbCrLf + " else 2 end" + AppendColName("PriceFlag")

            strsql += vbCrLf + " FROM l_goods o"
            ' Only unit rows with unittype 0 are joined. Goods without one are dropped, and goods
            ' with several would be repeated.
            strsql += vbCrLf + " inner join l_goodsunit u on u.goodsid=o.goodsid and u.unittype=0 "
        Else
            strsql = "SELECT code" + AppendColName("ICItemCode")
            strsql += vbCrLf + ",o.name" + AppendColName("ICItemName")
            strsql += vbCrLf + ",(select code from l_goodstype where gdtypeid = o.gdtypeid)" + AppendColName("ICCateCode")
            strsql += vbCrLf + ",(select id from am_kind where kind=104 and id = o.kind )" + AppendColName("ICTypeCode")
            strsql += vbCrLf + ",specs" + AppendColName("ICItemModel")
            strsql += vbCrLf + ",u.name" + AppendColName("ICItemUnit")
            strsql += vbCrLf + ",0" + AppendColName("PlanPrice")
            strsql += vbCrLf + ",o.sprice" + AppendColName("SalePrice")
            strsql += vbCrLf + ",o.pprice" + AppendColName("BuyPrice")
            strsql += vbCrLf + ",case when costtype=1 then 3"
            strsql += vbCrLf + " when costtype=2 then 6"
            strsql += vbCrLf + " when costtype=3 then 2"
            strsql += vbCrLf + " when costtype=4 then 4"
            strsql += vbCrLf + " else 2 end" + AppendColName("PriceFlag")

            strsql += vbCrLf + " FROM l_goods o"
            ' The inner join on unitid drops goods that have no matching l_unit row.
            strsql += vbCrLf + " inner join l_unit u on u.unitid=o.unitid "

        End If

        ' The sort is appended to whichever branch was built and orders the items by code.
        strsql += vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim strsql As String = ""

        strsql = "SELECT STOREID" + AppendColName("ICStockCode")
        strsql += vbCrLf + ",name " + AppendColName("ICStockName")
        strsql += vbCrLf + "FROM l_STORE  " + " Order by 1 "
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim strsql As String = ""
        strsql = "Select billtype" + AppendColName("ICBussCode")
        ' The name comes from l_billtype. When no name exists, a label is built from the number,
        ' so billtype 12 gives 单据类型(12).
        strsql += vbCrLf + ",isnull((select name from l_billtype where id=b.billtype), '单据类型('+ convert(varchar(10),billtype)+')')" + AppendColName("ICBussName")
        ' ioflag 1 maps to 0, -1 maps to 1, and anything else maps to 2.
        strsql += vbCrLf + ",case when ioflag=1 then 0 when ioflag=-1 then 1 else 2 end" + AppendColName("ICBussTypeFlag")
        strsql += vbCrLf + " from aa_billflow b"
        ' Grouping by billtype and ioflag gives one row per pair, so a bill type used with two
        ' ioflag values appears twice.
        strsql += vbCrLf + " group by billtype,ioflag"
        strsql += vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim strsql As String = ""
        ' Rows sharing posmonth and goodsid are summed together, and the goods id is turned into
        ' its code by subquery.
        strsql = "SELECT posmonth" + AppendColName("ICBalPeriod")
        strsql += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")
        strsql += vbCrLf + ",SUM(bQty)" + AppendColName("ICBegQty")
        strsql += vbCrLf + ",SUM(bamount)" + AppendColName("ICBegBal")
        ' Cumulative and difference columns are all sent as 0.
        strsql += vbCrLf + ",0" + AppendColName("ICSumRecQty")
        strsql += vbCrLf + ",0" + AppendColName("ICSumRecBal")
        strsql += vbCrLf + ",0" + AppendColName("ICSumSendQty")
        strsql += vbCrLf + ",0" + AppendColName("ICSumSendBal")
        strsql += vbCrLf + ",SUM(inqty)" + AppendColName("ICRecQty")
        strsql += vbCrLf + ",SUM(inamount)" + AppendColName("ICRecBal")
        strsql += vbCrLf + ",SUM(outqty)" + AppendColName("ICSendQty")
        strsql += vbCrLf + ",SUM(outamount) " + AppendColName("ICSendBal")
        strsql += vbCrLf + ",SUM(eqty)" + AppendColName("ICEndQty")
        strsql += vbCrLf + ",SUM(eamount)" + AppendColName("ICEndBal")
        strsql += vbCrLf + ",0" + AppendColName("ICBegDiff")
        strsql += vbCrLf + ",0" + AppendColName("ICSumRecDiff")
        strsql += vbCrLf + ",0" + AppendColName("ICSumSendDiff")
        strsql += vbCrLf + ",0" + AppendColName("ICRecDiff")
        strsql += vbCrLf + ",0" + AppendColName("ICSendDiff")
        strsql += vbCrLf + ",0 " + AppendColName("ICEndDiff")

        strsql += vbCrLf + " FROM aa_storebalance b"
        ' Year and periods are spliced in as plain numbers, so periods 1 to 3 give "posmonth
        ' Between 1 and 3". BETWEEN includes both ends.
        strsql += vbCrLf + " WHERE posyear = " + CStr(CurrentRowItem.Year)
        strsql += vbCrLf + " and posmonth Between " + CStr(CurrentRowItem.BegPeriod)
        strsql += " and " + CStr(CurrentRowItem.EndPeriod)
        strsql += vbCrLf + " GROUP BY posmonth,goodsid "
        strsql += vbCrLf + " ORDER BY 1,2 "
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim strsql As String = ""
        strsql = "SELECT null" + AppendColName("ICListID")
        strsql += vbCrLf + ",billtype" + AppendColName("ICTypeCode")
        strsql += vbCrLf + ",billcode" + AppendColName("ICListNo")
        strsql += vbCrLf + ",billdate" + AppendColName("ICListDate")
        ' Store and bill type ids are sent unchanged as codes. Only the goods id is translated to
        ' its code.
        strsql += vbCrLf + ",b.storeid" + AppendColName("ICStockCode")

        strsql += vbCrLf + ",''" + AppendColName("ICSendStockCode")
        strsql += vbCrLf + ",''" + AppendColName("ICCustomName")
        strsql += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")

        strsql += vbCrLf + ",price" + AppendColName("ICPrice")
        strsql += vbCrLf + ",quantity" + AppendColName("ICQty")
        strsql += vbCrLf + ",amount" + AppendColName("ICAmount")
        strsql += vbCrLf + ",0" + AppendColName("ICPlanPrice")
        strsql += vbCrLf + ",0" + AppendColName("ICPlanAmount")
        strsql += vbCrLf + ",''" + AppendColName("ICSummary")
        strsql += vbCrLf + ",''" + AppendColName("ICMaker")
        strsql += vbCrLf + " FROM aa_billflow b"
        ' Both bounds are wrapped in convert(datetime, ...) so the range compares as dates, with
        ' both ends included.
        strsql += vbCrLf + " where billdate between convert(datetime,'" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0)
        strsql += "') and convert(datetime,'" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "')"
        strsql += vbCrLf + " Order by billdate,billtype,billid,itemno"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strsql As String = ""
        strsql = "SELECT m.billid" + AppendColName("ICBuyID")
        strsql += vbCrLf + ",m.billdate" + AppendColName("ICBuyDate")
        ' The category joins two am_kind names: kind 6 by billkind, then kind 14 by notetype in
        ' parentheses. With SQL Server's default NULL concatenation, a missing name for either
        ' part makes the whole category NULL.
        strsql += vbCrLf + ",(select name from am_kind where kind=6 and id= m.billkind) "
        strsql += vbCrLf + " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " + AppendColName("ICBuyCate")
        strsql += vbCrLf + ",m.billcode" + AppendColName("ICListNO")
        strsql += vbCrLf + ",m.noteno" + AppendColName("ICInvoice")
        strsql += vbCrLf + ",(select name from l_trader where traderid= m.traderid)" + AppendColName("ICCustomer")
        ' Currency and exchange rate are fixed literals.
        strsql += vbCrLf + ",'RMB'" + AppendColName("ICCurrency")
        strsql += vbCrLf + ",1" + AppendColName("ICExchangeRate")
        strsql += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")
        strsql += vbCrLf + ",b.quantity " + AppendColName("ICQty")
        ' The unit is looked up through the goods' unitid, not taken from the detail line.
        strsql += vbCrLf + ",(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" + AppendColName("ICUnit")
        ' The price is grossed up by the tax percentage. A NULL taxrate counts as 0 here.
        strsql += vbCrLf + ",(b.price*(1+isnull(b.taxrate,0)/100))" + AppendColName("ICPrice")
        strsql += vbCrLf + ",b.amount" + AppendColName("ICAmount")
        ' Every line is flagged as tax-included.
        strsql += vbCrLf + ",1" + AppendColName("ICHasTax")
        ' The percentage is turned into a fraction. Without ISNULL here, a NULL taxrate gives
        ' NULL.
        strsql += vbCrLf + ",b.taxrate/100" + AppendColName("ICTaxRate")
        strsql += vbCrLf + ",b.taxamt" + AppendColName("ICTaxAmount")
        strsql += vbCrLf + ",m.remark " + AppendColName("ICMemo")
        strsql += vbCrLf + ",null" + AppendColName("ICBefListNO")
        strsql += vbCrLf + ",(select opname from m_operator where opid=m.opid)" + AppendColName("ICMaker")
        strsql += vbCrLf + " FROM p_purchase m"
        strsql += vbCrLf + " Inner join p_purchasedetail b on m.billid=b.billid"
        strsql += vbCrLf + " where m.billdate between convert(datetime,'" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0)
        strsql += "') and convert(datetime,'" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "')"
        strsql += vbCrLf + " Order by m.billdate, m.billid,b.itemno"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strsql As String = ""
        ' Uses the same column layout as TransferIC_Buy but reads s_sale and s_saledetail.
        ' Changing columns in one means changing the other to match.
        strsql = "SELECT m.billid" + AppendColName("ICSaleID")
        strsql += vbCrLf + ",m.billdate" + AppendColName("ICSaleDate")
        strsql += vbCrLf + ",(select name from am_kind where kind=6 and id= m.billkind) "
        strsql += vbCrLf + " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " + AppendColName("ICSaleCate")
        strsql += vbCrLf + ",m.billcode" + AppendColName("ICListNO")
        strsql += vbCrLf + ",m.noteno" + AppendColName("ICInvoice")
        strsql += vbCrLf + ",(select name from l_trader where traderid= m.traderid)" + AppendColName("ICCustomer")

        strsql += vbCrLf + ",'RMB'" + AppendColName("ICCurrency")
        strsql += vbCrLf + ",1" + AppendColName("ICExchangeRate")
        strsql += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")
        strsql += vbCrLf + ",b.quantity " + AppendColName("ICQty")
        strsql += vbCrLf + ",(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" + AppendColName("ICUnit")
        strsql += vbCrLf + ",(b.price*(1+isnull(b.taxrate,0)/100))" + AppendColName("ICPrice")
        strsql += vbCrLf + ",b.amount" + AppendColName("ICAmount")
        strsql += vbCrLf + ",1" + AppendColName("ICHasTax")
        strsql += vbCrLf + ",b.taxrate/100" + AppendColName("ICTaxRate")
        strsql += vbCrLf + ",b.taxamt" + AppendColName("ICTaxAmount")
        strsql += vbCrLf + ",m.remark " + AppendColName("ICMemo")
        strsql += vbCrLf + ",null" + AppendColName("ICBefListNO")
        strsql += vbCrLf + ",(select opname from m_operator where opid=m.opid)" + AppendColName("ICMaker")
        strsql += vbCrLf + " FROM s_sale m"
        strsql += vbCrLf + " Inner join s_saledetail b on m.billid=b.billid"
        strsql += vbCrLf + " where m.billdate between convert(datetime,'" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0)
        strsql += "') and convert(datetime,'" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "')"
        strsql += vbCrLf + " Order by m.billdate, m.billid,b.itemno"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim strsql As String = ""
        '暂不支持数据转移
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strsql As String = ""

        ' All categories are sent flat: level 1, no parent, detail flag set.
        strsql = "select lcode" + AppendColName("FACode")
        strsql += vbCrLf + ",name" + AppendColName("FAName")
        strsql += vbCrLf + ",''" + AppendColName("FAParent")
        strsql += vbCrLf + ",1" + AppendColName("FALevel")
        strsql += vbCrLf + ",1" + AppendColName("FAIsDetail")
        strsql += vbCrLf + " from al_fatype "
        strsql += vbCrLf + " order by 1"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strsql As String = ""

        strsql = "select b.lcode" + AppendColName("FACate")
        strsql += vbCrLf + ",a.cardcode" + AppendColName("FACardNO")
        strsql += vbCrLf + ",a.assetcode" + AppendColName("FACode")
        strsql += vbCrLf + ",a.name" + AppendColName("FAName")
        strsql += vbCrLf + ",a.specific" + AppendColName("FAModel")
        strsql += vbCrLf + ",a.unit" + AppendColName("FAUnit")
        strsql += vbCrLf + ",a.quantity" + AppendColName("FAQty")
        strsql += vbCrLf + ",a.useddate" + AppendColName("FADate")
        ' Assets without a known depreciation method get a fixed placeholder text.
        strsql += vbCrLf + ",IsNull(c.name,'未知的折旧方法')" + AppendColName("FADeprMethod")
        strsql += vbCrLf + ",a.planusemonth" + AppendColName("FAYear")
        strsql += vbCrLf + ",a.rawamt" + AppendColName("FAOrgValue")
        ' Accumulated depreciation is read for the selected year and EndPeriod only. Assets
        ' without such a row give NULL. A scalar subquery may return only one value, so at most
        ' one aa_msfasset row per asset, year and month is expected.
        strsql += vbCrLf + ",(select  e.bmdpramt from aa_msfasset e"
        strsql += vbCrLf + " where a.fixedassetid=e.fixedassetid"
        strsql &= vbCrLf & " and e.nyear =" & CurrentRowItem.Year & " "
        strsql &= vbCrLf & " and e.nmonth=" & CurrentRowItem.EndPeriod & ")"
        strsql += AppendColName("FASumDepr")
        ' remainrate is a percentage and is turned into a fraction.
        strsql += vbCrLf + ",a.remainrate/100 " + AppendColName("FARate")
        strsql += vbCrLf + " from af_fixedasset a "
        ' Left joins keep assets whose type or method row is missing.
        strsql += vbCrLf + " left join al_fatype b on a.fatypeid=b.fatypeid"
        strsql += vbCrLf + " left join al_fadeprmethod c on a.deprmethodid=c.deprmethodid"
        ' Sorts by category code, then card number.
        strsql += vbCrLf + " order by 1,2"
        Return CurrentTransfer.TranData(strsql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim strsql As String = ""

        ' Gives one row per asset and month from aa_msfasset within the selected year and period
        ' range.
        strsql = "select a.nmonth" + AppendColName("FAPeriod")
        strsql += vbCrLf + ",''" + AppendColName("FADate")
        strsql += vbCrLf + ",b.cardcode" + AppendColName("FACardNo")
        strsql += vbCrLf + ",a.bmsrcamt" + AppendColName("FABegOrgValue")
        strsql += vbCrLf + ",a.deprrate" + AppendColName("FACurRate")
        strsql += vbCrLf + ",a.tmincdpramt" + AppendColName("FACurDepr")
        strsql += vbCrLf + ",''" + AppendColName("FAGroup")
        strsql += vbCrLf + ",''" + AppendColName("FAGroupNum")
        strsql += vbCrLf + " from aa_msfasset a"
        ' The left join keeps depreciation rows whose asset row is missing, giving a NULL card
        ' number.
        strsql += vbCrLf + " left join af_fixedasset b on a.fixedassetid=b.fixedassetid"
        strsql &= vbCrLf & " Where a.nyear = " & CurrentRowItem.Year
        strsql &= vbCrLf & " and a.nmonth between " & CurrentRowItem.BegPeriod
        strsql &= " and " & CurrentRowItem.EndPeriod
        strsql += vbCrLf + " order by 1,2"
        Return CurrentTransfer.TranData(strsql)
    End Function

#End Region
End Class
