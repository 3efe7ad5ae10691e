' Reads an accounting system kept in SQL Server databases and feeds it to the export pipeline of
' the LibFinCollect base class. Installed versions are found in the registry, and account sets are
' found from database names. For each account set, GetAccounts builds a FinRowItem that carries
' its own connection, its start and current periods, and extra values in ExpPara. The year and
' period lists and every Transfer method then read from CurrentRowItem. Each Transfer method
' builds a SELECT whose columns are labelled through AppendColName and passes it to
' CurrentTransfer.TranData. TransferDefine stores the "kjzd" value that TransferAccount later
' branches on.
Imports Core.Enums
Imports System.Data.SqlClient
Imports Core
Imports Microsoft.Win32
Imports Std

Public Class SD3000StdSQL852
    Inherits LibFinCollect
    ''' <summary>
    ''' Sets the provider to SQL and registers the checks for each module: general ledger,
    ''' inventory, fixed assets and wages. Each Checker pairs a numeric code with a table name, or
    ''' with an empty string where no table is given. Entries are appended in the order shown. One
    ''' code can appear several times with different tables; for example, 106 is registered against
    ''' five voucher-related tables.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQL
        '会计科目检查
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "subject"))
        '币别
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "currency"))
        '期初开账
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "balance"))
        '账套账期
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        '项目 项目类型
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))
        '记账凭证
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credtype"))

        ' Inventory checks. Most take no table name, while 201, 203 and 205 name the goods-type,
        ' goods and store tables.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "goodstype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "STORE"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        ' Fixed-asset and wage checks, all registered with empty table names.
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    ''' <summary>
    ''' Always reports False; nothing here collects data automatically.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds at most two entries, one from each of the two scans below, because each scan adds at
    ''' most one item before leaving its loop. Each scan walks the subkeys of
    ''' HKLM\Software\SuperData. Only the first subkey whose name matches the pattern and that has
    ''' child keys of its own is inspected, and its first child key's name is taken as the version.
    ''' The result is never Nothing, even when neither scan adds anything.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        InstallResults = Nothing
        Dim miRess As New List(Of SearchParameter)
        Dim TotalName As String
        Dim TotalVersion As String
        Dim VersionArr() As String

        TotalName = ""
        TotalVersion = ""
        VersionArr = RegistryHelper.EnumKeys(Registry.LocalMachine, "Software\SuperData")
        ' First scan, for the 7.3 line. If the matching key's first child name does not start with
        ' "7.3", the loop exits without adding anything, so later keys are not examined.
        For intNum As Integer = 0 To VersionArr.Length - 1
            TotalName = Common.FormatValue(VersionArr(intNum), iDataFormat.String, Nothing, -1)
            ' Like with "*" on both sides is a substring test: a key name that contains the
            ' pattern text anywhere matches.
            If TotalName Like "*速达3000*" Then
                Dim _tid() As String = RegistryHelper.EnumKeys(Registry.LocalMachine, "Software\SuperData\" + VersionArr(intNum))
                If _tid.Length > 0 Then
                    TotalVersion = _tid(0)
                    If Not TotalVersion.StartsWith("7.3") Then Exit For
                    ' The entry label is the fixed prefix plus "V" plus the child key name. For
                    ' example, a child key "7.30" gives a label ending in "V7.30".
                    miRess.Add(New SearchParameter("速达3000Std V" + TotalVersion, ""))
                    Exit For
                End If
            End If
        Next
        ' Second scan, for the 8.5 line. It re-reads the same key list and applies the same
        ' first-match rule. For example, if the first child key is "8.52", the first scan exits
        ' without adding, and this scan adds an entry ending "V8.52".
        TotalName = ""
        TotalVersion = ""
        VersionArr = RegistryHelper.EnumKeys(Registry.LocalMachine, "Software\SuperData")
        For intNum As Integer = 0 To VersionArr.Length - 1
            TotalName = Common.FormatValue(VersionArr(intNum), iDataFormat.String, Nothing, -1)
            If TotalName Like "*速达3000*" Then
                Dim _tid() As String = RegistryHelper.EnumKeys(Registry.LocalMachine, "Software\SuperData\" + VersionArr(intNum))
                If _tid.Length > 0 Then
                    TotalVersion = _tid(0)
                    If Not TotalVersion.StartsWith("8.5") Then Exit For
                    miRess.Add(New SearchParameter("速达3000Std V" + TotalVersion, ""))
                    Exit For
                End If
            End If
        Next
        Return miRess
    End Function

    '对每个dbdate搜索
    Private Shared Sub SearchRegedit(ByVal strzcb As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim regKey As RegistryKey
        Dim appKey As RegistryKey = Nothing
        Dim appN As String
        Dim appP As String
        Dim subKeys() As String
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strzcb)
        '得到存放的数据库记录的注册表的子键值
        If regKey Is Nothing Then Exit Sub
        Try
            subKeys = regKey.GetSubKeyNames()
            For i As Integer = 0 To subKeys.Length - 1
                appN = subKeys(i)
                appKey = regKey.OpenSubKey(appN)
                appP = ""
                'Window应用程序
                appP = CStr(appKey.GetValue("DisplayName"))
                ' Not Like also skips entries whose DisplayName value is absent, because CStr of
                ' Nothing gives an empty string, which fails any pattern that needs characters.
                If Not appP Like LikeName Then Continue For
                DisplayName = appP
                ' If DisplayVersion is missing, ToString throws. The empty Catch below absorbs
                ' this and ends the scan, leaving whatever DisplayName was already assigned.
                DisplayVersion = appKey.GetValue("DisplayVersion").ToString().Trim()
                ' The scan stops only at a match with a non-empty version. A match with an empty
                ' version keeps scanning, and a later match can overwrite DisplayName. Example:
                ' name "App V8.5" with version "V8.5" first becomes "App" with "V8.5" removed from
                ' it, and the version then becomes "8.5".
                If DisplayVersion <> "" Then
                    If DisplayName.Contains(DisplayVersion) Then DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                    If DisplayVersion.ToUpper.StartsWith("V") Then DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    Exit For
                End If

            Next
            '//关闭主键钥
        Catch
        Finally
            ' Only the parent key is closed here; this runs whether the scan finished, stopped
            ' early or threw.
            If regKey IsNot Nothing Then regKey.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Lists the account sets. The main connection is first re-targeted at the master database, and
    ''' the set names are read in one of two ways that depend on AccountLoadCate. Either way, the
    ''' resulting table must supply set name, company name and database prefix in columns 1 to 3.
    ''' Returns Nothing when no source rows are found; otherwise it returns only the sets whose
    ''' database exists and whose period information could be read.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        GetAccounts = Nothing
        Dim miList As New List(Of FinRowItem)
        Dim mstrSQL As String = ""
        Dim mirowItem As FinRowItem
        Dim dt As DataTable
        Dim MConn As DataProvider
        Dim mstrDBName As String

        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Central, "master")
        '账套

        If AccountLoadCate = StdEnum.LoadCate.ForDB Then
            mstrSQL = "select name "
            mstrSQL &= vbCrLf & " from sysdatabases"
            mstrSQL &= vbCrLf & " where  upper(name) = 'SD101N_SDACCSET' or  upper(name) = 'SD101_SDACCSET' "
            mstrSQL &= vbCrLf & " order by name"
            CurrentMainConfig.MainConn.CommandText = mstrSQL
            dt = CurrentMainConfig.MainConn.GetDataTable()
            If Common.CheckEmpty(dt) Then Exit Function
            mstrSQL = ""
            For inti As Integer = 0 To dt.Rows.Count - 1
                If inti <> 0 Then mstrSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf
                mstrSQL &= vbCrLf & " select "
                ' Column 0 is a three-digit serial based on the catalogue row's position. For
                ' example, the second catalogue database gives "002".
                mstrSQL &= vbCrLf & Format(inti + 1, "000")
                mstrSQL &= vbCrLf & ", ACCSETNAME "
                mstrSQL &= vbCrLf & ", CORPNAME"
                ' Column 3 is the catalogue database name cut at the first "SDAccset", which gives
                ' the prefix that set databases share. For example, "SD101N_SDAccset" yields
                ' "SD101N_". Split is case-sensitive here.
                mstrSQL &= vbCrLf & ",'" & Split(dt.Rows(inti)(0), "SDAccset")(0) & "'"
                mstrSQL &= vbCrLf & " from " & dt.Rows(inti)(0) & ".dbo.ACCSET "
            Next
            ' "order by 1" sorts the combined rows by the serial column, so the sets from each
            ' catalogue database stay grouped in catalogue order.
            mstrSQL &= vbCrLf & " order by 1"
            CurrentMainConfig.MainConn.CommandText = mstrSQL
            dt = CurrentMainConfig.MainConn.GetDataTable()
        Else
            ' In the other mode, database rows come from SQLOperator.GetDataBases, filtered on
            ' COL1. In a SQL LIKE pattern, "_" matches any single character, so 'SD101_%' already
            ' covers names that start with "SD101N_".
            dt = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "ACCINFO")
            If Not Common.CheckEmpty(dt) Then
                dt = New DataView(dt, "COL1 like 'SD101N_%' or COL1 like 'SD101_%'", "", DataViewRowState.CurrentRows).ToTable
            End If
        End If

        If Common.CheckEmpty(dt) Then Exit Function
        For inti As Integer = 0 To dt.Rows.Count - 1
            mstrDBName = dt.Rows(inti)(1).ToString
            ' Builds the set's database name as prefix plus set name, unless the name already
            ' contains the prefix. For example, prefix "SD101N_" and name "001" give "SD101N_001".
            If Not mstrDBName.Contains(dt.Rows(inti)(3)) Then mstrDBName = dt.Rows(inti)(3) + mstrDBName
            ' Sets whose database is missing on the server are skipped. Code still uses the row
            ' position, so skipped rows leave gaps in the numbering.
            If Not SQLOperator.CheckDataBase(CurrentMainConfig.MainConn, mstrDBName, "") Then Continue For
            MConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Central, mstrDBName)
            mirowItem = New FinRowItem
            mirowItem.Code = Format(inti + 1, "000")
            mirowItem.Name = dt.Rows(inti)(1)
            mirowItem.CompanyName = dt.Rows(inti)(2)
            mirowItem.ExpPara.Add("DBName", mstrDBName)
            ' "kjzd" starts empty; TransferDefine fills it from the set's own options table before
            ' the account query reads it.
            mirowItem.ExpPara.Add("kjzd", "")
            mirowItem.ItemConn = MConn
            ' The helper below fills the four period fields straight into the item through ByRef.
            ' A set whose accinfo table is empty is left out of the list.
            If Not OnGetKingDeeOption(mirowItem, MConn, mirowItem.AcctInfo_UseYear, mirowItem.AcctInfo_UseMonth, mirowItem.AcctInfo_CurrentYear, mirowItem.AcctInfo_CurrentMonth) Then Continue For
            miList.Add(mirowItem)
        Next
        Return miList

    End Function

    ''' <summary>
    ''' Resets all four outputs to 0, then reads the first row of accinfo. The start year and period
    ''' come from the year and month of startdate, and the current year and period come from
    ''' curryear and currmon. For example, a start date in month 3 sets FStartPeriod to 3. Returns
    ''' False with all four outputs at 0 when the table has no rows.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByRef r As FinRowItem, ByVal db As DataProvider, _
    ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, _
    ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer) As Boolean
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        Dim dtDateOpt As DataTable
        OnGetKingDeeOption = False
        '标准版
        db.CommandText = "Select curryear,currmon,startdate from accinfo"
        dtDateOpt = db.GetDataTable()
        If Common.CheckEmpty(dtDateOpt) Then Exit Function
        FStartYear = Common.FormatValue(Year(dtDateOpt.Rows(0)("startdate")), iDataFormat.Int, Nothing, -1)
        FStartPeriod = Common.FormatValue(Month(dtDateOpt.Rows(0)("startdate")), iDataFormat.Int, Nothing, -1)
        FCurrYear = Common.FormatValue(dtDateOpt.Rows(0)("curryear"), iDataFormat.Int, Nothing, -1)
        FCurrPeriod = Common.FormatValue(dtDateOpt.Rows(0)("currmon"), iDataFormat.Int, Nothing, -1)

        OnGetKingDeeOption = True

    End Function

    ''' <summary>
    ''' Returns an empty company name; the company name is already taken from CORPNAME when the sets
    ''' are listed.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function


    ''' <summary>
    ''' Lists every year from the start date's year up to curryear, inclusive, using only the first
    ''' row when rows are sorted by startdate. Despite their names, intEndyear holds the lower bound
    ''' and intStartYear the upper bound. For example, a start year two below curryear gives three
    ''' entries. If curryear is below the start year, the result is an empty list. If the start year
    ''' is not positive, or there are no rows, the result is Nothing.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        GetYears = Nothing
        Dim mYears As New List(Of Integer)
        Dim intStartYear As Integer
        Dim intEndyear As Integer

        Dim strSQL As String

        strSQL = "select distinct startdate,curryear,Version "
        strSQL &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = strSQL
        Dim dt As DataTable

        dt = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Function
        intEndyear = Year(Common.FormatValue(dt.Rows(0)(0), iDataFormat.DateTime, Nothing, -1))
        intStartYear = Common.FormatValue(dt.Rows(0)(1), iDataFormat.Int, Nothing, -1)
        If intEndyear <= 0 Then Exit Function
        For m_year As Integer = intEndyear To intStartYear
            mYears.Add(m_year)
        Next
        GetYears = mYears
    End Function

    ''' <summary>
    ''' Lists the periods for CurrentRowItem.Year. Years outside the range from the start year to
    ''' curryear give Nothing. The start year begins at AcctInfo_UseMonth, which is the start month
    ''' set when the sets were listed; every other year gives 1 to 12. For example, a start month of
    ''' 4 gives 4 through 12, which is nine periods. The current year is not trimmed to currmon.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        GetPeriods = Nothing
        Dim mPeriod As New List(Of Integer)
        Dim intCurrentYear As Integer
        Dim inYStart As Integer
        Dim inYEnd As Integer
        Dim strSQL As String
        Dim readVersion
        Dim i As Integer
        Dim mnArr As New ArrayList

        intCurrentYear = CurrentRowItem.Year
        strSQL = "select distinct startdate,curryear,Version "
        strSQL &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = strSQL
        readVersion = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(readVersion) Then Exit Function
        inYStart = Common.FormatValue(Year(readVersion.Rows(0).Item(0)), iDataFormat.Int, Nothing, -1)
        inYEnd = Common.FormatValue(readVersion.Rows(0).Item(1), iDataFormat.Int, Nothing, -1)
        If intCurrentYear < inYStart OrElse intCurrentYear > inYEnd Then Exit Function
        If inYStart = intCurrentYear Then
            For imonth As Integer = CurrentRowItem.AcctInfo_UseMonth To 12
                mPeriod.Add(imonth)
            Next
        Else
            For imonth As Integer = 1 To 12
                mPeriod.Add(imonth)
            Next
        End If
        GetPeriods = mPeriod
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        Dim retStr As String
        Dim mStrSQL As String
        ' Reads the CROPID option into ExpPara("kjzd") before passing on the base define data.
        ' TransferAccount's category column branches on this value, so this has to run first.
        mStrSQL = "SELECT optionvalue FROM accoptions  where optionname='CROPID'"
        CurrentRowItem.ItemConn.CommandText = mStrSQL
        CurrentRowItem.ExpPara("kjzd") = Common.FormatValue(CurrentRowItem.ItemConn.GetValue, iDataFormat.String, Nothing, -1)
        Return CurrentTransfer.TranData(MyBase.GetDefineData)
    End Function
    ''' <summary>
    ''' Uses the base class's monthly period query with 0 as its second argument, and returns
    ''' TranData's result as is.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim retStr As Boolean = False
        retStr = CurrentTransfer.TranData(MyBase.GetPeriodSQL(ePeriodType.Month, 0))
        Return retStr
    End Function

    ''' <summary>
    ''' Passes an empty query, so this method selects no project rows. The same holds for the
    ''' project-type method below.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim retStr As String
        Dim mStrSQL As String
        mStrSQL = ""
        Return CurrentTransfer.TranData(mStrSQL)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim retStr As String
        Dim mStrSQL As String
        mStrSQL = ""
        Return CurrentTransfer.TranData(mStrSQL)
    End Function
    ''' <summary>
    ''' Builds the account list. The code column is subcode when the subject table has that column,
    ''' and subid otherwise; the same check is repeated wherever the code is used. AcctDC is 1 when
    ''' dcflag is 'T' and -1 otherwise.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean

        Dim mstrSQL As String
        Dim mstrSQL2 As String


        mstrSQL = ""
        mstrSQL = " SELECT  " & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & AppendColName("AcctCode")
        mstrSQL &= vbCrLf & " ,a.name" & AppendColName("AcctName")

        ' The category depends on "kjzd". For 0 or 1 it is the code's first character. For 2 the
        ' first digit is remapped: 1→1, 2→2, 3→6, 4→3, 5→4, 6→5, and anything else gives 0. Any
        ' other value gives 0. For example, code "4001" under 2 gives category 3.
        Select Case CurrentRowItem.ExpPara("kjzd")
            Case 0
                mstrSQL &= vbCrLf & ",left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) "
            Case 1
                mstrSQL &= vbCrLf & ",left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) "
            Case 2
                mstrSQL &= vbCrLf & ",case when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=1 then 1 "
                mstrSQL &= vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=2 then 2 "
                mstrSQL &= vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=3 then 6 "
                mstrSQL &= vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=4 then 3 "
                mstrSQL &= vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=5 then 4 "
                mstrSQL &= vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=6 then 5 "
                mstrSQL &= vbCrLf & "else 0 end"
            Case Else
                mstrSQL &= vbCrLf & ",0 "
        End Select

        mstrSQL &= AppendColName("AcctCate")
        mstrSQL &= vbCrLf & ",case when a.dcflag = 'T' then 1 else -1 end" & AppendColName("AcctDC")
        mstrSQL &= vbCrLf & ",0 " & AppendColName("AcctProjCount")

        ' For accounts whose hswbflag is not 2, the currency name and rate come from the account's
        ' own currency row through the left join, and are null when no row matches. For hswbflag
        ' 2, they come from the first currency whose moneyid is neither 0 nor 99.
        mstrSQL &= vbCrLf & " ,case when a.hswbflag<>2 then c.name else (select top 1 name from currency where moneyid<>0 and moneyid<>99) end" & AppendColName("FX_WBBZ")
        mstrSQL &= vbCrLf & " ,case when a.hswbflag<>2 then c.rate else (select top 1 rate from currency where moneyid<>0 and moneyid<>99) end"

        mstrSQL &= vbCrLf & " ,0" & AppendColName("FX_SFSLHS")
        mstrSQL &= vbCrLf & " ,''" & AppendColName("FX_SLHSUnit")
        mstrSQL &= vbCrLf & " ,0" & AppendColName("FX_SFQMTH")

        mstrSQL &= vbCrLf & " FROM subject a"
        mstrSQL &= vbCrLf & " left join currency c on a.moneyid=c.moneyid "
        mstrSQL &= vbCrLf & " Order By 1 "

        Return CurrentTransfer.TranData(mstrSQL)
    End Function
    ''' <summary>
    ''' Reads the opening balances of the begin period. The two branches differ only in whether the
    ''' account code column is s.subid or s.subcode. Balances are signed by direction: with bdebit
    ''' 500, bcredit 200 and dcflag not 'T', BegBal is (500-200)*-1 = -300.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim mStrSQL As String = ""
        If Not SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") Then
            mStrSQL = "SELECT s.subid" & AppendColName("AcctCode")
            '取年初开始余额表数据 右键取45行
            mStrSQL &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            mStrSQL &= vbCrLf & ",0" & AppendColName("BegQty")
            mStrSQL &= vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            mStrSQL &= vbCrLf & ",c.name" & AppendColName("FX_CurName")
            mStrSQL &= vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")
            '累计借方 贷方
            mStrSQL &= vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            mStrSQL &= vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")
            mStrSQL &= vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            mStrSQL &= vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            mStrSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            mStrSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
            mStrSQL &= vbCrLf & " FROM balance b inner join subject s on s.subid = b.subid "
            mStrSQL &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            ' Rows with moneyid 99 are left out here, while TransferBalanceFull reads only those
            ' rows.
            mStrSQL &= vbCrLf & " where b.moneyid<>99 "

            ' yearmon is matched as text made of the four-digit year plus the two-digit period.
            ' For example, period 3 adds the suffix "03".
            mStrSQL &= vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            mStrSQL &= vbCrLf & " ORDER BY 1,2"
        Else
            mStrSQL = "SELECT s.subcode" & AppendColName("AcctCode")
            '取年初开始余额表数据 右键取45行
            mStrSQL &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            mStrSQL &= vbCrLf & ",0" & AppendColName("BegQty")
            mStrSQL &= vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            mStrSQL &= vbCrLf & ",c.name" & AppendColName("FX_CurName")
            mStrSQL &= vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")
            '累计借方 贷方
            mStrSQL &= vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            mStrSQL &= vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")
            mStrSQL &= vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            mStrSQL &= vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            mStrSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            mStrSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
            mStrSQL &= vbCrLf & " FROM balance b inner join subject s on s.subid = b.subid "
            mStrSQL &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            mStrSQL &= vbCrLf & " where b.moneyid<>99 "

            mStrSQL &= vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            mStrSQL &= vbCrLf & " ORDER BY 1,2"
        End If

        Return CurrentTransfer.TranData(mStrSQL)

    End Function
    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod, reading moneyid 99 balance rows
    ''' together with that period's debit and credit. The second TranData argument is False only for
    ''' the first period and True for the rest.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean

        Dim mStrSQL As String = ""
        For pi As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            '取年初开始余额表数据 右键取45行
            mStrSQL = "SELECT s." & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "subcode", "subid") & "" & AppendColName("Code")
            mStrSQL &= vbCrLf & ", " & pi & AppendColName("IntPeriod")


            mStrSQL &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end) " & AppendColName("BegBal")
            mStrSQL &= vbCrLf & ",0" & AppendColName("BegQty")

            mStrSQL &= vbCrLf & " ,debit" & AppendColName("DebitBal")
            mStrSQL &= vbCrLf & " ,credit" & AppendColName("CreditBal")
            mStrSQL &= vbCrLf & " ,0" & AppendColName("DebitQty")
            mStrSQL &= vbCrLf & " ,0" & AppendColName("CreditQty")
            mStrSQL &= vbCrLf & " FROM balance b"
            mStrSQL &= vbCrLf & " inner Join subject s on b.subid=s.subid"
            mStrSQL &= vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(pi, "00") & "'"
            mStrSQL &= vbCrLf & " and b.moneyid=99"
            mStrSQL &= vbCrLf & " order by 1,2"
            If Not CurrentTransfer.TranData(mStrSQL, pi <> CurrentRowItem.BegPeriod) Then Return False
        Next
        ' Returns False as soon as TranData reports a failure for a period, otherwise True.
        Return True
    End Function

    ''' <summary>
    ''' Reads the voucher lines whose creddate lies between the first day of BegPeriod and the last
    ''' day of EndPeriod, as given by the Common helpers. The period number is the month of
    ''' creddate. Lines are ordered by voucher id and then line number, so each voucher's lines stay
    ''' together and in order.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean


        Dim mStrSQL As String = ""
        mStrSQL = "SELECT ''" & AppendColName("Flag")
        mStrSQL &= vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        mStrSQL &= vbCrLf & ",Month(m.creddate)" & AppendColName("IntPeriod")
        mStrSQL &= vbCrLf & ",t.name" & AppendColName("VchGroup")
        mStrSQL &= vbCrLf & ",m.credcode" & AppendColName("GroupNum")
        mStrSQL &= vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")
        ' When subcode exists, each line's subid is mapped to the account's subcode, so the line
        ' codes match the codes sent by TransferAccount.
        mStrSQL &= vbCrLf & "," & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "(select subcode from subject where subid=b.subid)", "b.subid") & "" & AppendColName("AcctCode")
        mStrSQL &= vbCrLf & ",b.brief" & AppendColName("Summary")
        mStrSQL &= vbCrLf & ",b.debit" & AppendColName("DebitBal")
        mStrSQL &= vbCrLf & ",b.credit" & AppendColName("CreditBal")

        mStrSQL &= vbCrLf & ",0" & AppendColName("DebitQty")
        mStrSQL &= vbCrLf & ",0" & AppendColName("CreditQty")
        mStrSQL &= vbCrLf & ",m.billmaker" & AppendColName("MakeUser")
        ' The state is 1 only when the line summary equals the fixed text in this query exactly,
        ' and 0 for every other summary.
        mStrSQL &= vbCrLf & ",case when b.brief ='结转本期损益' then 1 else 0 end " & AppendColName("FX_VchState")

        mStrSQL &= vbCrLf & " ,b.rate" & AppendColName("FX_Rate")
        mStrSQL &= vbCrLf & " ,''" & AppendColName("FX_UnitID")
        mStrSQL &= vbCrLf & " ,''" & AppendColName("FX_Price")
        ' The foreign amount is taken from the side that carries the local amount: rawdebit when
        ' debit is non-zero, otherwise rawcredit.
        mStrSQL &= vbCrLf & " ,case when debit<>0 then rawdebit else rawcredit end " & AppendColName("FX_Amount_s")
        mStrSQL &= vbCrLf & " ,c.moneyid" & AppendColName("FX_CurNO")
        mStrSQL &= vbCrLf & " ,c.name" & AppendColName("FX_CurName")
        mStrSQL &= vbCrLf & " From credence m inner join creditem b on m.credid = b.credid"
        mStrSQL &= vbCrLf & " left join credtype t on m.credtypeid = t.id"
        mStrSQL &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
        mStrSQL &= vbCrLf & " where (m.creddate between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        mStrSQL &= vbCrLf & " and '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        mStrSQL &= vbCrLf & " order by m.credid,b.fenluno"

        TransferVoucher = CurrentTransfer.TranData(mStrSQL)

    End Function
    ''' <summary>
    ''' Goods categories come from goodstype and are ordered by lcode rather than by id.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        TransferICCate = False
        Dim mstrSQL As String
        mstrSQL = ""
        mstrSQL = "SELECT goodstypeid" & AppendColName("ICCode")
        mstrSQL &= vbCrLf & ",Name" & AppendColName("ICName")
        mstrSQL &= vbCrLf & " FROM goodstype"
        mstrSQL &= vbCrLf & " Order by lcode"
        TransferICCate = CurrentTransfer.TranData(mstrSQL)
    End Function

    ''' <summary>
    ''' Passes an empty query; no inventory type rows are selected here.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim retStr As String
        Dim mStrSQL As String = ""
        TransferICType = CurrentTransfer.TranData(mStrSQL)
    End Function
    ''' <summary>
    ''' Goods rows are sent with goodstypeid as the type code and an empty category code. The
    ''' costing type is mapped 1→3 and 2→2, and any other value gives 6.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        TransferICItem = False
        Dim mstrSQL As String
        mstrSQL = ""
        mstrSQL = "SELECT g.code" & AppendColName("ICItemCode")
        mstrSQL &= vbCrLf & ",g.name" & AppendColName("ICItemName")
        mstrSQL &= vbCrLf & ",''" & AppendColName("ICCateCode")
        mstrSQL &= vbCrLf & ",g.goodstypeid" & AppendColName("ICTypeCode")
        mstrSQL &= vbCrLf & ",''" & AppendColName("ICItemModel")
        mstrSQL &= vbCrLf & ",g.unit" & AppendColName("ICItemUnit")
        mstrSQL &= vbCrLf & ",g.aprice" & AppendColName("PlanPrice")
        mstrSQL &= vbCrLf & ",0" & AppendColName("SalePrice")
        mstrSQL &= vbCrLf & ",0" & AppendColName("BuyPrice")
        mstrSQL &= vbCrLf & ",case when INF_COSTINGTYPEID=1 then 3 when INF_COSTINGTYPEID=2 then 2 else 6 end " & AppendColName("PriceFlag")
        mstrSQL &= vbCrLf & " FROM goods g "
        mstrSQL &= vbCrLf & " Order by 1 "
        TransferICItem = CurrentTransfer.TranData(mstrSQL)
    End Function
    ''' <summary>
    ''' Each STORE row gives one stock code and name, ordered by STOREID.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        TransferICStock = False
        Dim mstrSQL As String
        mstrSQL = ""
        mstrSQL = "SELECT STOREID" & AppendColName("ICStockCode")
        mstrSQL &= vbCrLf & ",name " & AppendColName("ICStockName")
        mstrSQL &= vbCrLf & "FROM STORE   Order by 1 "
        TransferICStock = CurrentTransfer.TranData(mstrSQL)
    End Function

    ''' <summary>
    ''' Builds a fixed list of eight business types, codes 001 to 008, each with a flag. The flag is
    ''' 0 for 001, 002 and 008, and 1 for 003 to 007. TransferICList tags its bill rows with the
    ''' same codes.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        TransferICBussType = False
        Dim mstrSQL As String
        mstrSQL = ""

        mstrSQL = "Select '001'" & AppendColName("ICBussCode")
        mstrSQL &= vbCrLf & ",'采购收货单'" & AppendColName("ICBussName")
        mstrSQL &= vbCrLf & ",0" & AppendColName("ICBussTypeFlag")
        mstrSQL &= vbCrLf & " union all  Select '002','现款采购单',0  union all  Select '003','采购退货单',1"
        mstrSQL &= vbCrLf & " union all  Select '004','往来销售单',1  union all  Select '005','现款销售单',1  "
        mstrSQL &= vbCrLf & " union all  Select '006','代销结算单',1  union all  Select '007','POS销售单',1  union all  Select '008','销售退货单',0  Order by 1"
        TransferICBussType = CurrentTransfer.TranData(mstrSQL)

    End Function
    ''' <summary>
    ''' Builds the monthly inventory balance query for BegPeriod to EndPeriod. The layout is chosen
    ''' by an ordinal string compare of the version from GetVersion, so "8.52" and an empty version
    ''' both count as below "8.6". If the tables a layout needs are missing, an empty query is
    ''' passed.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean

        Dim mStrSQL As String = ""
        Dim stversion As String = GetVersion()
        If stversion < "8.6" Then
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GOODSINIT") Then
                mStrSQL = "SELECT  G.MONTHNUM" & AppendColName("ICBalPeriod")
                mStrSQL &= vbCrLf & " , D.CODE " & AppendColName("ICItemCode")
                mStrSQL &= vbCrLf & " ,G.BQTY" & AppendColName("ICBegQty")
                mStrSQL &= vbCrLf & " ,G.BAMOUNT" & AppendColName("ICBegBal")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICSumRecQty")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICSumRecBal")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICSumSendQty")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICSumSendBal")
                ' Below 8.6, the monthly purchase and sale quantities and amounts are summed per
                ' goods from the detail tables by the bill's year and month. The sums are null
                ' when a month has no bills.
                mStrSQL &= vbCrLf & " ,(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM) " & AppendColName("ICRecQty")
                mStrSQL &= vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICRecBal")
                mStrSQL &= vbCrLf & " ,(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendQty")
                mStrSQL &= vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendBal")
                mStrSQL &= vbCrLf & ",G.EQTY" & AppendColName("ICEndQty")
                mStrSQL &= vbCrLf & " ,G.EAMOUNT " & AppendColName("ICEndBal")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICBegDiff")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICSumRecDiff")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICSumSendDiff")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICRecDiff")
                mStrSQL &= vbCrLf & " ,0" & AppendColName("ICSendDiff")
                mStrSQL &= vbCrLf & " ,0  " & AppendColName("ICEndDiff")
                mStrSQL &= vbCrLf & " FROM GOODSINIT G "
                mStrSQL &= vbCrLf & " LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID WHERE G.YEARNUM = " & CurrentRowItem.Year & " and G.MONTHNUM Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & " ORDER BY 1,2 "
            Else
                mStrSQL = ""
            End If
        Else
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "detailbillflow") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GOODS") Then
                mStrSQL = "select monthnum" & AppendColName("ICBalPeriod")
                mStrSQL &= vbCrLf & ",GOODS_CODE" & AppendColName("ICItemCode")
                ' From 8.6 on, balances are worked back from goods.onhand. The opening quantity
                ' takes away the inflows and adds back the outflows of the row's month and later.
                ' For example, onhand 100, inflow 30 and outflow 10 give an opening of 80.
                mStrSQL &= vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                mStrSQL &= vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                mStrSQL &= vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)) " & AppendColName("ICBegQty")
                mStrSQL &= vbCrLf & ",(select onhand*aprice From goods where goodsid=T.goodsid)"
                mStrSQL &= vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                mStrSQL &= vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0) " & AppendColName("ICBegBal")

                mStrSQL &= vbCrLf & ",0" & AppendColName("ICSumRecQty")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICSumRecBal")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICSumSendQty")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICSumSendBal")


                mStrSQL &= vbCrLf & ",(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecQty")
                mStrSQL &= vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecBal")
                mStrSQL &= vbCrLf & ",(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendQty")
                mStrSQL &= vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendBal")
                ' The closing figures use the same back-calculation, but only over months after
                ' the row's month, so the row month's own movement falls between opening and
                ' closing.
                mStrSQL &= vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                mStrSQL &= vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                mStrSQL &= vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndQty")
                mStrSQL &= vbCrLf & ",((select onhand*aprice From goods where goodsid=T.goodsid)"
                mStrSQL &= vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                mStrSQL &= vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndBal")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICBegDiff")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICRecDiff")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICSendDiff")
                mStrSQL &= vbCrLf & ",0" & AppendColName("ICEndDiff")
                ' The derived table t holds one row per year, month and goods that has flow
                ' records within the selected periods. Goods with no flow in a month get no row
                ' for that month.
                mStrSQL &= vbCrLf & " from (SELECT  year(g.billdate) as yearnum,month(g.billdate) as monthnum,g.goodsid,D.CODE AS GOODS_CODE  FROM detailbillflow G  LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID "
                mStrSQL &= vbCrLf & " WHERE year(g.billdate)= " & CurrentRowItem.Year & " and month(g.billdate) Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & "  group by year(g.billdate),month(g.billdate),g.goodsid,D.CODE) as t ORDER BY 1,2  "

            Else
                mStrSQL = ""

            End If
        End If

        TransferICBal = CurrentTransfer.TranData(mStrSQL)
    End Function

    ''' <summary>
    ''' Returns the Version from the first row of ACCINFO when rows are sorted by Version, or an
    ''' empty string when there are no rows. Callers compare the result as text.
    ''' </summary>
    Private Function GetVersion() As String
        Dim mstrSQL As String
        mstrSQL = "select Version "
        mstrSQL &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = mstrSQL
        Dim dt As DataTable
        dt = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(dt) Then Return ""
        Return dt.Rows(0)(0)
    End Function
    ''' <summary>
    ''' Builds one UNION ALL query over the eight bill sources, tagged 001 to 008 as in
    ''' TransferICBussType. For 001 to 003, STOREID goes to the stock column; for 004 to 008, it
    ''' goes to the sending-stock column. Dates are compared as convert style 23 text, yyyy-mm-dd,
    ''' against the range from the Common helpers.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        TransferICList = False
        Dim mstrSQL As String

        Dim stversion As String = GetVersion()
        If stversion < "8.6" Then
            ' Below 8.6 only these four tables are checked; the other bill tables in the union are
            ' assumed to exist. The counterparty comes from Vendor for purchases and from Client
            ' for sales, and the maker comes from the bill's OPERATOR column.
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Recieved") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Goods") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Vendor") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") Then
                mstrSQL = "SELECT null" & AppendColName("ICListID")
                mstrSQL &= vbCrLf & ",Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                mstrSQL &= vbCrLf & ", R.Code " & AppendColName("ICListNo")
                mstrSQL &= vbCrLf & ",Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                mstrSQL &= vbCrLf & ",R.STOREID" & AppendColName("ICStockCode")
                mstrSQL &= vbCrLf & ", ''" & AppendColName("ICSendStockCode")
                mstrSQL &= vbCrLf & ",V.SHORTNAME " & AppendColName("ICCustomName")
                mstrSQL &= vbCrLf & ", G.Code " & AppendColName("ICItemCode")
                mstrSQL &= vbCrLf & ",S.UnitPrice " & AppendColName("ICPrice")
                mstrSQL &= vbCrLf & ",S.UnitQty " & AppendColName("ICQty")
                mstrSQL &= vbCrLf & ",S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                mstrSQL &= vbCrLf & ",0" & AppendColName("ICPlanPrice")
                mstrSQL &= vbCrLf & ",0" & AppendColName("ICPlanAmount")
                mstrSQL &= vbCrLf & ",R.MEMO" & AppendColName("ICSummary")
                mstrSQL &= vbCrLf & ",R.OPERATOR " & AppendColName("ICMaker")
                mstrSQL &= vbCrLf & " FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID" _
                & " where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                & " FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID" _
                & " where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
               & " FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID" _
               & " where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
               & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                & " FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                & " FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                & " FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' POS sales come straight from DetailBillFlow rows with BillType 14, with a fixed
                ' customer text, an empty maker, and OutPrice times Unitqty as the amount.
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS Vendor_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR " _
                & " FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID " _
                & " WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' The final "Order by 2,3,4" applies to the whole union and sorts by type code,
                ' bill number and then bill date.
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                & " FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
            Else
                mstrSQL = ""

            End If
        Else
            ' From 8.6 on, every branch takes its counterparty from client and its maker name from
            ' operator, through opid. The table check now names client and operator instead of
            ' Vendor.
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Recieved") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Goods") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "client") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "operator") Then
                mstrSQL = "SELECT null" & AppendColName("ICListID")
                mstrSQL &= vbCrLf & " ,Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                mstrSQL &= vbCrLf & " , R.Code " & AppendColName("ICListNo")
                mstrSQL &= vbCrLf & " ,Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                mstrSQL &= vbCrLf & " ,R.STOREID" & AppendColName("ICStockCode")
                mstrSQL &= vbCrLf & " , ''" & AppendColName("ICSendStockCode")
                mstrSQL &= vbCrLf & " ,V.SHORTNAME " & AppendColName("ICCustomName")
                mstrSQL &= vbCrLf & " , G.Code " & AppendColName("ICItemCode")
                mstrSQL &= vbCrLf & " ,S.UnitPrice " & AppendColName("ICPrice")
                mstrSQL &= vbCrLf & " ,S.UnitQty " & AppendColName("ICQty")
                mstrSQL &= vbCrLf & " ,S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                mstrSQL &= vbCrLf & " ,0" & AppendColName("ICPlanPrice")
                mstrSQL &= vbCrLf & " ,0" & AppendColName("ICPlanAmount")
                mstrSQL &= vbCrLf & " ,R.MEMO" & AppendColName("ICSummary")
                mstrSQL &= vbCrLf & " ,O.OPNAME " & AppendColName("ICMaker")
                mstrSQL &= vbCrLf & "  FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID " _
                & " LEFT JOIN operator o on o.opid=R.opid where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                & " FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID " _
                & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                            & " FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID " _
                & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                & " FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                & " FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                & " FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS client_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR " _
                & " FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID " _
                & " WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                mstrSQL &= vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                & " FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID " _
                & " LEFT JOIN Client V ON R.ClientId = V.ClientId   LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) _
                & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
            Else
                mstrSQL = ""

            End If
        End If
        TransferICList = CurrentTransfer.TranData(mstrSQL)
    End Function

    ''' <summary>
    ''' Passes an empty query; no purchase rows are selected here.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        TransferIC_Buy = False
        Dim mstrSQL As String
        mstrSQL = ""

        TransferIC_Buy = CurrentTransfer.TranData(mstrSQL)
    End Function

    ''' <summary>
    ''' Passes an empty query; no sales rows are selected here.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        TransferIC_Sale = False
        Dim mstrSQL As String
        mstrSQL = ""

        TransferIC_Sale = CurrentTransfer.TranData(mstrSQL)
    End Function
    ''' <summary>
    ''' Passes an empty query, so wage data is not read, even though a wage check is registered in
    ''' Initial.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        TransferWage = False
        Dim mstrSQL As String
        mstrSQL = ""

        TransferWage = CurrentTransfer.TranData(mstrSQL)
    End Function
    ''' <summary>
    ''' Passes an empty query; no fixed-asset category rows are selected here.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        TransferFA_Cate = False
        Dim mstrSQL As String
        mstrSQL = ""

        TransferFA_Cate = CurrentTransfer.TranData(mstrSQL)
    End Function

    ''' <summary>
    ''' Passes an empty query; no fixed-asset card rows are selected here.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        TransferFA_Card = False
        Dim mstrSQL As String
        mstrSQL = ""

        TransferFA_Card = CurrentTransfer.TranData(mstrSQL)
    End Function
    ''' <summary>
    ''' Passes an empty query and returns TranData's result as is, as the other empty transfers do.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean

        Dim mstrSQL As String
        mstrSQL = ""

        Return CurrentTransfer.TranData(mstrSQL)
    End Function

End Class
