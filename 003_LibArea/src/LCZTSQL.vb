' Lists the organisations in SQL Server databases that contain an A0Orgn table and builds the SQL
' that moves their ledger data through the base collector. GetAccounts calls OnLoadDB to list
' candidate databases from master, then calls OnLoadAcct for each one. Every organisation becomes
' a FinRowItem that carries its database name in ExpPara("DBname") and its own connection. The
' year, period and Transfer* overrides then read CurrentRowItem (DBname, Code, Year, BegYear,
' BegPeriod, EndPeriod, ItemConn), and fn_TBName qualifies their table names. OnLoadDB and
' OnLoadAcct both replace CurrentMainConfig.MainConn, so the connection left there depends on
' which of them ran last.
Imports Std
Imports Core
Imports Core.DataProvider
Imports Core.Common

''' <summary>
''' Collector for one ledger source: the overrides fill in the source-specific SQL, and
''' LibFinCollect decides when each override is called.
''' </summary>
Public Class LCZTSQL
    Inherits LibFinCollect

    ''' <summary>
    ''' Sets the database kind and registers the general-ledger table checks before any data is
    ''' read.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' GetAccounts passes this value to CreateProvider, so every per-organisation connection is
        ' opened as a SQL Server provider.
        Me.CurrentMainConfig.DataBaseType = DbCate.SQLSERVER
        '总账
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2SYFZYE"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A0Orgn"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "A2CorpPeriod"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2VchEntry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2Vch"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2VchSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AsstEntry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2FiscalYear"))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds one FinRowItem per organisation across all databases: it loops over the OnLoadDB
    ''' rows, and for each database it loops over the OnLoadAcct rows.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim AllCorps As List(Of FinRowItem) = Nothing
        Dim AryDBname As New DataTable
        Dim AryCorp As DataTable

        Dim ThisCorp As FinRowItem
        Dim m_icount As Integer
        Dim j As Integer

        AllCorps = New List(Of FinRowItem)

        ' If no database is found, Exit Function leaves the function's return value unset, so the
        ' caller gets Nothing rather than an empty list.
        AryDBname = OnLoadDB()
        If CheckEmpty(AryDBname) Then Exit Function
        For m_icount = 0 To AryDBname.Rows.Count - 1
            ' A row whose first column is blank is skipped by jumping to NextLoop, the label at
            ' the end of the outer loop body, so no organisation lookup runs for it.
            If AryDBname.Rows(m_icount)(0) = "" Then GoTo NextLoop

            AryCorp = New DataTable
            ' OnLoadAcct rebinds CurrentMainConfig.MainConn to this database before querying, so
            ' the main connection moves on with each iteration.
            AryCorp = OnLoadAcct(AryDBname.Rows(m_icount)(0))
            If CheckEmpty(AryCorp) Then GoTo NextLoop
            For j = 0 To AryCorp.Rows.Count - 1
                ThisCorp = New FinRowItem
                ' Columns 0 to 2 follow OnLoadAcct's select list. For orgnid "7", orgnno "001" and
                ' orgnname "Head", Code is "7", Name is "001|Head" and CompanyName is "Head".
                ThisCorp.Code = FormatValue(AryCorp.Rows(j)(0), Core.Enums.iDataFormat.Str)
                ThisCorp.Name = FormatValue(AryCorp.Rows(j)(1), Core.Enums.iDataFormat.Str)
                ThisCorp.CompanyName = FormatValue(AryCorp.Rows(j)(2), Core.Enums.iDataFormat.Str)
                ' GetYears and the Transfer* methods read this entry back and use it as the owner
                ' part of every table name.
                ThisCorp.ExpPara.Add("DBname", AryDBname.Rows(m_icount)(0))
                ' Each organisation gets its own provider bound to its database, with the server
                ' and credentials of the main configuration, so later queries never depend on
                ' MainConn.
                ThisCorp.ItemConn = ConnectService.Instance.CreateProvider _
                (Me.CurrentMainConfig.DataBaseType, AryDBname.Rows(m_icount)(0), Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User,
                  Me.CurrentMainConfig.ConnectParamter.Password)
                AllCorps.Add(ThisCorp)
            Next
