' Collects general-ledger data from SQL Server databases and hands it to a transfer object as SQL
' queries. GetAccounts starts the chain: it lists databases through the master connection, finds
' the owner of the A0Orgn table in each database, and turns every organisation row with
' IsInCorp='1' into a row item that carries its own connection and the database name. Later calls
' (GetYears, GetPeriods and the Transfer* overrides) read the current row item: Code is used as
' OrgnID, ExpPara("DBname") as the table prefix, and Year, BegYear, BegPeriod and EndPeriod as
' filters. Each of these builds one SQL string and passes it to CurrentTransfer.TranData.
' CurrentMainConfig.MainConn is shared state that OnLoadDB and every OnLoadAcct call overwrite, so
' afterwards it points at the last database that was loaded.
Imports Core
''' <summary>
''' Overrides the Std.LibFinCollect hooks to read ledger tables named A0Orgn and A2*. Transfer
''' queries label their output columns through AppendColName so that CurrentTransfer receives fixed
''' target names.
''' </summary>
Public Class LCStdSQL
    Inherits Std.LibFinCollect

	''' <summary>
	''' Fixes the provider type and registers Std.Checker entries in GLChecker. Each entry pairs a
	''' LibCollect category (account, balance, period, project, project type, voucher) with a table
	''' name that the queries below read for that category.
	''' </summary>
	Protected Overrides Sub Initial()
		' GetAccounts passes this value to CreateProvider for every per-organisation connection,
		' so each row item's ItemConn is a SQL Server provider.
		Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLSERVER
		'账务
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.AcctGroup, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.AcctGroup, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.AcctGroup, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.BalanceGroup, "A2SYFZYE"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.BalanceGroup, "A0Orgn"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.BalanceGroup, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.BalanceGroup, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.BalanceGroup, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.CorpPeriod, "A2CorpPeriod"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.ProjectGroup, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.ProjectGroup, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.ProjectGroup, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.ProjectGroup, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.ProjectTypes, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.ProjectTypes, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2VchEntry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2Vch"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2VchSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2AsstEntry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(LibCollect.iCateType.VoucherGroup, "A2FiscalYear"))

    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per organisation across all databases: an outer loop over databases
    ''' from OnLoadDB and an inner loop over organisations from OnLoadAcct. It returns Nothing when
    ''' no database is listed; otherwise it returns a list, which is empty if no database yields
    ''' organisations.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim _rst As List(Of Std.FinRowItem) = Nothing

        Dim _dic As New List(Of Std.FinRowItem)
        Dim _tmp As Std.FinRowItem
        Dim _AcctTable As New DataTable

        Dim __dta As New DataTable
        __dta = OnLoadDB()
        ' An empty or missing database list ends the function with its default return value,
        ' Nothing.
        If Common.CheckEmpty(__dta) Then Exit Function
        For i As Integer = 0 To __dta.Rows.Count - 1
            ' Rows with a blank database name are skipped before any connection is opened for
            ' them.
            If __dta.Rows(i)(0) = "" Then Continue For
            _AcctTable = New DataTable
            ' OnLoadAcct also repoints CurrentMainConfig.MainConn at this database as a side
            ' effect.
            _AcctTable = OnLoadAcct(__dta.Rows(i)(0))
            If Common.CheckEmpty(_AcctTable) Then Continue For
            For j As Integer = 0 To _AcctTable.Rows.Count - 1
                _tmp = New Std.FinRowItem
                ' Columns are read by position from the OnLoadAcct query: 0 = orgnid goes to Code,
                ' 1 = orgnno goes to Name, 2 = orgnname goes to CompanyName.
                _tmp.Code = Common.FormatValue(_AcctTable.Rows(j)(0), Core.Enums.iDataFormat.ObjectStr)
                _tmp.Name = Common.FormatValue(_AcctTable.Rows(j)(1), Core.Enums.iDataFormat.ObjectStr)
                _tmp.CompanyName = Common.FormatValue(_AcctTable.Rows(j)(2), Core.Enums.iDataFormat.ObjectStr)
                ' The database name stored here is used later as the owner prefix in every
                ' fn_TBName call made for this row item.
                _tmp.ExpPara.Add("DBname", __dta.Rows(i)(0))
                ' Every organisation gets its own provider on its database, so later queries run
                ' through CurrentRowItem.ItemConn rather than MainConn.
                _tmp.ItemConn = Core.ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, _
                                                         __dta.Rows(i)(0), _
                                                         CurrentMainConfig.ConnectParamter.Server, _
                                                         CurrentMainConfig.ConnectParamter.User, _
                                                         CurrentMainConfig.ConnectParamter.Password)
                _dic.Add(_tmp)
            Next
        Next

        _rst = _dic
        Return _rst
    End Function
    ''' <summary>
    ''' Points MainConn at the master database and returns the table of databases that
    ''' Core.SQLOperator.GetDataBases reports when given "A0Orgn".
    ''' </summary>
    Private Function OnLoadDB() As DataTable
        Dim _rst As New DataTable
        ' With no server configured, an empty table comes back and GetAccounts stops at its
        ' CheckEmpty test.
        If CurrentMainConfig.ConnectParamter.Server = "" Then Return _rst

        ' The provider type is read from the existing MainConn, so MainConn must already be set
        ' before this runs.
        CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(CurrentMainConfig.MainConn.ProviderType, _
                                                                "master", _
                                                                CurrentMainConfig.ConnectParamter.Server, _
                                                                CurrentMainConfig.ConnectParamter.User, _
                                                                CurrentMainConfig.ConnectParamter.Password)
        _rst = Core.SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "A0Orgn")
        Return _rst
    End Function


    ''' <summary>
    ''' Builds a qualified table name as owner.table, optionally with a zero-padded year suffix and
    ''' an alias. For example, ("dbo", " A2Acct ", 2015, "aa") gives "dbo.A2Acct2015 aa", and a year
    ''' of 5 would add "0005". Only the table name is trimmed; the owner is used as given.
    ''' </summary>
    Private Function fn_TBName(ByVal m_sOwner As String, ByVal sTableName As String, Optional ByVal iYear As Int64 = 0, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = m_sOwner & "." & sTableName
        ' A year of 0, the default, adds no suffix. All callers in this class leave it at 0.
        If iYear <> 0 Then fn_TBName = fn_TBName & Format(iYear, "0000")
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    ''' <summary>
    ''' Opens MainConn on the given database, determines the owner of A0Orgn, and returns the
    ''' organisations flagged IsInCorp='1', ordered by orgnid.
    ''' </summary>
    Function OnLoadAcct(ByVal mDBName As String) As DataTable
        Dim _rst As DataTable = Nothing
        Dim m_sSQL As String
        Dim _owner As String
        CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(CurrentMainConfig.MainConn.ProviderType, _
                                                                mDBName, _
                                                                CurrentMainConfig.ConnectParamter.Server, _
                                                                CurrentMainConfig.ConnectParamter.User, _
                                                                CurrentMainConfig.ConnectParamter.Password)

        ' On SQL Server the owner is looked up from the system catalog: the user that owns a user
        ' table ('U') named A0ORGN, with the name compared in upper case.
        If CurrentMainConfig.MainConn.ProviderType = DataProvider.DbCate.SQLSERVER Then
            m_sSQL = "select u.name "
            m_sSQL &= " from sysusers u "
            m_sSQL &= " inner join sysobjects o on u.uid=o.uid"
            m_sSQL &= " where upper(o.name) = 'A0ORGN' "
            m_sSQL &= " and o.type ='U'"
            CurrentMainConfig.MainConn.CommandText = m_sSQL


            _owner = CurrentMainConfig.MainConn.GetValue
        Else
            ' For other providers the database name itself is used as the owner prefix.
            _owner = mDBName
        End If


        m_sSQL = "Select orgnid"
        m_sSQL &= " ,orgnno "
        m_sSQL &= " ,orgnname "
        m_sSQL &= " from " & fn_TBName(_owner, "A0Orgn")
        ' Only organisations with IsInCorp = '1' become row items; the column order orgnid,
        ' orgnno, orgnname is the one GetAccounts relies on.
        m_sSQL &= " WHERE IsInCorp = '1'"
        m_sSQL &= " order by 1"
        CurrentMainConfig.MainConn.CommandText = m_sSQL
        _rst = CurrentMainConfig.MainConn.GetDataTable
        Return _rst
    End Function
    ''' <summary>
    ''' Returns an empty string; each row item gets its company name from orgnname in GetAccounts.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' Returns every year from the smallest to the largest FiscalYear in A2FiscalYear. It returns
    ''' Nothing when the table gives no row, when either bound is NULL, or when the minimum exceeds
    ''' the maximum.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim _rst As List(Of Integer) = Nothing

        Dim m_sSQL As String
        Dim begYear, endYear As Integer

        m_sSQL = "Select distinct min(FiscalYear),max(FiscalYear)"
        ' The prefix is the database name stored on the row item, not the owner that OnLoadAcct
        ' looked up.
        m_sSQL &= " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear")

        m_sSQL &= " order by 1"
        CurrentRowItem.ItemConn.CommandText = m_sSQL
        Dim mReader As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(mReader) Then Exit Function
        ' MIN and MAX over an empty table still return one row, with both columns NULL, and that
        ' case is caught here.
        If IsDBNull(mReader.Rows(0)(0)) OrElse IsDBNull(mReader.Rows(0)(1)) Then Exit Function

        begYear = mReader.Rows(0)(0)
        endYear = mReader.Rows(0)(1)
        If begYear > endYear Then
            Exit Function
        End If
        Dim _dic As New List(Of Integer)
        ' For example, a minimum of 2013 and a maximum of 2015 give the list 2013, 2014, 2015.
        For t As Integer = begYear To endYear
            _dic.Add(t)
        Next
        _rst = _dic

        Return _rst
    End Function

    ''' <summary>
    ''' Lists the distinct CorpPeriod values, in ascending order, for periods whose StartDate falls
    ''' in BegYear. It returns Nothing when there are none.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim _rst As List(Of Integer) = Nothing

        Dim m_sSQL As String
        Dim __dt As DataTable = Nothing
        Dim _dic As New List(Of Integer)

        m_sSQL = "Select distinct CorpPeriod "
        m_sSQL &= " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2CorpPeriod")
        ' Filters on BegYear, while TransferPeriod filters on Year.
        m_sSQL &= " Where year(StartDate)='" & CurrentRowItem.BegYear & "'"
        m_sSQL &= " order by 1"
        CurrentRowItem.ItemConn.CommandText = m_sSQL

        __dt = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(__dt) Then Exit Function

        For i As Integer = 0 To __dt.Rows.Count - 1
            _dic.Add(__dt.Rows(i)(0))
        Next

        _rst = _dic
        Return _rst
    End Function

    ''' <summary>
    ''' Passes the base class's GetDefineData result straight to the transfer object.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean

        Return CurrentTransfer.TranData(MyBase.GetDefineData)
    End Function
    ''' <summary>
    ''' Sends each period of the current Year with its number and start and end dates, ordered by
    ''' period number.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim m_bln As Boolean = False
        Dim m_sSQL As String
        m_sSQL = "SELECT CorpPeriod" & AppendColName("IntPeriod")
        m_sSQL &= ",StartDate" & AppendColName("StartPeriod")
        m_sSQL &= ",EndDate" & AppendColName("EndPeriod")
        m_sSQL &= " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2CorpPeriod")
        m_sSQL &= " Where year(StartDate)='" & CurrentRowItem.Year & "'"
        m_sSQL &= " Order by CorpPeriod "
        m_bln = CurrentTransfer.TranData(m_sSQL)
        Return m_bln
    End Function

    ''' <summary>
    ''' Sends the auxiliary items of the current fiscal year for this organisation, together with
    ''' the items whose OrgnID is 'public'. Each item carries its sort number as the type code and
    ''' its parent's item number.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim m_sSQL As String = ""
        m_sSQL = "select aa.AsstSortNO " & AppendColName("ProjTypeCode")
        m_sSQL &= ",ai.AsstItemNO" & AppendColName("ProjCode")
        m_sSQL &= ",ai.AsstItemName" & AppendColName("ProjName")
        ' The parent code comes from the aai self-join. It is NULL for top-level items, whose pid
        ' matches no item in the same organisation and fiscal year.
        m_sSQL &= ",aai.AsstItemNO" & AppendColName("ProjParentCode")
        m_sSQL &= ",ai.NOLevel" & AppendColName("ProjLevel")
        m_sSQL &= ",ai.IsLowest" & AppendColName("ProjIsDetail")
        m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " ai"
        m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa on aa.AsstSortID =ai.AsstSortID"
        m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " aai on aai.AsstItemID =ai.pid and aai.OrgnID =ai.OrgnID and aai.FiscalYearID =ai.FiscalYearID"
        m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on ai.FiscalYearID=f.FiscalYearID"
        m_sSQL &= " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        ' Single quotes in the organisation code are doubled so that the value stays inside the
        ' SQL string literal.
        m_sSQL &= " and ai.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
		' SQL Server takes column names from the first branch of a UNION, so this branch needs no
		' AppendColName, only the same column count and order. UNION also drops rows that appear
		' in both branches.
		m_sSQL &= " union "
		m_sSQL &= " select aa.AsstSortNO "
		m_sSQL &= ",ai.AsstItemNO"
		m_sSQL &= ",ai.AsstItemName"
		m_sSQL &= ",aai.AsstItemNO"
		m_sSQL &= ",ai.NOLevel"
		m_sSQL &= ",ai.IsLowest"
		m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " ai"
		m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa on aa.AsstSortID =ai.AsstSortID"
		m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " aai on aai.AsstItemID =ai.pid and aai.OrgnID =ai.OrgnID and aai.FiscalYearID =ai.FiscalYearID"
		m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on ai.FiscalYearID=f.FiscalYearID"
		m_sSQL &= " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
		m_sSQL &= " and ai.OrgnID ='public'"
        m_sSQL &= " ORDER BY 1,2"
        Return CurrentTransfer.TranData(m_sSQL)
    End Function


    ''' <summary>
    ''' Sends the auxiliary sorts (project types) of the current fiscal year for this organisation
    ''' and for 'public', ordered by sort number.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim m_sSQL As String = ""
        m_sSQL = "select aa.AsstSortNO " & AppendColName("ProjTypeCode")
        m_sSQL &= ",aa.AsstSortName  " & AppendColName("ProjTypeName")
        m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa"
        m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        m_sSQL &= " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        m_sSQL &= " and aa.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
		m_sSQL &= " union "
		m_sSQL &= " select aa.AsstSortNO "
		m_sSQL &= ",aa.AsstSortName  "
		m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa"
		m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
		m_sSQL &= " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
		m_sSQL &= " and aa.OrgnID ='public'"
        m_sSQL &= " Order by 1"

        Return CurrentTransfer.TranData(m_sSQL)
    End Function
    ''' <summary>
    ''' Sends the chart of accounts for the current fiscal year and organisation. For each account
    ''' it sends the code, the name, a category, a sign and 20 project-type slots.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim m_sSQL As String = ""
        m_sSQL = "select aa.AcctNO " & AppendColName("AcctCode")
        m_sSQL &= ",aa.AcctName" & AppendColName("AcctName")
        ' The category is the first character of the account number, so an account 1001 gets
        ' category '1'.
        m_sSQL &= ",left(aa.AcctNO,1)" & AppendColName("AcctCate")
        ' Accounts whose Direction is '借' get 1; any other value, including NULL, gets -1.
        m_sSQL &= ",case  when aa.Direction ='借' then 1 else -1 end" & AppendColName("AcctDC")
        m_sSQL &= ",("

        ' Casts AsstSort1 to AsstSort20 to int and adds them up. The sum is then divided by 2
        ' using integer division on SQL Server.
        For i As Integer = 1 To 20
            If i <> 1 Then m_sSQL = m_sSQL & "+"
            m_sSQL = m_sSQL & " cast(aaa.AsstSort" & i & " as int)"
        Next
        ' For example, if only AsstSort1 and AsstSort3 hold 2, the sum is 4 and AcctProjCount is
        ' 2. A single 1 would give 0.
        m_sSQL &= ")/2" & AppendColName("AcctProjCount")

        For i As Integer = 1 To 20
            ' Slot i gets i as two digits when AsstSort i is not '0'; otherwise it gets an empty
            ' string. For example, i = 3 gives '03'.
            m_sSQL &= ",case when aaa.AsstSort" & i & " <>'0' then '" & i.ToString("00") & "' else '' end"
            ' The template holds a single "1", so replacing it yields AcctProjTypeCode1 through
            ' AcctProjTypeCode20; for i = 12 the name is AcctProjTypeCode12.
            m_sSQL &= AppendColName("AcctProjTypeCode1".Replace("1", i))
        Next

        m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " aa"
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        m_sSQL &= " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        m_sSQL &= " and aaa.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
		m_sSQL &= " order by 1"
        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    ''' <summary>
    ''' Sends opening balances for the first period of the current year. One branch gives
    ''' per-project balances from A2SYFZYE; a UNION branch gives account-level balances from
    ''' A2SYKMYE. Both keep only nonzero opening amounts.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim m_sSQL As String = ""
        m_sSQL = "Select fz.ZWFZYE_KMBH " & AppendColName("AcctCode")
        For i As Integer = 1 To 20
            ' The 20 project-code columns map ZWFZYE_XMBH1 to ZWFZYE_XMBH20 onto ProjCode1 to
            ' ProjCode20.
            m_sSQL &= ",fz.ZWFZYE_XMBH" & i & ""
            m_sSQL &= AppendColName("ProjCode1".Replace("1", i))
        Next
        ' The opening amount is multiplied by the account's sign. When the mm subquery has no
        ' matching account, Direction is NULL and the factor is -1.
        m_sSQL &= ",fz.ZWFZYE_NCYE*(case  when mm.Direction ='借' then 1 else -1 end)" & AppendColName("BegBal")
        m_sSQL &= ",0" & AppendColName("BegQty")
        ' A2SYFZYE is read without the owner prefix that every other table here gets.
        m_sSQL &= " from A2SYFZYE fz"
        m_sSQL &= " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A0Orgn") & " ao on ao.OrgnNO  =fz.ZWFZYE_DWBH"
        m_sSQL &= " left join (select aa.AcctNo,aa.Direction"
        m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " aa"
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        m_sSQL &= " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        m_sSQL &= " and aaa.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
        m_sSQL &= " ) mm on mm.AcctNo=fz.ZWFZYE_KMBH"
        m_sSQL &= " where  fz.ZWFZYE_KJND ='" & CurrentRowItem.Year & "'"
        m_sSQL &= " and fz.ZWfzYE_KJQJ='01'"
        ' The organisation is matched through OrgnNO = ZWFZYE_DWBH. This condition on ao also
        ' removes rows that the left join left without an organisation.
        m_sSQL &= " and ao.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
        m_sSQL &= " and fz.ZWFZYE_NCYE<>0"
        ' The second branch fills the 20 project columns with empty strings, so its column count
        ' matches the first branch.
        m_sSQL &= " Union"
        m_sSQL &= " select SK.ZWKMYE_KMBH"
        For i As Integer = 1 To 20
            m_sSQL &= ",''"
        Next
        m_sSQL &= ",SK.ZWKMYE_NCYE*(case  when MM.Direction ='借' then 1 else -1 end)"
        m_sSQL &= ",0"

        m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2SYKMYE") & " sk"
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A0Orgn") & " ao on ao.OrgnNO  =sk.ZWKMYE_DWBH"
        m_sSQL &= " left join (select aa.AcctNo,aa.Direction"
        m_sSQL &= " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " aa"
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        m_sSQL &= " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        m_sSQL &= " and aaa.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
        m_sSQL &= " ) mm on mm.AcctNo=sk.ZWKMYE_KMBH"
        m_sSQL &= " where  SK.ZWKMYE_KJND ='" & CurrentRowItem.Year & "'"
        m_sSQL &= " and sk.ZWKMYE_KJQJ='01'"
        m_sSQL &= " and ao.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
        m_sSQL &= " and SK.ZWKMYE_NCYE<>0"
        m_sSQL &= " Order By 1"

        ' Extends "Order By 1" to "Order By 1,2,...,21". In VB, + binds tighter than &, so i = 1
        ' appends ",2" and i = 20 appends ",21". Rows are therefore sorted by account code and
        ' then by each project code.
        For i As Integer = 1 To 20
            m_sSQL &= "," & i + 1
        Next
		Return CurrentTransfer.TranData(m_sSQL)

	End Function


	Protected Overrides Function TransferBalanceFull() As Boolean
		Dim m_sSQL As String = ""

		Return CurrentTransfer.TranData(m_sSQL)
	End Function


    ''' <summary>
    ''' Sends the voucher lines for the current organisation and year whose voucher month lies
    ''' between BegPeriod and EndPeriod. A voucher line splits into one row per auxiliary entry when
    ''' it has auxiliary entries.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim m_sSQL As String = ""

        ' Flag is always sent as an empty string.
        m_sSQL = "SELECT   ''" & AppendColName("Flag")
        m_sSQL &= ",V.VchDate" & AppendColName("MakeDate")
        ' The period number is taken from the voucher date's month, not from a period table.
        m_sSQL &= ", MONTH(V.VchDate)" & AppendColName("IntPeriod")
        m_sSQL &= ", VS.VchSortSName" & AppendColName("VchGroup")
        m_sSQL &= ", V.VchNO" & AppendColName("GroupNum")
        m_sSQL &= ", v.Attachments" & AppendColName("AttachmentCount")
        m_sSQL &= ", A.AcctNO" & AppendColName("AcctCode")

        '项目
        For i As Integer = 1 To 20
            m_sSQL &= ",AI" & i & ".AsstItemNO"
            m_sSQL &= AppendColName("ProjCode1".Replace("1", i))
        Next

        m_sSQL &= ", VE.Summary" & AppendColName("Summary")
        '数据
        m_sSQL &= ",CASE VE.IsSpecial WHEN 1 THEN "
        m_sSQL &= " Case when  "
        For i As Integer = 1 To 20
            If i <> 1 Then m_sSQL &= " or "
            ' A missing AI row gives a NULL item number, so its test is not true. A line with no
            ' matched items therefore falls back to the VE amounts.
            m_sSQL &= " AI" & i & ".AsstItemNO<>''"
        Next
        m_sSQL &= " then - AE.RCMoney else - VE.RCMoney end"
        m_sSQL &= " else "
        m_sSQL &= " Case when  "
        For i As Integer = 1 To 20
            If i <> 1 Then m_sSQL &= " or "
            m_sSQL &= " AI" & i & ".AsstItemNO<>''"
        Next
        m_sSQL &= " then  AE.RDMoney else VE.RDMoney end"
        m_sSQL &= " End " & AppendColName("DebitBal")


        '! 贷方金额
        m_sSQL &= ",CASE VE.IsSpecial WHEN 1 THEN "
        m_sSQL &= " Case when  "
        For i As Integer = 1 To 20
            If i <> 1 Then m_sSQL &= " or "
            m_sSQL &= " AI" & i & ".AsstItemNO<>''"
        Next
        m_sSQL &= " then - AE.RDMoney else - VE.RDMoney end"
        m_sSQL &= " else "
        m_sSQL &= " Case when  "
        For i As Integer = 1 To 20
            If i <> 1 Then m_sSQL &= " or "
            m_sSQL &= " AI" & i & ".AsstItemNO<>''"
        Next
        m_sSQL &= " then  AE.RCMoney else VE.RCMoney end"
        m_sSQL &= " End " & AppendColName("CreditBal")

        '数量
        m_sSQL &= ",0" & AppendColName("DebitQty")

        m_sSQL &= ",0" & AppendColName("CreditQty")

        m_sSQL &= ",V.Preparer" & AppendColName("MakeUser")


        m_sSQL &= " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2VchEntry") & " AS VE INNER JOIN"
        m_sSQL &= " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Vch") & " AS V ON V.VchID = VE.VchID INNER JOIN"
        m_sSQL &= " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2VchSort") & " AS VS ON VS.VchSortID = V.VchSortID INNER JOIN"
        m_sSQL &= " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " AS A ON A.AcctID = VE.AcctID INNER JOIN"
        ' The account attributes must match on fiscal year, organisation and account. Lines
        ' without such a row are dropped by the inner join.
        m_sSQL &= " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " AS AA ON AA.FiscalYearID = VE.FiscalYearID AND AA.OrgnID = VE.OrgnID AND AA.AcctID = VE.AcctID LEFT OUTER JOIN"
        m_sSQL &= " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstEntry") & " AS AE "

        ' Each AI i is joined as a nested block: the item must belong to a sort with ListOrder = i
        ' and must match AE.AsstItemID i. Otherwise the slot stays NULL without dropping the row.
        For i As Integer = 1 To 20
            m_sSQL &= "  LEFT OUTER JOIN " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " AS AI" & i & " INNER JOIN"
            m_sSQL &= " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " AS S" & i & " ON S" & i & ".AsstSortID = AI" & i & ".AsstSortID and S" & i & ".ListOrder = " & i & " on AI" & i & ".AsstItemID = AE.AsstItemID" & i & ""
        Next

        ' This ON closes the outer join on AE that was opened before the loop, so all 20 item
        ' joins hang off the auxiliary entry.
        m_sSQL &= " ON AE.VchEntryID = VE.VchEntryID"

        '会历年
        m_sSQL &= " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on ve.FiscalYearID=f.FiscalYearID"
        m_sSQL &= " where  VE.OrgnID ='" & Replace(CurrentRowItem.Code, "'", "''") & "'"
        m_sSQL &= " and  f.FiscalYear='" & CurrentRowItem.Year & "' "
        ' The month is compared with BegPeriod and EndPeriod, both inclusive.
        m_sSQL &= " and (MONTH(V.VchDate) between '" & CurrentRowItem.BegPeriod & "' and '" & CurrentRowItem.EndPeriod & "') "

        ' Rows are sorted by period, voucher group, voucher number and then date.
        m_sSQL &= " Order by 3,4,5,2"
        Return CurrentTransfer.TranData(m_sSQL)
    End Function



    Protected Overrides Function TransferICCate() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim m_sSQL As String = ""
        m_sSQL = ""
        Return CurrentTransfer.TranData(m_sSQL)
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferICBal() As Boolean

        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)

    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim m_sSQL As String = ""
        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim m_sSQL As String = ""

        Return CurrentTransfer.TranData(m_sSQL)
    End Function
End Class
