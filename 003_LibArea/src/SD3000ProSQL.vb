' Reads an accounting database on SQL Server and passes it, stage by stage, to the transfer
' machinery inherited from LibFinCollect. Initial sets the provider type and registers checkers.
' InstallResults and GetAccounts find installs and account sets, and GetAccounts gives each item
' its own connection plus start and current year and month values that GetYears and GetPeriods
' read later. Each Transfer* override builds one query, an empty string or base-class SQL, and
' hands it to CurrentTransfer.TranData; the period-bound queries filter by CurrentRowItem.Year,
' BegPeriod and EndPeriod. Several queries choose between column sets by probing the schema with
' SQLOperator.CheckTable or by the Version text in ACCINFO.
Imports Core
Imports Std

Public Class SD3000ProSQL
    Inherits LibFinCollect

    ''' <summary>
    ''' Sets the provider type to SQL Server and fills the four checker lists of CheckService, one
    ''' block per module. The non-empty second arguments match table names that the queries below
    ''' read, such as subject, balance, credence, creditem, currency, goodstype, goods and STORE;
    ''' the other entries pass an empty string.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer

        '总账
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credtype"))

        '进销存
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "goodstype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "STORE"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        '固定资产
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        '工资
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    ''' <summary>
    ''' Returns False unconditionally; nothing in this class makes it True.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds at most one install entry from the registry: the first vendor subkey whose name
    ''' contains a fixed marker text, labelled with the name of that subkey's first child.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim result As List(Of SearchParameter) = Nothing
        '查询1：得到安装目录。
        Dim results As New List(Of SearchParameter)
        Dim path As String = ""
        Dim _month As String
        Dim c As String = ""
        ' Lists the immediate subkeys of a fixed key under HKEY_LOCAL_MACHINE; only these names
        ' are examined, not their values.
        Dim ss() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData")
        For i As Integer = 0 To ss.Length - 1
            c = Common.FormatValue(ss(i), Enums.iDataFormat.tString, Nothing, -1)
            ' The leading and trailing * make Like a contains test, so the formatted subkey name
            ' only has to include the marker text somewhere.
            If c Like "*速达3000Pro本地*" Then
                Dim s() As String
                ' Reads the children of the matched subkey; a matched key with no children adds
                ' nothing, and the loop then goes on to the next vendor subkey.
                s = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\" & ss(i))
                If s.Length > 0 Then
                    ' _month takes the first child's name, which becomes the suffix of the install
                    ' label; Exit For then stops the loop, so the list never holds more than one
                    ' entry.
                    _month = s(0)
                    results.Add(New SearchParameter("速达3000Pro V" & _month, ""))
                    Exit For
                End If
            End If
        Next

        ' When no subkey matches, the method returns an empty list rather than Nothing.
        result = results
        Return result
    End Function

    ''' <summary>
    ''' Finds account-set databases on the server, gives each one a connection and its start and
    ''' current year and month, and returns them as FinRowItem entries. Rows are read by column
    ''' position 0 to 3 whichever branch fills the table, so both branches must produce that layout.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim results As List(Of FinRowItem) = Nothing

        Dim result As New List(Of FinRowItem)
        Dim names As String = ""
        Dim table As DataTable
        ' Replaces CurrentMainConfig.MainConn itself with a provider pointed at master, so any
        ' later use of MainConn, including the per-set connections cloned below, starts from
        ' master.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, "master")
        If MyBase.AccountLoadCate = StdEnum.LoadCate.auto Then
            names = "select name "
            names &= vbCrLf & " from sysdatabases"
            ' upper(name) makes the match independent of the server collation; only databases with
            ' one of these three exact names qualify.
            names &= vbCrLf & " where  upper(name) = 'SD201N_SDACCSET' or upper(name) = 'SD11101N_SDACCSET' or upper(name) = 'SD11102N_SDACCSET'"
            names &= vbCrLf & " order by name"
            CurrentMainConfig.MainConn.CommandText = names
            table = CurrentMainConfig.MainConn.GetDataTable()
            ' An empty result returns Nothing, not an empty list, so callers must handle Nothing.
            If Common.CheckEmpty(table) Then Return results
            names = ""
            For i As Integer = 0 To table.Rows.Count - 1
                ' The separator is added only before the second and later SELECTs, so the combined
                ' text never starts with UNION ALL.
                If i <> 0 Then names &= vbCrLf & vbCrLf & " Union All " & vbCrLf
                names &= vbCrLf & " select "
                ' The first column is a three-digit sequence number; with two databases the rows
                ' get "001" and "002", and these become the item codes.
                names &= vbCrLf & Format(i + 1, "000")
                names &= vbCrLf & ", ACCSETNAME "
                names &= vbCrLf & ", CORPNAME"
                ' The fourth column is the part of the database name before the first "SDAccset",
                ' found by a case-sensitive Split; when the name doesn't contain that exact casing
                ' the whole name is returned.
                names &= vbCrLf & ",'" & Split(table.Rows(i)(0), "SDAccset")(0) & "'"
                names &= vbCrLf & " from " & table.Rows(i)(0) & ".dbo.ACCSET "
            Next
            ' Sorting by the sequence number keeps the order of the first query, which was sorted
            ' by database name.
            names &= vbCrLf & " order by 1"
            CurrentMainConfig.MainConn.CommandText = names
            table = CurrentMainConfig.MainConn.GetDataTable()
        Else
            ' In manual mode the table comes from SQLOperator.GetDataBases with "ACCINFO", and the
            ' DataView filter keeps only rows whose COL1 starts with one of three prefixes;
            ' ToTable copies those rows into a new table.
            table = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "ACCINFO")
            If Not Common.CheckEmpty(table) Then
                table = New DataView(table, "COL1 like 'SD11101N%' or COL1 like 'SD201N%'or COL1 like 'SD11102N%'  ", "", DataViewRowState.CurrentRows).ToTable()
            End If
        End If
        '最后查询创建账套数据
        If Common.CheckEmpty(table) Then Return results
        Dim sqlname As String
        For i As Integer = 0 To table.Rows.Count - 1
            sqlname = table.Rows(i)(1).ToString
            ' The database name is column 1 with the column 3 prefix put in front unless it
            ' already appears inside; for example "ABC" with prefix "P_" becomes "P_ABC", while
            ' "P_ABC" stays as it is. Contains is case-sensitive.
            If Not sqlname.Contains(table.Rows(i)(3)) Then sqlname = table.Rows(i)(3) + sqlname
            '创建数据库连接
            Dim conn As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, (sqlname))
            Dim item As New FinRowItem
            item.Code = table.Rows(i)(0)
            ' Name and CompanyName both take column 2, which is why GetCompanyName returns an
            ' empty string.
            item.Name = table.Rows(i)(2)
            item.CompanyName = table.Rows(i)(2)
            item.ExpPara.Add("DBName", sqlname)
            item.ItemConn = conn
            ' The helper writes the four AcctInfo values back through ByRef arguments; because
            ' these are properties, VB copies the values back into the item after the call. Sets
            ' whose ACCINFO table gives no row are skipped.
            If OnGetKingDeeOption(item, conn, item.AcctInfo_UseYear, item.AcctInfo_UseMonth, item.AcctInfo_CurrentYear, item.AcctInfo_CurrentMonth) = False Then
                Continue For
            End If
            result.Add(item)
        Next

        ' Can be an empty list when every account set was skipped, as against Nothing when no
        ' database was found.
        results = result
        Return results
    End Function

    ''' <summary>帐套信息提取</summary>
    Private Function OnGetKingDeeOption(ByRef r As FinRowItem, ByVal db As DataProvider, ByRef FStartYear As Integer, _
                                           ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer) As Boolean

        ' All four outputs are zeroed first, so on failure the caller's properties are set to 0
        ' rather than keeping earlier values.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        Dim result As Boolean = False
        ' Only the first row returned is used; nothing orders it.
        db.CommandText = "Select curryear,currmon,startdate from accinfo"
        Dim table As DataTable = db.GetDataTable()
        If (Common.CheckEmpty(table)) Then Return result
        ' Start year and start month both come from the one startdate value; a startdate in April
        ' gives FStartPeriod 4, which GetPeriods later uses as the first period of the start year.
        FStartYear = Common.FormatValue(Year(table.Rows(0).Item("startdate")), Enums.iDataFormat.tInt, Nothing, -1)
        FStartPeriod = Common.FormatValue(Month(table.Rows(0).Item("startdate")), Enums.iDataFormat.tInt, Nothing, -1)
        ' The current year and period come from separate integer columns, not from a date.
        FCurrYear = Common.FormatValue(table.Rows(0).Item("curryear"), Enums.iDataFormat.tInt, Nothing, -1)
        FCurrPeriod = Common.FormatValue(table.Rows(0).Item("currmon"), Enums.iDataFormat.tInt, Nothing, -1)
        result = True
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty string; company names are set on each item by GetAccounts instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Lists every year from the year of the earliest startdate through curryear, inclusive, for
    ''' the current account set.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim result As List(Of Integer) = Nothing
        Dim result2 As New List(Of Integer)
        Dim syear, eyear As Integer
        Dim sql1 As String = "select distinct startdate,curryear,Version "
        ' DISTINCT over three columns can give several rows; ORDER BY 1 puts the earliest
        ' startdate first, and only row 0 is read.
        sql1 &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = sql1
        Dim idt As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        ' No ACCINFO row returns Nothing instead of an empty list.
        If Common.CheckEmpty(idt) Then Return result
        syear = Year(Common.FormatValue(idt.Rows(0)(0), Enums.iDataFormat.tDate, Nothing, -1))
        eyear = Common.FormatValue(idt.Rows(0)(1), Enums.iDataFormat.tInt, Nothing, -1)
        ' A start year of 0 or less returns Nothing.
        If syear <= 0 Then Return result
        ' A start year Y with curryear Y+2 gives three entries Y, Y+1 and Y+2; when curryear is
        ' below the start year the loop doesn't run and an empty list is returned.
        For i As Integer = syear To eyear
            result2.Add(i)
        Next

        result = result2
        Return result
    End Function

    ''' <summary>
    ''' Gives the periods offered for CurrentRowItem.Year: from the account set's start month
    ''' through 12 in the start year, and 1 through 12 in any later year up to curryear.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim result As List(Of Integer) = Nothing
        Dim result2 As New List(Of Integer)
        Dim j, s, e As Integer
        Dim sql As String
        Dim dt As Object
        Dim arr As New ArrayList
        j = CurrentRowItem.Year
        ' The same query as GetYears, with the same row-0 rule, so both methods agree on the year
        ' range.
        sql = "select distinct startdate,curryear,Version "
        sql &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = sql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        ' No ACCINFO row returns Nothing.
        If Common.CheckEmpty(dt) Then Return Nothing
        s = Common.FormatValue(Year(dt.Rows(0).Item(0)), Enums.iDataFormat.tInt, Nothing, -1)
        e = Common.FormatValue(dt.Rows(0).Item(1), Enums.iDataFormat.tInt, Nothing, -1)
        ' A selected year outside start year to curryear also returns Nothing; any year that
        ' GetYears offered passes this test.
        If (((j >= s) And (j <= e)) = False) Then Return Nothing
        '开始处理要返回得List<int> ToList;
        If (s = j) Then
            ' AcctInfo_UseMonth was filled by GetAccounts from startdate; a value of 4 gives the
            ' nine periods 4 to 12.
            For i As Integer = CurrentRowItem.AcctInfo_UseMonth To 12
                result2.Add(i)
            Next
        Else
            ' Every year after the start year gets all twelve periods, the current year included,
            ' whatever currmon holds.
            For i As Integer = 1 To 12
                result2.Add(i)
            Next
        End If

        result = result2
        Return result
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' The define rows come unchanged from the base class's GetDefineData.
        Dim hr As Boolean = CurrentTransfer.TranData(MyBase.GetDefineData())

        Return hr
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim result As Boolean = False
        ' Period rows come from the base class's GetPeriodSQL with signpriod and 0; no table of
        ' this database is named here.
        result = CurrentTransfer.TranData(GetPeriodSQL(Enums.ePeriodType.signpriod, 0))
        Return result
    End Function


    ''' <summary>
    ''' No query text is built for projects; the empty string goes straight to TranData, as it does
    ''' for project types below.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Exports the chart of subjects: code, name, first-character category, direction sign and
    ''' currency, one row per subject.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sql As String = ""
        ' The probe picks subcode when subject has that column and subid when it doesn't;
        ' TransferBalance, TransferBalanceFull and TransferVoucher use the same probe, so account
        ' codes agree across all their outputs.
        sql = " SELECT  " & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & AppendColName("AcctCode")

        sql &= vbCrLf & " ,a.name" & AppendColName("AcctName")
        ' The category is the first character of the code, so a code "1001" gives category "1".
        sql &= vbCrLf & ",left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) " & AppendColName("AcctCate")

        ' Only dcflag 'T' gives 1; any other value, NULL included, gives -1.
        sql &= vbCrLf & ",case when a.dcflag = 'T' then 1 else -1 end" & AppendColName("AcctDC")
        sql &= vbCrLf & ",0 " & AppendColName("AcctProjCount")


        ' When hswbflag is 2 the currency comes from the first currency row whose moneyid is
        ' neither 0 nor 99; TOP 1 without ORDER BY leaves the choice of row to the server.
        sql &= vbCrLf & " ,case when a.hswbflag<>2 then c.name else (select top 1 name from currency where moneyid<>0 and moneyid<>99) end" & AppendColName("FX_WBBZ")
        ' This rate column has no AppendColName alias, so it is placed only by its position after
        ' FX_WBBZ, and the same fallback rule applies to it.
        sql &= vbCrLf & " ,case when a.hswbflag<>2 then c.rate else (select top 1 rate from currency where moneyid<>0 and moneyid<>99) end"
        sql &= vbCrLf & " ,0" & AppendColName("FX_SFSLHS")
        sql &= vbCrLf & " ,''" & AppendColName("FX_SLHSUnit")

        sql &= vbCrLf & " ,0" & AppendColName("FX_SFQMTH")


        sql &= vbCrLf & " FROM subject as a"
        ' The LEFT JOIN keeps subjects without a currency match; c.name and c.rate are then NULL
        ' unless the hswbflag fallback applies.
        sql &= vbCrLf & " left join currency c on a.moneyid=c.moneyid "
        sql &= vbCrLf & " Order By 1 "
        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Exports the opening balance of each subject for CurrentRowItem.BegPeriod only, with
    ''' foreign-currency and year-to-date figures. The two branches differ only in the first column,
    ''' subid or subcode, chosen by the same schema probe as TransferAccount.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sql As String = ""

        If Not SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") Then
            sql = "SELECT b.subid" & AppendColName("AcctCode")
            ' Debit minus credit, signed by the subject's direction: bdebit 500 and bcredit 200
            ' give 300 when dcflag is 'T' and -300 otherwise. ISNULL turns a missing side into 0.
            sql &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            sql &= vbCrLf & ",0" & AppendColName("BegQty")

            sql &= vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            sql &= vbCrLf & ",c.name" & AppendColName("FX_CurName")
            sql &= vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")
            ' Year-to-date totals are the y-prefixed amount minus the same period's amount: ydebit
            ' 900 with debit 100 gives 800.
            sql &= vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            sql &= vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")

            sql &= vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            sql &= vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            sql &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            sql &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")

            sql &= vbCrLf & " FROM balance b inner join subject s on s.subid = b.subid "
            sql &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            ' Rows with moneyid 99 are left out here, while TransferBalanceFull reads only those
            ' rows.
            sql &= vbCrLf & " where b.moneyid<>99 "
            ' yearmon is matched as text: a four-digit year followed by a two-digit period, so
            ' period 3 adds "03".
            sql &= vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            ' Rows are ordered by code and then by the balance value.
            sql &= vbCrLf & " ORDER BY 1,2"
        Else
            ' Same query as the branch above except that the code comes from s.subcode; keep the
            ' two in step when changing either.
            sql = "SELECT s.subcode" & AppendColName("AcctCode")
            sql &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            sql &= vbCrLf & ",0" & AppendColName("BegQty")

            sql &= vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            sql &= vbCrLf & ",c.name" & AppendColName("FX_CurName")
            sql &= vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")
            sql &= vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            sql &= vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")
            sql &= vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            sql &= vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            sql &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            sql &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
            sql &= vbCrLf & " FROM balance b inner join subject s on s.subid = b.subid "
            sql &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            sql &= vbCrLf & " where b.moneyid<>99 "
            sql &= vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            sql &= vbCrLf & " ORDER BY 1,2"
        End If

        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Exports per-period balances for every period from BegPeriod to EndPeriod, sending one query
    ''' per period in ascending order.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sql As String = ""
        Dim BegPeriod As Integer = CurrentRowItem.BegPeriod
        Dim EndPeriod As Integer = CurrentRowItem.EndPeriod
        ' BegPeriod 1 and EndPeriod 3 give three queries; no query runs when BegPeriod is greater
        ' than EndPeriod.
        For i As Integer = BegPeriod To EndPeriod
            ' The schema probe runs again on each pass, so each period costs one extra round trip.
            sql = "SELECT s." & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "subcode", "subid") & "" & AppendColName("Code")
            ' The period number is written into the query as a literal, so every row of one query
            ' carries the same IntPeriod.
            sql &= vbCrLf & ", " & i & AppendColName("IntPeriod")
            sql &= vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end) " & AppendColName("BegBal")
            sql &= vbCrLf & ",0" & AppendColName("BegQty")
            ' debit and credit are the period's own movements, shown beside the signed opening
            ' balance.
            sql &= vbCrLf & " ,debit" & AppendColName("DebitBal")
            sql &= vbCrLf & " ,credit" & AppendColName("CreditBal")
            sql &= vbCrLf & " ,0" & AppendColName("DebitQty")
            sql &= vbCrLf & " ,0" & AppendColName("CreditQty")


            sql &= vbCrLf & " FROM balance b"
            sql &= vbCrLf & " inner Join subject s on b.subid=s.subid"
            sql &= vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(i, "00") & "'"
            ' Only moneyid 99 rows are read, the reverse of the filter in TransferBalance.
            sql &= vbCrLf & " and b.moneyid=99"
            sql &= vbCrLf & " order by 1,2"
            ' The first period uses the one-argument TranData call and every later period passes
            ' True as the second argument; if the first call fails nothing further is sent.
            If i = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(sql) Then Return False
            Else
                If Not CurrentTransfer.TranData(sql, True) Then Return False
            End If
        Next
        ' Returns False as soon as a TranData call fails. It returns True when every call
        ' succeeds, and also when BegPeriod is greater than EndPeriod and no query runs.
        Return True
    End Function

    ''' <summary>
    ''' Exports voucher lines from credence headers and creditem lines dated between the start of
    ''' BegPeriod and the end of EndPeriod of CurrentRowItem.Year.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean

        Dim sql As String = ""
        sql = "SELECT ''" & AppendColName("Flag")
        sql &= vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        ' IntPeriod is the calendar month of the voucher date, not a stored period value.
        sql &= vbCrLf & ",Month(m.creddate)" & AppendColName("IntPeriod")
        sql &= vbCrLf & ",t.name" & AppendColName("VchGroup")
        sql &= vbCrLf & ",m.credcode" & AppendColName("GroupNum")
        sql &= vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")
        sql &= vbCrLf & ","
        ' With subcode present, a scalar subquery looks up the code for the line's subid; an
        ' unmatched subid yields NULL.
        sql &= IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "(select subcode from subject where subid=b.subid)", "b.subid") & ""
        sql &= AppendColName("AcctCode")
        sql &= vbCrLf & ",b.brief" & AppendColName("Summary")
        sql &= vbCrLf & ",b.debit" & AppendColName("DebitBal")
        sql &= vbCrLf & ",b.credit" & AppendColName("CreditBal")
        sql &= vbCrLf & ",0" & AppendColName("DebitQty")
        sql &= vbCrLf & ",0" & AppendColName("CreditQty")
        sql &= vbCrLf & ",m.billmaker" & AppendColName("MakeUser")

        ' FX_VchState is 1 only for lines whose summary equals the fixed text exactly; any other
        ' summary gives 0.
        sql &= vbCrLf & ",case when b.brief ='结转本期损益' then 1 else 0 end " & AppendColName("FX_VchState")
        sql &= vbCrLf & " ,b.rate" & AppendColName("FX_Rate")
        sql &= vbCrLf & " ,''" & AppendColName("FX_UnitID")
        sql &= vbCrLf & " ,''" & AppendColName("FX_Price")
        ' The raw amount follows the side: rawdebit when debit is non-zero, otherwise rawcredit,
        ' so a line with zero debit and zero credit takes rawcredit.
        sql &= vbCrLf & " ,case when debit<>0 then rawdebit else rawcredit end " & AppendColName("FX_Amount_s")
        sql &= vbCrLf & " ,c.moneyid" & AppendColName("FX_CurNO")
        sql &= vbCrLf & " ,c.name" & AppendColName("FX_CurName")
        sql &= vbCrLf & " From credence m inner join creditem b on m.credid = b.credid"
        ' LEFT JOINs keep lines whose voucher type or currency has no match; those columns are
        ' then NULL.
        sql &= vbCrLf & " left join credtype t on m.credtypeid = t.id"
        sql &= vbCrLf & " left join currency c on b.moneyid=c.moneyid"
        ' The bounds are quoted literals from Common.GetBegDate and Common.GetEndDate with third
        ' argument 0; BETWEEN includes both ends.
        sql &= vbCrLf & " where (m.creddate between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        sql &= vbCrLf & " and '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        ' Sorting by credid and then fenluno keeps each voucher's lines together in entry order.
        sql &= vbCrLf & " order by m.credid,b.fenluno"

        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim sql As String = ""

        sql = "SELECT goodstypeid" & AppendColName("ICCode")
        sql &= vbCrLf & ",Name" & AppendColName("ICName")
        sql &= vbCrLf & " FROM goodstype"
        ' Categories are sorted by lcode, not by the exported goodstypeid.
        sql &= vbCrLf & " Order by lcode"

        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sql As String = ""

        ' No query text is built for inventory types; the empty string goes straight to TranData.
        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Exports goods master rows; goodstypeid goes into ICTypeCode, the same id that TransferICCate
    ''' emits as ICCode, while ICCateCode stays empty.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sql As String = ""

        sql = "SELECT g.code" & AppendColName("ICItemCode")
        sql &= vbCrLf & ",g.name" & AppendColName("ICItemName")
        sql &= vbCrLf & ",''" & AppendColName("ICCateCode")
        sql &= vbCrLf & ",g.goodstypeid" & AppendColName("ICTypeCode")
        sql &= vbCrLf & ",''" & AppendColName("ICItemModel")
        sql &= vbCrLf & ",g.unit" & AppendColName("ICItemUnit")
        sql &= vbCrLf & ",g.aprice" & AppendColName("PlanPrice")
        sql &= vbCrLf & ",0" & AppendColName("SalePrice")
        sql &= vbCrLf & ",0" & AppendColName("BuyPrice")
        ' Costing type 1 maps to 3, 2 maps to 2, and any other value, NULL included, maps to 6.
        sql &= vbCrLf & ",case when INF_COSTINGTYPEID=1 then 3 when INF_COSTINGTYPEID=2 then 2 else 6 end " & AppendColName("PriceFlag")
        sql &= vbCrLf & " FROM goods g "
        sql &= vbCrLf & " Order by 1 "

        Return CurrentTransfer.TranData(sql)

    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sql As String = ""

        ' Stores are exported by STOREID, the same column that the TransferICList queries put into
        ' the stock-code columns.
        sql = "SELECT STOREID" & AppendColName("ICStockCode")
        sql &= vbCrLf & ",name " & AppendColName("ICStockName")
        sql &= vbCrLf & "FROM STORE   Order by 1 "
        Return CurrentTransfer.TranData(sql)

    End Function

    ''' <summary>
    ''' Returns eight constant rows with codes 001 to 008, which match the literal type codes in
    ''' each TransferICList branch.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sql As String = ""

        sql = "Select '001'" & AppendColName("ICBussCode")
        sql &= vbCrLf & ",'采购收货单'" & AppendColName("ICBussName")
        sql &= vbCrLf & ",0" & AppendColName("ICBussTypeFlag")
        ' The UNION ALL rows take their column names from the first SELECT by position; flag 0 is
        ' given to 001, 002 and 008 and flag 1 to all the others.
        sql &= vbCrLf & " union all  Select '002','现款采购单',0  union all  Select '003','采购退货单',1"
        sql &= vbCrLf & " union all  Select '004','往来销售单',1  union all  Select '005','现款销售单',1  "
        sql &= vbCrLf & " union all  Select '006','代销结算单',1  union all  Select '007','POS销售单',1  union all  Select '008','销售退货单',0  Order by 1"
        Return CurrentTransfer.TranData(sql)

    End Function

    ''' <summary>
    ''' Exports monthly inventory balances per goods item for CurrentRowItem.Year, periods BegPeriod
    ''' to EndPeriod, from GOODSINIT or from detailbillflow depending on the ACCINFO version.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sql As String = ""
        Dim hr As Boolean
        Dim vs As String = GetVersion()
        ' Versions are compared as strings: "8.5" takes the GOODSINIT branch and "8.6" the
        ' detailbillflow branch. An empty version from GetVersion also takes the GOODSINIT branch.
        If vs < "8.6" Then
            ' Without a GOODSINIT table the query text stays empty and that empty string is what
            ' TranData receives.
            hr = SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GOODSINIT")
            If hr Then
                sql = "SELECT  G.MONTHNUM" & AppendColName("ICBalPeriod")
                sql &= vbCrLf & " , D.CODE " & AppendColName("ICItemCode")
                sql &= vbCrLf & " ,G.BQTY" & AppendColName("ICBegQty")
                sql &= vbCrLf & " ,G.BAMOUNT" & AppendColName("ICBegBal")
                sql &= vbCrLf & " ,0" & AppendColName("ICSumRecQty")
                sql &= vbCrLf & " ,0" & AppendColName("ICSumRecBal")
                sql &= vbCrLf & " ,0" & AppendColName("ICSumSendQty")
                sql &= vbCrLf & " ,0" & AppendColName("ICSumSendBal")
                ' Each receipt and issue figure is a correlated subquery matching goods, year and
                ' month of the GOODSINIT row; SUM over no matching bills gives NULL, not 0.
                sql &= vbCrLf & " ,(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM) " & AppendColName("ICRecQty")
                sql &= vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICRecBal")
                sql &= vbCrLf & " ,(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendQty")
                sql &= vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendBal")

                sql &= vbCrLf & ",G.EQTY" & AppendColName("ICEndQty")
                sql &= vbCrLf & " ,G.EAMOUNT " & AppendColName("ICEndBal")
                sql &= vbCrLf & " ,0" & AppendColName("ICBegDiff")
                sql &= vbCrLf & " ,0" & AppendColName("ICSumRecDiff")
                sql &= vbCrLf & " ,0" & AppendColName("ICSumSendDiff")
                sql &= vbCrLf & " ,0" & AppendColName("ICRecDiff")
                sql &= vbCrLf & " ,0" & AppendColName("ICSendDiff")
                sql &= vbCrLf & " ,0  " & AppendColName("ICEndDiff")
                sql &= vbCrLf & " FROM GOODSINIT G "
                ' The LEFT JOIN keeps GOODSINIT rows without a GOODS match, with a NULL item code;
                ' year and month bounds are written in as literals.
                sql &= vbCrLf & " LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID WHERE G.YEARNUM = " & CurrentRowItem.Year & " and G.MONTHNUM Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & " ORDER BY 1,2 "
            Else
                sql = ""
            End If
        Else
            ' This branch needs both detailbillflow and GOODS; if either table is absent the query
            ' text is empty.
            hr = SQLOperator.CheckTable(CurrentRowItem.ItemConn, "detailbillflow") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GOODS")
            If hr Then
                sql = "select monthnum" & AppendColName("ICBalPeriod")
                sql &= vbCrLf & ",GOODS_CODE" & AppendColName("ICItemCode")
                ' Beginning quantity is worked backward from the current on-hand figure: on-hand
                ' 100, inflows 30 and outflows 10 from flows in this month or later give 100 - 30
                ' + 10 = 80.
                sql &= vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                sql &= vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                sql &= vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)) " & AppendColName("ICBegQty")
                ' Beginning value uses the same backward rule with onhand*aprice and the amount
                ' columns in place of the quantities.
                sql &= vbCrLf & ",(select onhand*aprice From goods where goodsid=T.goodsid)"
                sql &= vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                sql &= vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0) " & AppendColName("ICBegBal")
                sql &= vbCrLf & ",0" & AppendColName("ICSumRecQty")
                sql &= vbCrLf & ",0" & AppendColName("ICSumRecBal")
                sql &= vbCrLf & ",0" & AppendColName("ICSumSendQty")
                sql &= vbCrLf & ",0" & AppendColName("ICSumSendBal")

                sql &= vbCrLf & ",(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecQty")
                sql &= vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecBal")
                sql &= vbCrLf & ",(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendQty")
                sql &= vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendBal")


                ' Ending figures use only flows from months after the row's month (> instead of
                ' >=), so ending minus beginning equals that month's own inflows minus its
                ' outflows.
                sql &= vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                sql &= vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                sql &= vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndQty")
                sql &= vbCrLf & ",((select onhand*aprice From goods where goodsid=T.goodsid)"
                sql &= vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                sql &= vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndBal")
                sql &= vbCrLf & ",0" & AppendColName("ICBegDiff")
                sql &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                sql &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                sql &= vbCrLf & ",0" & AppendColName("ICRecDiff")
                sql &= vbCrLf & ",0" & AppendColName("ICSendDiff")
                sql &= vbCrLf & ",0" & AppendColName("ICEndDiff")
                ' The derived table t has one row per year, month and goods item that has flow
                ' rows in the range; a month without flows for an item gets no balance row.
                sql &= vbCrLf & " from (SELECT  year(g.billdate) as yearnum,month(g.billdate) as monthnum,g.goodsid,D.CODE AS GOODS_CODE  FROM detailbillflow G  LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID "
                sql &= vbCrLf & " WHERE year(g.billdate)= " & CurrentRowItem.Year & " and month(g.billdate) Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & "  group by year(g.billdate),month(g.billdate),g.goodsid,D.CODE) as t ORDER BY 1,2  "
            Else
                sql = ""
            End If

        End If

        Return CurrentTransfer.TranData(sql)

    End Function
    ''' <summary>
    ''' Returns the Version of the first ACCINFO row in ascending Version order, or an empty string
    ''' when there is no row; TransferICBal and TransferICList each call it, so each costs one extra
    ''' query.
    ''' </summary>
    Private Function GetVersion() As String
        Dim sql1 As String = "select Version "
        sql1 &= vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = sql1
        Dim idt As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(idt) Then Return ""

        Return idt.Rows(0)(0)
    End Function
    ''' <summary>
    ''' Exports inventory documents of eight kinds, tagged 001 to 008 as in TransferICBussType,
    ''' within the BegPeriod to EndPeriod date range. The version string chooses between two table
    ''' layouts.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sql As String = ""
        Dim vs As String = GetVersion()
        Dim hr As Boolean
        ' Same string comparison as TransferICBal, so both always take the matching branch for a
        ' given database.
        If vs < "8.6" Then
            ' The old layout needs Recieved, Goods, Vendor and RcvdDetail; if any is missing the
            ' query text stays empty.
            hr = SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Recieved") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Goods") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Vendor") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "RcvdDetail")
            If hr Then
                ' Only this first SELECT sets output names through AppendColName; the later UNION
                ' ALL parts line up by position, and their own aliases are ignored.
                sql = "SELECT null" & AppendColName("ICListID")
                sql &= vbCrLf & ",Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                sql &= vbCrLf & ", R.Code " & AppendColName("ICListNo")
                sql &= vbCrLf & ",Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                ' Purchase kinds 001 to 003 put STOREID in ICStockCode; sales kinds 004 to 008 put
                ' an empty string there and STOREID in ICSendStockCode.
                sql &= vbCrLf & ",R.STOREID" & AppendColName("ICStockCode")
                sql &= vbCrLf & ", ''" & AppendColName("ICSendStockCode")
                sql &= vbCrLf & ",V.SHORTNAME " & AppendColName("ICCustomName")
                sql &= vbCrLf & ", G.Code " & AppendColName("ICItemCode")
                sql &= vbCrLf & ",S.UnitPrice " & AppendColName("ICPrice")
                sql &= vbCrLf & ",S.UnitQty " & AppendColName("ICQty")
                sql &= vbCrLf & ",S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                sql &= vbCrLf & ",0" & AppendColName("ICPlanPrice")
                sql &= vbCrLf & ",0" & AppendColName("ICPlanAmount")
                sql &= vbCrLf & ",R.MEMO" & AppendColName("ICSummary")
                sql &= vbCrLf & ",R.OPERATOR " & AppendColName("ICMaker")
                ' The bill date is turned into style-23 text (yyyy-mm-dd) and compared as a string
                ' against the GetBegDate and GetEndDate literals; BETWEEN includes both ends.
                sql &= vbCrLf & " FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' Kind 007 comes straight from DetailBillFlow rows with BillType 14, with fixed
                ' text as customer and summary and an empty maker.
                sql &= vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS Vendor_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR  FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' The final ORDER BY applies to the whole union: by type code, then document
                ' number, then date.
                sql &= vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
            Else
                sql = ""
            End If
        Else
            ' The newer layout checks Recieved, RcvdDetail, Goods, client and operator; if any is
            ' missing the query text stays empty.
            hr = SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Recieved") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Goods") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "client") And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "operator")
            If hr Then
                sql = "SELECT null" & AppendColName("ICListID")
                sql &= vbCrLf & " ,Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                sql &= vbCrLf & " , R.Code " & AppendColName("ICListNo")
                sql &= vbCrLf & " ,Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                sql &= vbCrLf & " ,R.STOREID" & AppendColName("ICStockCode")
                sql &= vbCrLf & " , ''" & AppendColName("ICSendStockCode")
                sql &= vbCrLf & " ,V.SHORTNAME " & AppendColName("ICCustomName")
                sql &= vbCrLf & " , G.Code " & AppendColName("ICItemCode")
                sql &= vbCrLf & " ,S.UnitPrice " & AppendColName("ICPrice")
                sql &= vbCrLf & " ,S.UnitQty " & AppendColName("ICQty")
                sql &= vbCrLf & " ,S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                sql &= vbCrLf & " ,0" & AppendColName("ICPlanPrice")
                sql &= vbCrLf & " ,0" & AppendColName("ICPlanAmount")
                sql &= vbCrLf & " ,R.MEMO" & AppendColName("ICSummary")
                ' The maker now comes from operator.OPNAME through R.opid instead of a column of
                ' the document header.
                sql &= vbCrLf & " ,O.OPNAME " & AppendColName("ICMaker")
                ' Here purchase documents also join client for the counterparty name; the LEFT
                ' JOIN on operator leaves the maker NULL when opid has no match.
                sql &= vbCrLf & "  FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID  LEFT JOIN operator o on o.opid=R.opid where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                sql &= vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' Kind 007 keeps the same fixed texts as in the old layout and joins neither
                ' client nor operator.
                sql &= vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS client_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR  FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                ' Same union-wide ordering as the old layout: type code, document number, date.
                sql &= vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId   LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
            Else
                sql = ""
            End If

        End If

        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' No query text is built for purchase detail; the empty string goes straight to TranData, as
    ''' it also does for sales detail below.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sql As String = ""


        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sql As String = ""


        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Wage data gets no query text either, although a wage checker is registered in Initial.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' The three fixed-asset transfers all pass an empty query string, while Initial still
    ''' registers fixed-asset checkers.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)
    End Function
End Class