NextLoop:
        Next
        Return AllCorps
    End Function

    ''' <summary>
    ''' Returns the databases that SQLOperator.GetDataBases reports through a master connection,
    ''' with A0Orgn as its table argument.
    ''' </summary>
    Private Function OnLoadDB() As DataTable
        Dim RE As New DataTable
        ' The empty table is assigned before the server check, so a blank server returns an empty
        ' table that CheckEmpty in GetAccounts can test.
        OnLoadDB = RE

        If Me.CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
        ' The master connection reuses the provider type of the existing MainConn and replaces it
        ' in the configuration.
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.MainConn.ProviderType, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User,
                   Me.CurrentMainConfig.ConnectParamter.Password)
        RE = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "A0Orgn")
        OnLoadDB = RE
    End Function

    ''' <summary>
    ''' Builds a table reference as owner.table, with an optional zero-padded year suffix and an
    ''' optional alias. For example, ("dbo","A2Acct",7,"aa") gives "dbo.A2Acct0007 aa". Only the
    ''' table name is trimmed; the owner is used exactly as passed.
    ''' </summary>
    Private Function fn_TBName( _
    ByVal m_sOwner As String, _
    ByVal sTableName As String, _
    Optional ByVal iYear As Long = 0, _
    Optional ByVal sAliasName As String = "") As String

        sTableName = Trim(sTableName)
        fn_TBName = m_sOwner & "." & sTableName

        If iYear <> 0 Then fn_TBName = fn_TBName & Format(iYear, "0000")

        If Not (sAliasName = "") Then fn_TBName = fn_TBName & " " & sAliasName
    End Function


    ''' <summary>
    ''' Connects MainConn to the given database, finds the owner of its A0Orgn table, and returns
    ''' the organisations flagged IsInCorp = '1'.
    ''' </summary>
    Public Function OnLoadAcct(ByVal mDBName As String) As DataTable
        Dim OwnerName As String
        OnLoadAcct = Nothing
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.MainConn.ProviderType, mDBName, Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User,
                   Me.CurrentMainConfig.ConnectParamter.Password)
        ' On SQL Server, the owner is the sysusers entry joined to the user table (type 'U') whose
        ' upper-cased name is A0ORGN, so the match does not depend on the table name's case. Any
        ' other provider uses the database name as the owner.
        If Me.CurrentMainConfig.MainConn.ProviderType = DbCate.SQLSERVER Then
            Dim strSQL As String = "select u.name "
            strSQL = strSQL & " from sysusers u "
            strSQL = strSQL & " inner join sysobjects o on u.uid=o.uid"
            strSQL = strSQL & " where upper(o.name) = 'A0ORGN' "
            strSQL = strSQL & " and o.type ='U'"
            Me.CurrentMainConfig.MainConn.CommandText = strSQL
            OwnerName = Me.CurrentMainConfig.MainConn.GetValue
        Else
            OwnerName = mDBName
        End If

        ' The three columns are the id, the number and name joined by '|', and the plain name.
        ' GetAccounts reads them by position. ORDER BY 1 sorts by orgnid.
        Dim sSQL As String = "Select orgnid"
        sSQL = sSQL & " ,orgnno + '|' + orgnname"
        sSQL = sSQL & " ,orgnname "
        sSQL = sSQL & " from " & fn_TBName(OwnerName, "A0Orgn")
        sSQL = sSQL & " WHERE IsInCorp = '1'"
        sSQL = sSQL & " order by 1"
        Me.CurrentMainConfig.MainConn.CommandText = sSQL
        OnLoadAcct = Me.CurrentMainConfig.MainConn.GetDataTable
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every fiscal year from the smallest to the largest FiscalYear, both included, so
    ''' stored years 3 and 5 give 3, 4 and 5 even if 4 has no row.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim m_iyear As Integer, m_ifiscalyear As Integer
        Dim tYears As DataTable
        Dim listYear As List(Of Integer) = New List(Of Integer)
        Dim mSQL As String = "Select distinct min(FiscalYear),max(FiscalYear)"
        ' The database name stands in the owner position, giving a name like DBname.A2FiscalYear.
        ' The aggregate query yields one row, so DISTINCT and ORDER BY leave it unchanged.
        mSQL = mSQL & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear")
        mSQL = mSQL & " order by 1"
        CurrentRowItem.ItemConn.CommandText = mSQL
        tYears = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(tYears) Then Return Nothing
        ' An empty A2FiscalYear table still returns one row, with NULL in both columns, so this
        ' check is what returns Nothing for a source with no years.
        If IsDBNull(tYears.Rows(0)(0)) OrElse IsDBNull(tYears.Rows(0)(1)) Then Return Nothing
        m_iyear = tYears.Rows(0)(0)
        m_ifiscalyear = tYears.Rows(0)(1)
        ' When min is greater than max, Exit Function returns Nothing, not the empty list.
        If m_iyear > m_ifiscalyear Then Exit Function
        For i As Integer = m_iyear To m_ifiscalyear
            listYear.Add(i)
        Next
        Return listYear
    End Function

    ''' <summary>
    ''' Returns the distinct CorpPeriod values, ascending, for periods whose StartDate falls in
    ''' CurrentRowItem.BegYear. It returns Nothing when there are none.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim years As DataTable = Nothing
        Dim PeriodList As List(Of Integer) = New List(Of Integer)
        Dim strSQL As String = "Select distinct CorpPeriod "
        strSQL = strSQL & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2CorpPeriod")
        ' The year is compared with a quoted string, and SQL Server converts it to match the
        ' integer result of year().
        strSQL = strSQL & " Where year(StartDate)='" & CurrentRowItem.BegYear & "'"
        strSQL = strSQL & " order by 1"
        CurrentRowItem.ItemConn.CommandText = strSQL
        years = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(years) Then Return Nothing
        For i As Integer = 0 To years.Rows.Count - 1
            PeriodList.Add(years.Rows(i)(0))
        Next
        Return PeriodList
    End Function

    ''' <summary>
    ''' The query text comes from the base class's GetDefineData, and this source adds nothing to
    ''' it.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(MyBase.GetDefineData)
    End Function

    ''' <summary>
    ''' Sends the periods whose StartDate year equals CurrentRowItem.Year. This uses Year, while
    ''' GetPeriods uses BegYear.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bRe As Boolean = False

        ' Every source column is followed by AppendColName with the target field name, which is
        ' how the transfer matches columns to fields.
        Dim strSQL As String = "SELECT CorpPeriod" & AppendColName("IntPeriod")
        strSQL = strSQL & ",StartDate" & AppendColName("StartPeriod")
        strSQL = strSQL & ",EndDate" & AppendColName("EndPeriod")
        strSQL = strSQL & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2CorpPeriod")
        strSQL = strSQL & " Where year(StartDate)='" & CurrentRowItem.Year & "'"
        strSQL = strSQL & " Order by CorpPeriod "
        bRe = CurrentTransfer.TranData(strSQL)
        Return bRe
    End Function

    ''' <summary>
    ''' Combines the auxiliary items that belong to the current organisation with those stored under
    ''' OrgnID 'public', both limited to the current fiscal year.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim strSQL As String = ""

        strSQL = "select aa.AsstSortNO " & AppendColName("ProjTypeCode")
        strSQL = strSQL & ",ai.AsstItemNO" & AppendColName("ProjCode")
        strSQL = strSQL & ",ai.AsstItemName" & AppendColName("ProjName")
        ' The aai self-join looks up the parent through pid within the same organisation and
        ' fiscal year, so a top-level item gets NULL as ProjParentCode.
        strSQL = strSQL & ",aai.AsstItemNO" & AppendColName("ProjParentCode")
        strSQL = strSQL & ",ai.NOLevel" & AppendColName("ProjLevel")
        strSQL = strSQL & ",ai.IsLowest" & AppendColName("ProjIsDetail")
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " ai"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa on aa.AsstSortID =ai.AsstSortID"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " aai on aai.AsstItemID =ai.pid and aai.OrgnID =ai.OrgnID and aai.FiscalYearID =ai.FiscalYearID"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on ai.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        strSQL = strSQL & " and ai.OrgnID ='" & CurrentRowItem.Code & "'"
        ' UNION takes its column names from the first SELECT, so the second half needs no aliases.
        ' Rows that are identical in both halves appear once.
        strSQL = strSQL & " union "
        strSQL = strSQL & " select aa.AsstSortNO "
        strSQL = strSQL & ",ai.AsstItemNO"
        strSQL = strSQL & ",ai.AsstItemName"
        strSQL = strSQL & ",aai.AsstItemNO"
        strSQL = strSQL & ",ai.NOLevel"
        strSQL = strSQL & ",ai.IsLowest"
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " ai"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa on aa.AsstSortID =ai.AsstSortID"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " aai on aai.AsstItemID =ai.pid and aai.OrgnID =ai.OrgnID and aai.FiscalYearID =ai.FiscalYearID"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on ai.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        strSQL = strSQL & " and ai.OrgnID ='public'"
        strSQL = strSQL & " ORDER BY 1,2"

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Sends the auxiliary sort types of the current organisation plus those under OrgnID 'public'
    ''' for the current fiscal year. UNION removes rows repeated between the two halves.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim strSQL As String = ""

        strSQL = "select aa.AsstSortNO " & AppendColName("ProjTypeCode")
        strSQL = strSQL & ",aa.AsstSortName  " & AppendColName("ProjTypeName")
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        strSQL = strSQL & " and aa.OrgnID ='" & CurrentRowItem.Code & "'"
        strSQL = strSQL & " union "
        strSQL = strSQL & " select aa.AsstSortNO "
        strSQL = strSQL & ",aa.AsstSortName  "
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " aa"
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        strSQL = strSQL & " and aa.OrgnID ='public'"
        strSQL = strSQL & " Order by 1"
        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Sends the chart of accounts for the current organisation and year. Inner joins keep only
    ''' accounts that have an A2AcctAttr row for this organisation.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim strSQL As String = ""

        strSQL = "select aa.AcctNO " & AppendColName("AcctCode")
        strSQL = strSQL & ",aa.AcctName" & AppendColName("AcctName")
        ' The category is the first character of the account number, so "1002" gives "1".
        ' Direction maps to 1 when it equals the literal in the CASE and to -1 otherwise.
        strSQL = strSQL & ",left(aa.AcctNO,1)" & AppendColName("AcctCate")
        strSQL = strSQL & ",case  when aa.Direction ='借' then 1 else -1 end" & AppendColName("AcctDC")
        Dim X As Integer
        ' Adds the twenty AsstSort flags, each cast to int, and halves the sum. With all-integer
        ' operands SQL Server truncates, so a sum of 5 gives 2.
        strSQL = strSQL & ",("
        For X = 1 To 20
            If X <> 1 Then strSQL = strSQL & "+"
            strSQL = strSQL & " cast(aaa.AsstSort" & X & " as int)"
        Next
        strSQL = strSQL & ")/2" & AppendColName("AcctProjCount")
        ' For position X, a flag other than '0' emits X as two digits ("03" for X = 3), otherwise
        ' ''. The template holds a single "1", so Replace yields AcctProjTypeCodeX, including
        ' AcctProjTypeCode11 for X = 11.
        For X = 1 To 20
            strSQL = strSQL & ",case when aaa.AsstSort" & X & " <>'0' then '" & X.ToString("00") & "' else '' end"
            strSQL = strSQL & AppendColName("AcctProjTypeCode1".Replace("1", CStr(X)))
        Next
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " aa"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        strSQL = strSQL & " and aaa.OrgnID ='" & CurrentRowItem.Code & "'"
        strSQL = strSQL & " order by 1"

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Sends the opening balances for period '01' of the current year and organisation. One part
    ''' comes from auxiliary balances with up to twenty item codes, the other from account balances
    ''' with blank item codes. Zero balances are left out.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim strSQL As String = ""
        strSQL = "Select fz.ZWFZYE_KMBH " & AppendColName("AcctCode")
        Dim x As Integer, i As Integer
        For x = 1 To 20
            strSQL = strSQL & ",fz.ZWFZYE_XMBH" & x & ""
            strSQL = strSQL & AppendColName("ProjCode1".Replace("1", x))
        Next
        ' The sign comes from the account's Direction in the mm subquery. If the account has no mm
        ' row, Direction is NULL, the CASE falls to else, and the balance is negated.
        strSQL = strSQL & ",fz.ZWFZYE_NCYE*(case  when mm.Direction ='借' then 1 else -1 end)" & AppendColName("BegBal")
        strSQL = strSQL & ",0" & AppendColName("BegQty")
        strSQL = strSQL & " from A2SYFZYE fz"
        ' The balance rows carry an organisation number, so A0Orgn maps OrgnNO to OrgnID for the
        ' Code filter further down.
        strSQL = strSQL & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A0Orgn") & " ao on ao.OrgnNO  =fz.ZWFZYE_DWBH"
        strSQL = strSQL & " left join (select aa.AcctNo,aa.Direction"
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " aa"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        strSQL = strSQL & " and aaa.OrgnID ='" & CurrentRowItem.Code & "'"
        strSQL = strSQL & " ) mm on mm.AcctNo=fz.ZWFZYE_KMBH"
        strSQL = strSQL & " where  fz.ZWFZYE_KJND ='" & CurrentRowItem.Year & "'"
        strSQL = strSQL & " and fz.ZWfzYE_KJQJ='01'"
        strSQL = strSQL & " and ao.OrgnID ='" & CurrentRowItem.Code & "'"
        strSQL = strSQL & " and fz.ZWFZYE_NCYE<>0"

        ' The second SELECT pads twenty '' columns so its column count and order match the first
        ' half column for column.
        strSQL = strSQL & " Union"
        strSQL = strSQL & " select SK.ZWKMYE_KMBH"
        For x = 1 To 20
            strSQL = strSQL & ",''"
        Next
        strSQL = strSQL & ",SK.ZWKMYE_NCYE*(case  when MM.Direction ='借' then 1 else -1 end)"
        strSQL = strSQL & ",0"
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2SYKMYE") & " sk"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A0Orgn") & " ao on ao.OrgnNO  =sk.ZWKMYE_DWBH"
        strSQL = strSQL & " left join (select aa.AcctNo,aa.Direction"
        strSQL = strSQL & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " aa"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " aaa on aaa.AcctID=aa.AcctID"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on aa.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  f.FiscalYear='" & CurrentRowItem.Year & "'  "
        strSQL = strSQL & " and aaa.OrgnID ='" & CurrentRowItem.Code & "'"
        strSQL = strSQL & " ) mm on mm.AcctNo=sk.ZWKMYE_KMBH"
        strSQL = strSQL & " where  SK.ZWKMYE_KJND ='" & CurrentRowItem.Year & "'"
        strSQL = strSQL & " and sk.ZWKMYE_KJQJ='01'"
        strSQL = strSQL & " and ao.OrgnID ='" & CurrentRowItem.Code & "'"
        strSQL = strSQL & " and SK.ZWKMYE_NCYE<>0"
        strSQL = strSQL & " Order By 1"

        ' & binds looser than +, so i = 1 appends ",2", and the clause becomes "Order By
        ' 1,2,...,21": account code first, then ProjCode1 to ProjCode20.
        For i = 1 To 20
            strSQL = strSQL & "," & i + 1
        Next

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Sends voucher lines for the current organisation, year and period range, with one row per
    ''' auxiliary entry when one exists, otherwise one row per voucher entry.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSQL As String = ""
        strSQL = "SELECT   ''" & AppendColName("Flag")
        strSQL = strSQL & ",V.VchDate" & AppendColName("MakeDate")
        ' The period is taken from the month of the voucher date, not from a stored period number.
        strSQL = strSQL & ", MONTH(V.VchDate)" & AppendColName("IntPeriod")
        strSQL = strSQL & ", VS.VchSortSName" & AppendColName("VchGroup")
        strSQL = strSQL & ", V.VchNO" & AppendColName("GroupNum")
        strSQL = strSQL & ", v.Attachments" & AppendColName("AttachmentCount")
        strSQL = strSQL & ", A.AcctNO" & AppendColName("AcctCode")
        Dim X As Integer
        For X = 1 To 20
            strSQL = strSQL & ",AI" & X & ".AsstItemNO"
            strSQL = strSQL & AppendColName("ProjCode1".Replace("1", CStr(X)))
        Next
        strSQL = strSQL & ", VE.Summary" & AppendColName("Summary")
        '当核算项目# ''，用VE的发生额代替分析中的发生额
        strSQL = strSQL & ",CASE VE.IsSpecial WHEN 1 THEN "
        strSQL = strSQL & " Case when  "
        For X = 1 To 20
            If X <> 1 Then strSQL = strSQL & " or "
            ' When no A2AsstEntry row matches, every AsstItemNO is NULL, each <>'' test is
            ' unknown, and the CASE falls back to the voucher entry amounts.
            strSQL = strSQL & " AI" & X & ".AsstItemNO<>''"
        Next
        strSQL = strSQL & " then - AE.RCMoney else - VE.RCMoney end"
        strSQL = strSQL & " else "
        strSQL = strSQL & " Case when  "
        For X = 1 To 20
            If X <> 1 Then strSQL = strSQL & " or "
            strSQL = strSQL & " AI" & X & ".AsstItemNO<>''"
        Next
        strSQL = strSQL & " then  AE.RDMoney else VE.RDMoney end"
        strSQL = strSQL & " End " & AppendColName("DebitBal")
        strSQL = strSQL & ",CASE VE.IsSpecial WHEN 1 THEN "
        strSQL = strSQL & " Case when  "
        For X = 1 To 20
            If X <> 1 Then strSQL = strSQL & " or "
            strSQL = strSQL & " AI" & X & ".AsstItemNO<>''"
        Next
        strSQL = strSQL & " then - AE.RDMoney else - VE.RDMoney end"
        strSQL = strSQL & " else "
        strSQL = strSQL & " Case when  "
        For X = 1 To 20
            If X <> 1 Then strSQL = strSQL & " or "
            strSQL = strSQL & " AI" & X & ".AsstItemNO<>''"
        Next
        strSQL = strSQL & " then  AE.RCMoney else VE.RCMoney end"
        strSQL = strSQL & " End " & AppendColName("CreditBal")
        strSQL = strSQL & ",0" & AppendColName("DebitQty")
        strSQL = strSQL & ",0" & AppendColName("CreditQty")
        strSQL = strSQL & ",V.Preparer" & AppendColName("MakeUser")
        strSQL = strSQL & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2VchEntry") & " AS VE INNER JOIN"
        strSQL = strSQL & " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Vch") & " AS V ON V.VchID = VE.VchID INNER JOIN"
        strSQL = strSQL & " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2VchSort") & " AS VS ON VS.VchSortID = V.VchSortID INNER JOIN"
        strSQL = strSQL & " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2Acct") & " AS A ON A.AcctID = VE.AcctID INNER JOIN"
        ' This join is an inner join, so voucher entries without an A2AcctAttr row for the same
        ' year, organisation and account are dropped.
        strSQL = strSQL & " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AcctAttr") & " AS AA ON AA.FiscalYearID = VE.FiscalYearID AND AA.OrgnID = VE.OrgnID AND AA.AcctID = VE.AcctID LEFT OUTER JOIN"
        strSQL = strSQL & " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstEntry") & " AS AE "
        ' Each AIX is inner-joined to its sort, restricted to ListOrder = X, inside the left join,
        ' so ProjCodeX is filled only when the item's sort sits at position X. Otherwise the code
        ' is NULL and the row is kept.
        For X = 1 To 20
            strSQL = strSQL & "  LEFT OUTER JOIN " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstItem") & " AS AI" & X & " INNER JOIN"
            strSQL = strSQL & " " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2AsstSort") & " AS S" & X & " ON S" & X & ".AsstSortID = AI" & X & ".AsstSortID and S" & X & ".ListOrder = " & X & " on AI" & X & ".AsstItemID = AE.AsstItemID" & X & ""
        Next
        ' This ON clause closes the left join to A2AsstEntry opened before the loop. It must
        ' follow all twenty nested joins, or the statement no longer parses.
        strSQL = strSQL & " ON AE.VchEntryID = VE.VchEntryID"
        strSQL = strSQL & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "A2FiscalYear") & " f on ve.FiscalYearID=f.FiscalYearID"
        strSQL = strSQL & " where  VE.OrgnID ='" & CurrentRowItem.Code & "'"
        strSQL = strSQL & " and  f.FiscalYear='" & CurrentRowItem.Year & "' "
        ' BegPeriod and EndPeriod are compared with MONTH() as quoted values that SQL Server
        ' converts. Sorting by 3,4,5,2 orders rows by period, voucher group, number and date.
        strSQL = strSQL & " and (MONTH(V.VchDate) between '" & CurrentRowItem.BegPeriod & "' and '" & CurrentRowItem.EndPeriod & "') "
        strSQL = strSQL & " Order by 3,4,5,2"
        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim strSQL As String = ""

        strSQL = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim strSQL As String = ""


        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function
End Class
