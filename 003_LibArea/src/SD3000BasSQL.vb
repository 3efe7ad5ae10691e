' Reads a SQL Server accounting database and feeds it, one data category at a time, into the
' LibFinCollect collection framework. Initial registers checker entries. InstallResults and
' GetAccounts locate the installation and its account sets. GetYears and GetPeriods derive the
' selectable years and months. The Transfer methods each build one SELECT and hand it to
' CurrentTransfer.TranData. GetAccounts first points MainConn at master and then gives every
' FinRowItem its own connection in ItemConn; every later query runs on CurrentRowItem.ItemConn.
' Many queries branch on whether subject has a subcode column, or on the Version text read from
' ACCINFO.
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Core.SQLOperator
Imports Std
Imports Std.StdEnum
Imports Core.DataProvider

''' <summary>
''' Overrides the LibFinCollect hooks for one source database layout. Column labels come from
''' AppendColName, and filters use CurrentRowItem's Year, BegPeriod and EndPeriod.
''' </summary>
Public Class SD3000BasSQL
    Inherits LibFinCollect

    ''' <summary>
    ''' Sets the database type to SQL Server, then fills the GLChecker, ICChecker, FAChecker and
    ''' WageChecker lists. Each entry pairs a numeric code with a table name or an empty string. The
    ''' same code can appear several times with different tables; code 106, for example, is added
    ''' five times.
    ''' </summary>
    Protected Overrides Sub Initial()
        '-----------------------------------设置属性----------------------------------------------
        CurrentMainConfig.DataBaseType = DbCate.SQLServer

        '----------------------------设置检查方法-------------------------------
        '总账
        '基本档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "subject"))
        ' The currency table named here is the one TransferAccount and TransferVoucher left-join
        ' for currency names and rates.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "balance"))

        '凭证期间
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        '科目期初
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        '科目余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))
        '凭证表
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "subject"))
        ' credence, creditem and credtype are the header, line and type tables that
        ' TransferVoucher joins.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credtype"))

        '进销存
        '基本档案
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        '期初结存
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        '收发单数
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))

        ' goodstype, goods and STORE are the tables that TransferICCate, TransferICItem and
        ' TransferICStock read.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "goodstype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "STORE"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        '固定资产
        '基础档案
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        '固定资产卡片
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        '固定资产折旧
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        '工资
        '工资发放表
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Enumerates the subkeys of a fixed LocalMachine registry path and keeps the first one whose
    ''' trimmed name matches the Like pattern and has at least one child subkey. The entry's text is
    ''' the trimmed name plus " V" plus the first child's name, so a key "X" with first child "Y"
    ''' yields "X VY". The result holds at most one SearchParameter and is an empty list when
    ''' nothing matches.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim result As List(Of SearchParameter) = Nothing
        Dim lstResult As New List(Of SearchParameter)
        Dim strDir As String = ""

        Dim sitem As String = ""
        ' The child path below is built from the untrimmed item, so it still addresses the real
        ' key even when trimming changed the display name.
        For Each item As String In RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData")
            sitem = FormatValue(item, iDataFormat.wcs_TrimString)
            If sitem Like "*速达3000*" Then
                Dim ver As String() = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\" & item)
                If ver.Length > 0 Then
                    strDir = ver(0)
                    lstResult.Add(New SearchParameter(sitem & " V" & strDir, ""))
                    ' Stops at the first match that has children; a matching key without children
                    ' is passed over and the scan continues.
                    Exit For
                End If
            End If
        Next
        result = lstResult
        Return result
    End Function

    ''' <summary>
    ''' Lists account sets in one of two ways. Each candidate becomes a FinRowItem with its own
    ''' connection, and it is kept only if OnGetKingDeeOption can read its accinfo row. The function
    ''' returns Nothing when no candidate database is found.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim Result As List(Of FinRowItem) = Nothing
        Dim TempDB As DataProvider
        Dim i As Integer
        Dim lstAccount As New List(Of FinRowItem)
        Dim strSQL As String = ""
        ' Replaces MainConn itself with a provider on master, so sysdatabases can be queried. Any
        ' later use of MainConn, including the per-item providers below, starts from this master
        ' connection.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, "master")

        Dim dtAccount As DataTable
        Dim sName As String
        Dim newitem As FinRowItem
        ' DBCollection mode finds the account-set database by an exact upper-cased name match in
        ' sysdatabases.
        If AccountLoadCate = LoadCate.DBCollection Then
            strSQL = "select name "
            strSQL += vbCrLf & " from sysdatabases"
            strSQL += vbCrLf & " where  upper(name) = 'SD10001N_SDACCSET' "
            strSQL += vbCrLf & " order by name"

            CurrentMainConfig.MainConn.CommandText = strSQL
            dtAccount = CurrentMainConfig.MainConn.GetDataTable
            ' No matching database means Exit Function, which leaves the return value as Nothing.
            If CheckEmpty(dtAccount) Then Exit Function

            strSQL = ""
            ' Builds one SELECT per matched database, joined by UNION ALL. Each SELECT reads
            ' ACCSETNAME and CORPNAME from that database's ACCSET table, plus a literal sequence
            ' code and a literal name prefix. The result columns are 0 code, 1 ACCSETNAME, 2
            ' CORPNAME and 3 prefix, which is the order the loop at the end relies on.
            For i = 0 To dtAccount.Rows.Count - 1
                ' A separator is added before every SELECT except the first, so the statement
                ' never starts with UNION ALL.
                If Not i = 0 Then strSQL += vbCrLf & vbCrLf & " Union All " & vbCrLf
                strSQL += vbCrLf & " select "
                ' The row index becomes a three-digit literal code: index 0 gives "001" and index
                ' 11 gives "012". ORDER BY 1 then sorts on it.
                strSQL += vbCrLf & Format(i + 1, "000")
                strSQL += vbCrLf & ", ACCSETNAME "
                strSQL += vbCrLf & ", CORPNAME"
                ' Split is case-sensitive here. The prefix is cut off only when the stored name
                ' contains that exact casing; otherwise the whole database name is returned as
                ' column 3.
                strSQL += vbCrLf & ",'" & Split(dtAccount.Rows(i)(0), "SDAccset")(0) & "'"
                strSQL &= vbCrLf & " from " & dtAccount.Rows(i)(0) & ".dbo.ACCSET "
            Next
            strSQL += vbCrLf & " order by 1"
            CurrentMainConfig.MainConn.CommandText = strSQL
            dtAccount = CurrentMainConfig.MainConn.GetDataTable
        Else
            ' In the other mode, rows come from SQLOperator.GetDataBases for ACCINFO and are
            ' narrowed to those whose COL1 starts with the given literal.
            dtAccount = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "ACCINFO")
            If Not CheckEmpty(dtAccount) Then
                dtAccount = New DataView(dtAccount, "COL1 like 'SDSD10001N%' ", "", DataViewRowState.CurrentRows).ToTable
            End If
        End If
        ' Both modes end here with Nothing if no rows remain.
        If CheckEmpty(dtAccount) Then Exit Function
        ' Builds each database name from column 1 and makes sure it contains column 3. With column
        ' 1 "ABC" and column 3 "P", sName becomes "PABC"; with column 1 "PABC" it stays as is.
        For i = 0 To dtAccount.Rows.Count - 1
            sName = dtAccount.Rows(i)(1).ToString
            If Not sName.Contains(dtAccount.Rows(i)(3)) Then
                sName = dtAccount.Rows(i)(3) + sName
            End If
            ' Each item gets its own provider, derived from the master MainConn with the database
            ' switched to sName. Later queries for that item run through ItemConn.
            TempDB = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, sName)
            newitem = New FinRowItem
            newitem.Code = dtAccount.Rows(i)(0)
            ' Name and CompanyName are both filled from column 2.
            newitem.Name = dtAccount.Rows(i)(2)
            newitem.CompanyName = dtAccount.Rows(i)(2)
            newitem.ExpPara.Add("DBName", sName)
            newitem.ItemConn = TempDB
            ' The item's start and current year and month are filled through the ByRef arguments.
            ' An item whose accinfo table is empty is skipped rather than added.
            If OnGetKingDeeOption(newitem, TempDB, newitem.AcctInfo_UseYear, newitem.AcctInfo_UseMonth, newitem.AcctInfo_CurrentYear, newitem.AcctInfo_CurrentMonth) = False Then Continue For
            lstAccount.Add(newitem)
        Next
        Result = lstAccount
        Return Result
    End Function

    ''' <summary>
    ''' Sets all four outputs to 0 first, so a False result always leaves zeros. It then reads the
    ''' first accinfo row. Start year and month come from startdate; current year and month come
    ''' from curryear and currmon. A startdate in month 4 of year Y gives FStartYear Y and
    ''' FStartPeriod 4.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByRef r As FinRowItem, db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer) As Boolean
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        OnGetKingDeeOption = False
        Const sql = "Select curryear,currmon,startdate from accinfo"
        db.CommandText = sql
        Dim dt As DataTable = db.GetDataTable
        ' An empty accinfo means False, and the caller drops the account set.
        If CheckEmpty(dt) Then Return False
        FStartYear = FormatValue(Year(CDate(dt.Rows(0)("startdate"))), iDataFormat.wcs_Int)
        FStartPeriod = FormatValue(Month(CDate(dt.Rows(0)("startdate"))), iDataFormat.wcs_Int)
        FCurrYear = FormatValue(dt.Rows(0)("curryear"), iDataFormat.wcs_Int)
        FCurrPeriod = FormatValue(dt.Rows(0)("currmon"), iDataFormat.wcs_Int)
        OnGetKingDeeOption = True
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Reads ACCINFO sorted by startdate and uses only the first row. It returns every year from
    ''' startdate's year to curryear, inclusive: a start year of 2016 with curryear 2018 gives 2016,
    ''' 2017 and 2018. The list is empty when curryear is below the start year. The function returns
    ''' Nothing when the table is empty or the start year is not positive.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim Result As List(Of Integer) = Nothing
        Dim iYear As Integer
        Dim iNowYear As Integer

        Dim lstYear As New List(Of Integer)

        Dim strSQL As String = "select distinct startdate,curryear,Version "
        strSQL += vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = strSQL
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        Dim i, n As Integer
        If CheckEmpty(dt) Then Exit Function
        ' FormatValue turns column 0 into a date before its year is taken; a result of zero or
        ' less stops the method below.
        iYear = Year(FormatValue(dt.Rows(0)(0), iDataFormat.DateTime))
        iNowYear = FormatValue(dt.Rows(0)(1), iDataFormat.wcs_Int)
        If iYear <= 0 Then Exit Function
        For i = iYear To iNowYear
            lstYear.Add(i)
        Next
        Result = lstYear

        Return Result
    End Function

    ''' <summary>
    ''' BegMonth receives the year of startdate and EndMonth receives curryear, from the same first
    ''' ACCINFO row that GetYears uses. A selected year outside that span returns Nothing.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim Result As List(Of Integer) = Nothing
        Dim BegMonth, EndMonth, nYear As Integer
        Dim i As Integer
        Dim lstPeriod As New List(Of Integer)
        Dim sql As String
        Dim dt As Object
        Dim l As New ArrayList
        nYear = CurrentRowItem.Year
        sql = "select distinct startdate,curryear,Version "
        sql += vbCrLf & " from ACCINFO order by 1"

        CurrentRowItem.ItemConn.CommandText = sql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(dt) Then Exit Function
        ' Both values are years, even though the variables are named as months.
        BegMonth = FormatValue(Year(dt.Rows(0).Item(0)), iDataFormat.wcs_Int)
        EndMonth = FormatValue(dt.Rows(0).Item(1), iDataFormat.wcs_Int)
        If Not (nYear >= BegMonth AndAlso nYear <= EndMonth) Then Exit Function
        ' In the start year, periods begin at AcctInfo_UseMonth, which GetAccounts filled with
        ' startdate's month. With a start month of 4, that year gives periods 4 to 12. Every other
        ' year in range gives 1 to 12.
        If BegMonth = nYear Then
            For i = CurrentRowItem.AcctInfo_UseMonth To 12
                lstPeriod.Add(i)
            Next
        Else
            For i = 1 To 12
                lstPeriod.Add(i)
            Next
        End If

        Result = lstPeriod

        Return Result
    End Function

    ''' <summary>
    ''' Sends the statement returned by GetDefineData straight to TranData and reports its result.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' The period statement comes from GetPeriodSQL with ReportPeriod and 0. The result is False
    ''' until TranData's result replaces it.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        '会计期间
        TransferPeriod = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.ReportPeriod, 0))
    End Function

    Protected Overrides Function TransferProject() As Boolean
        Dim strSQL As String = ""
        strSQL = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim strSQL As String = ""

        strSQL = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Builds one row per subject. The code is subcode when subject has that column, otherwise
    ''' subid, and AcctCate is the first character of that code. AcctDC is 1 when dcflag is 'T' and
    ''' -1 otherwise. Quantity and period-end flags are constant zeros or blanks.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim strSQL As String = ""
        '科目
        strSQL = " SELECT  " & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & AppendColName("AcctCode")
        strSQL += vbCrLf & " ,a.name" & AppendColName("AcctName")
        strSQL += vbCrLf & ",left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) " & AppendColName("AcctCate")
        strSQL += vbCrLf & ",case when a.dcflag = 'T' then 1 else -1 end" & AppendColName("AcctDC")
        strSQL += vbCrLf & ",0 " & AppendColName("AcctProjCount")
        ' When hswbflag is 2, the name and the rate come from the first currency row whose moneyid
        ' is neither 0 nor 99; that query has no ORDER BY, so which row is first is up to the
        ' server. Otherwise they come from the subject's own joined currency.
        strSQL += vbCrLf & " ,case when a.hswbflag<>2 then c.name else (select top 1 name from currency where moneyid<>0 and moneyid<>99) end" & AppendColName("FX_WBBZ")
        strSQL += vbCrLf & " ,case when a.hswbflag<>2 then c.rate else (select top 1 rate from currency where moneyid<>0 and moneyid<>99) end"
        strSQL += vbCrLf & " ,0" & AppendColName("FX_SFSLHS")
        strSQL += vbCrLf & " ,''" & AppendColName("FX_SLHSUnit")
        strSQL += vbCrLf & " ,0" & AppendColName("FX_SFQMTH")

        strSQL += vbCrLf & " FROM subject a"
        ' The LEFT JOIN keeps subjects with no matching currency; their name and rate come back
        ' NULL.
        strSQL += vbCrLf & " left join currency c on a.moneyid=c.moneyid "
        strSQL += vbCrLf & " Order By 1 "

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Returns opening balances for BegPeriod. The two branches differ only in the code column:
    ''' subid when subject lacks subcode, subcode otherwise. Signed balances multiply debit minus
    ''' credit by the dcflag sign. With bdebit 500, bcredit 200 and dcflag 'T' the result is 300;
    ''' with any other flag it is -300.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim strSQL As String = ""
        If Not CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") Then
            strSQL = "SELECT b.subid" & AppendColName("AcctCode")
            strSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            strSQL += vbCrLf & ",0" & AppendColName("BegQty")
            strSQL += vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            strSQL += vbCrLf & ",c.name" & AppendColName("FX_CurName")
            strSQL += vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")
            ' Each cumulative column is the y-prefixed amount minus the plain one: ydebit 1000 and
            ' debit 100 give 900. The same rule applies to credit and to the raw columns.
            strSQL += vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            strSQL += vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")
            strSQL += vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            strSQL += vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
            strSQL += vbCrLf & " FROM balance b inner join subject s on s.subid = b.subid "
            strSQL += vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            ' Rows with moneyid 99 are left out here; TransferBalanceFull reads only those rows.
            strSQL += vbCrLf & " where b.moneyid<>99 "
            ' yearmon is compared as a six-character text: Year 2018 with BegPeriod 3 gives
            ' '201803'.
            strSQL = strSQL & vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            strSQL += vbCrLf & " ORDER BY 1,2"
        Else
            strSQL = "SELECT s.subcode" & AppendColName("AcctCode")
            strSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            strSQL += vbCrLf & ",0" & AppendColName("BegQty")
            strSQL += vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            strSQL += vbCrLf & ",c.name" & AppendColName("FX_CurName")
            strSQL += vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")
            strSQL += vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            strSQL += vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")
            strSQL += vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            strSQL += vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
            strSQL += vbCrLf & " FROM balance b inner join subject s on s.subid = b.subid "
            strSQL += vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            strSQL += vbCrLf & " where b.moneyid<>99 "
            strSQL = strSQL & vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            strSQL += vbCrLf & " ORDER BY 1,2"
        End If

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Issues one query per period from BegPeriod to EndPeriod, each for the balance rows with
    ''' moneyid 99 of that yearmon. IntPeriod is the loop number written as a literal. Periods 1 to
    ''' 3 run three queries, for YYYY01, YYYY02 and YYYY03. If BegPeriod is greater than EndPeriod,
    ''' the loop does not run and True is returned.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSQL As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' The subcode check is repeated on every pass and picks the code column, as in
            ' TransferAccount.
            strSQL = "SELECT s." & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "subcode", "subid") & "" & AppendColName("Code")
            strSQL += vbCrLf & ", " & i & AppendColName("IntPeriod")
            strSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end) " & AppendColName("BegBal")
            strSQL += vbCrLf & ",0" & AppendColName("BegQty")
            strSQL += vbCrLf & " ,debit" & AppendColName("DebitBal")
            strSQL += vbCrLf & " ,credit" & AppendColName("CreditBal")
            strSQL += vbCrLf & " ,0" & AppendColName("DebitQty")
            strSQL += vbCrLf & " ,0" & AppendColName("CreditQty")
            strSQL += vbCrLf & " FROM balance b"
            strSQL += vbCrLf & " inner Join subject s on b.subid=s.subid"
            strSQL = strSQL & vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(i, "00") & "'"
            strSQL += vbCrLf & " and b.moneyid=99"
            strSQL += vbCrLf & " order by 1,2"
            ' The first period uses the one-argument TranData call. Every later period passes True
            ' as the second argument.
            If i = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(strSQL) Then Return False
            Else
                If Not CurrentTransfer.TranData(strSQL, True) Then Return False
            End If
        Next
        ' False is returned as soon as a TranData call fails, otherwise True.
        Return True
    End Function

    ''' <summary>
    ''' Returns one row per voucher line: credence headers joined to creditem lines, with the
    ''' voucher type name and currency joined in. IntPeriod is the month of creddate. AcctCode is
    ''' looked up through subject when subcode exists, otherwise the raw subid is used.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSQL As String = ""
        strSQL = "SELECT ''" & AppendColName("Flag")
        strSQL += vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        strSQL += vbCrLf & ",Month(m.creddate)" & AppendColName("IntPeriod")
        strSQL += vbCrLf & ",t.name" & AppendColName("VchGroup")
        strSQL += vbCrLf & ",m.credcode" & AppendColName("GroupNum")
        strSQL += vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")
        strSQL += vbCrLf & "," & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "(select subcode from subject where subid=b.subid)", "b.subid") & "" & AppendColName("AcctCode")
        strSQL += vbCrLf & ",b.brief" & AppendColName("Summary")
        strSQL += vbCrLf & ",b.debit" & AppendColName("DebitBal")
        strSQL += vbCrLf & ",b.credit" & AppendColName("CreditBal")
        strSQL += vbCrLf & ",0" & AppendColName("DebitQty")
        strSQL += vbCrLf & ",0" & AppendColName("CreditQty")
        strSQL += vbCrLf & ",m.billmaker" & AppendColName("MakeUser")

        strSQL += vbCrLf & " ,b.rate" & AppendColName("FX_Rate")
        strSQL += vbCrLf & " ,''" & AppendColName("FX_UnitID")
        strSQL += vbCrLf & " ,''" & AppendColName("FX_Price")
        ' The foreign amount is rawdebit when the line's debit is nonzero, else rawcredit.
        strSQL += vbCrLf & " ,case when debit<>0 then rawdebit else rawcredit end " & AppendColName("FX_Amount_s")
        strSQL += vbCrLf & " ,c.moneyid" & AppendColName("FX_CurNO")
        strSQL += vbCrLf & " ,c.name" & AppendColName("FX_CurName")

        strSQL += vbCrLf & " From credence m inner join creditem b on m.credid = b.credid"
        ' The LEFT JOINs keep lines whose type or currency has no match; those columns come back
        ' NULL.
        strSQL += vbCrLf & " left join credtype t on m.credtypeid = t.id"
        strSQL += vbCrLf & " left join currency c on b.moneyid=c.moneyid"
        ' BETWEEN is inclusive on both ends, running from the start date of BegPeriod to the end
        ' date of EndPeriod as given by GetBegDate and GetEndDate.
        strSQL += vbCrLf & " where (m.creddate between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        strSQL += vbCrLf & " and '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        ' Sorting by credid and then fenluno keeps each voucher's lines together and in line
        ' order.
        strSQL += vbCrLf & " order by m.credid,b.fenluno"

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim strSQL As String = ""

        ' The codes are goodstypeid values, but rows are ordered by lcode. TransferICItem's
        ' ICTypeCode uses the same goodstypeid.
        strSQL = "SELECT goodstypeid" & AppendColName("ICCode")
        strSQL += vbCrLf & ",Name" & AppendColName("ICName")
        strSQL += vbCrLf & " FROM goodstype"
        strSQL += vbCrLf & " Order by lcode"

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function


    ''' <summary>
    ''' Returns one row per goods record. ICCateCode is blank and ICTypeCode is the goodstypeid that
    ''' TransferICCate emits as ICCode. PlanPrice comes from aprice.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim strSQL As String = ""

        strSQL = "SELECT g.code" & AppendColName("ICItemCode")
        strSQL += vbCrLf & ",g.name" & AppendColName("ICItemName")
        strSQL += vbCrLf & ",''" & AppendColName("ICCateCode")
        strSQL += vbCrLf & ",g.goodstypeid" & AppendColName("ICTypeCode")
        strSQL += vbCrLf & ",''" & AppendColName("ICItemModel")
        strSQL += vbCrLf & ",g.unit" & AppendColName("ICItemUnit")
        strSQL += vbCrLf & ",g.aprice" & AppendColName("PlanPrice")
        strSQL += vbCrLf & ",0" & AppendColName("SalePrice")
        strSQL += vbCrLf & ",0" & AppendColName("BuyPrice")
        ' INF_COSTINGTYPEID 1 becomes 3 and 2 becomes 2; any other value, including NULL, becomes
        ' 6.
        strSQL += vbCrLf & ",case when INF_COSTINGTYPEID=1 then 3 " & _
                          "when INF_COSTINGTYPEID=2 then 2 " & _
                          "else 6 " & _
                          "end " & AppendColName("PriceFlag")
        strSQL += vbCrLf & " FROM goods g "
        strSQL += vbCrLf & " Order by 1 "


        Return CurrentTransfer.TranData(strSQL)
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim strSQL As String = ""

        ' STOREID is the stock code that TransferICList writes into its stock columns.
        strSQL = "SELECT STOREID" & AppendColName("ICStockCode")
        strSQL += vbCrLf & ",name " & AppendColName("ICStockName")
        strSQL += vbCrLf & "FROM STORE   Order by 1 "

        Return CurrentTransfer.TranData(strSQL)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean

        Dim strSQL As String = ""

        ' Builds a fixed table of eight codes, 001 to 008, with UNION ALL. Codes 001, 002 and 008
        ' carry flag 0; codes 003 to 007 carry flag 1. Only the first SELECT has labelled columns,
        ' and the later ones take their names by position. The codes match the ICTypeCode literals
        ' in TransferICList.
        strSQL = "Select '001'" & AppendColName("ICBussCode")
        strSQL += vbCrLf & ",'采购收货单'" & AppendColName("ICBussName")
        strSQL += vbCrLf & ",0" & AppendColName("ICBussTypeFlag")

        strSQL += vbCrLf & " union all " & _
            " Select '002','现款采购单',0 " & _
            " union all " & _
            " Select '003','采购退货单',1"

        strSQL += vbCrLf & " union all  Select '004','往来销售单',1 " & _
        " union all  Select '005','现款销售单',1  "
        strSQL += vbCrLf & " union all  Select '006','代销结算单',1 " & _
        " union all  Select '007','POS销售单',1 " & _
        " union all  Select '008','销售退货单',0 " & _
        " Order by 1"

        Return CurrentTransfer.TranData(strSQL)
    End Function
    ''' <summary>
    ''' Chooses the query by the Version text. Below "8.6" it reads monthly rows from GOODSINIT.
    ''' Otherwise it rebuilds opening and closing stock from detailbillflow. Receive and send
    ''' columns are sums from the purchase and sales detail tables for the same goods, year and
    ''' month; a month with no detail rows gives NULL, not 0.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean

        Dim strSQL As String = ""
        Select Case GetVersion()
            ' This is a string comparison, so an empty version from GetVersion also falls into
            ' this branch.
            Case Is < "8.6"
                If CheckTable(CurrentRowItem.ItemConn, "GOODSINIT") Then
                    strSQL = "SELECT  G.MONTHNUM" & AppendColName("ICBalPeriod")
                    strSQL += vbCrLf & " , D.CODE " & AppendColName("ICItemCode")

                    strSQL += vbCrLf & " ,G.BQTY" & AppendColName("ICBegQty")
                    strSQL += vbCrLf & " ,G.BAMOUNT" & AppendColName("ICBegBal")

                    strSQL += vbCrLf & " ,0" & AppendColName("ICSumRecQty")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICSumRecBal")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICSumSendQty")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICSumSendBal")



                    '采购发票数量
                    strSQL += vbCrLf & " ,(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM) " & AppendColName("ICRecQty")
                    '采购发票金额
                    strSQL += vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICRecBal")
                    '销售发票数量
                    strSQL += vbCrLf & " ,(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendQty")
                    '销售发票金额
                    strSQL += vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendBal")

                    strSQL += vbCrLf & ",G.EQTY" & AppendColName("ICEndQty")
                    strSQL += vbCrLf & " ,G.EAMOUNT " & AppendColName("ICEndBal")

                    strSQL += vbCrLf & " ,0" & AppendColName("ICBegDiff")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICSumRecDiff")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICSumSendDiff")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICRecDiff")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICSendDiff")
                    strSQL += vbCrLf & " ,0  " & AppendColName("ICEndDiff")

                    strSQL += vbCrLf & " FROM GOODSINIT G "
                    ' Rows are limited to the selected year and the months from BegPeriod to
                    ' EndPeriod; the LEFT JOIN keeps rows whose goods record is missing, with a
                    ' NULL code.
                    strSQL += vbCrLf & " LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID" & _
                        " WHERE G.YEARNUM = " & CurrentRowItem.Year & _
                        " and G.MONTHNUM Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & " ORDER BY 1,2 "
                Else
                    strSQL = ""
                End If
            Case Else
                ' Both tables must exist. And, unlike AndAlso, evaluates both CheckTable calls.
                If CheckTable(CurrentRowItem.ItemConn, "detailbillflow") And CheckTable(CurrentRowItem.ItemConn, "GOODS") Then
                    strSQL = "select monthnum" & AppendColName("ICBalPeriod")
                    strSQL += vbCrLf & ",GOODS_CODE" & AppendColName("ICItemCode")

                    ' Opening quantity is onhand minus later inflows plus later outflows. It
                    ' counts flows whose billdate year is at least the selected year and whose
                    ' month is at least monthnum. With onhand 50, inflows 30 and outflows 10 from
                    ' month 3 on, month 3 opens at 50 - 30 + 10 = 30.
                    strSQL += vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                    strSQL += vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                    strSQL += vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)) " & AppendColName("ICBegQty")
                    strSQL += vbCrLf & ",(select onhand*aprice From goods where goodsid=T.goodsid)"
                    strSQL += vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                    strSQL += vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0) " & AppendColName("ICBegBal")

                    strSQL += vbCrLf & ",0" & AppendColName("ICSumRecQty")
                    strSQL += vbCrLf & ",0" & AppendColName("ICSumRecBal")
                    strSQL += vbCrLf & ",0" & AppendColName("ICSumSendQty")
                    strSQL += vbCrLf & ",0" & AppendColName("ICSumSendBal")

                    '采购发票数量
                    strSQL += vbCrLf & ",(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecQty")
                    '采购发票金额
                    strSQL += vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecBal")
                    '销售发票数量
                    strSQL += vbCrLf & ",(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendQty")
                    '销售发票金额
                    strSQL += vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendBal")

                    ' Closing uses month strictly after monthnum. Continuing the example, if month
                    ' 3 itself has in 20 and out 5, the later flows are in 10 and out 5, so month
                    ' 3 closes at 50 - 10 + 5 = 45, which equals 30 + 20 - 5.
                    strSQL += vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                    strSQL += vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                    strSQL += vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndQty")
                    strSQL += vbCrLf & ",((select onhand*aprice From goods where goodsid=T.goodsid)"
                    strSQL += vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                    strSQL += vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndBal")

                    strSQL += vbCrLf & ",0" & AppendColName("ICBegDiff")
                    strSQL += vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                    strSQL += vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                    strSQL += vbCrLf & ",0" & AppendColName("ICRecDiff")
                    strSQL += vbCrLf & ",0" & AppendColName("ICSendDiff")
                    strSQL += vbCrLf & ",0" & AppendColName("ICEndDiff")
                    ' Derived table t has one row per year, month and goods with activity in the
                    ' selected range, so only goods that moved in a month get a row for it.
                    strSQL += vbCrLf & " from (SELECT  year(g.billdate) as yearnum,month(g.billdate) as monthnum,g.goodsid,D.CODE AS GOODS_CODE " & _
                        " FROM detailbillflow G  LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID "
                    strSQL += vbCrLf & " WHERE year(g.billdate)= " & CurrentRowItem.Year & _
                        " and month(g.billdate) Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & "  group by year(g.billdate),month(g.billdate),g.goodsid,D.CODE) as t ORDER BY 1,2  "
                Else
                    strSQL = ""
                End If
        End Select


        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Returns Version from the first ACCINFO row, sorted by Version itself, or an empty string
    ''' when the table is empty.
    ''' </summary>
    Private Function GetVersion() As String
        Dim strSQL As String

        strSQL = "select Version "
        strSQL += vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = strSQL
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(dt) Then Return ""
        Return dt.Rows(0)(0)
    End Function

    ''' <summary>
    ''' Returns all receive and send lines for the period as one UNION ALL over eight bill kinds,
    ''' coded 001 to 008. Each kind has its own header and detail tables, except 007, which reads
    ''' DetailBillFlow rows with BillType 14. Codes 001 to 003 put STOREID in the receiving stock
    ''' column; 004 to 008 put it in the sending stock column. The amount is always price times
    ''' quantity.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim strSQL As String = ""
        Select Case GetVersion()
            Case Is < "8.6"
                ' Below "8.6", supplier names come from Vendor for 001 to 003 and from Client for
                ' the rest, and the maker is the header's OPERATOR column.
                If CheckTable(CurrentRowItem.ItemConn, "Recieved") And CheckTable(CurrentRowItem.ItemConn, "Goods") And CheckTable(CurrentRowItem.ItemConn, "Vendor") And CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") Then

                    '01入库列表  
                    strSQL = "SELECT null" & AppendColName("ICListID")
                    ' Casting the first code to varchar(20) fixes the type of that column for the
                    ' whole union.
                    strSQL += vbCrLf & ",Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                    strSQL += vbCrLf & ", R.Code " & AppendColName("ICListNo")
                    strSQL += vbCrLf & ",Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                    strSQL += vbCrLf & ",R.STOREID" & AppendColName("ICStockCode")
                    strSQL += vbCrLf & ", ''" & AppendColName("ICSendStockCode")
                    strSQL += vbCrLf & ",V.SHORTNAME " & AppendColName("ICCustomName")
                    strSQL += vbCrLf & ", G.Code " & AppendColName("ICItemCode")
                    strSQL += vbCrLf & ",S.UnitPrice " & AppendColName("ICPrice")
                    strSQL += vbCrLf & ",S.UnitQty " & AppendColName("ICQty")
                    strSQL += vbCrLf & ",S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                    strSQL += vbCrLf & ",0" & AppendColName("ICPlanPrice")
                    strSQL += vbCrLf & ",0" & AppendColName("ICPlanAmount")
                    strSQL += vbCrLf & ",R.MEMO" & AppendColName("ICSummary")
                    strSQL += vbCrLf & ",R.OPERATOR " & AppendColName("ICMaker")
                    ' billdate is converted to yyyy-mm-dd text (style 23), and that text is
                    ' compared with the values GetBegDate and GetEndDate return.
                    strSQL += vbCrLf & " FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"

                    '02入库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '03出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '04出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '05出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '06出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '07出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS Vendor_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR  FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '08出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR  FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
                Else
                    strSQL = ""
                End If
            Case Else

                ' From "8.6" on, every kind joins client for the name and the operator table for
                ' the maker's name. All five required tables must exist, and each CheckTable call
                ' runs.
                If CheckTable(CurrentRowItem.ItemConn, "Recieved") And CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") And CheckTable(CurrentRowItem.ItemConn, "Goods") And CheckTable(CurrentRowItem.ItemConn, "client") And CheckTable(CurrentRowItem.ItemConn, "operator") Then

                    '01入库列表  
                    strSQL = "SELECT null" & AppendColName("ICListID")
                    strSQL += vbCrLf & " ,Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                    strSQL += vbCrLf & " , R.Code " & AppendColName("ICListNo")
                    strSQL += vbCrLf & " ,Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                    strSQL += vbCrLf & " ,R.STOREID" & AppendColName("ICStockCode")
                    strSQL += vbCrLf & " , ''" & AppendColName("ICSendStockCode")
                    strSQL += vbCrLf & " ,V.SHORTNAME " & AppendColName("ICCustomName")
                    strSQL += vbCrLf & " , G.Code " & AppendColName("ICItemCode")
                    strSQL += vbCrLf & " ,S.UnitPrice " & AppendColName("ICPrice")
                    strSQL += vbCrLf & " ,S.UnitQty " & AppendColName("ICQty")
                    strSQL += vbCrLf & " ,S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICPlanPrice")
                    strSQL += vbCrLf & " ,0" & AppendColName("ICPlanAmount")
                    strSQL += vbCrLf & " ,R.MEMO" & AppendColName("ICSummary")
                    ' The maker's name comes from the operator table joined on opid; a missing
                    ' operator gives NULL.
                    strSQL += vbCrLf & " ,O.OPNAME " & AppendColName("ICMaker")
                    strSQL += vbCrLf & "  FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                        " LEFT JOIN  client V ON R.clientID = V.clientID " & _
                        " LEFT JOIN operator o on o.opid=R.opid " & _
                        "where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"

                    '02入库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " & _
                        " FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID" & _
                        " INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                        " LEFT JOIN  client V ON R.clientID = V.clientID " & _
                        " LEFT JOIN operator o on o.opid=R.opid " & _
                        " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '03出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                        " LEFT JOIN  client V ON R.clientID = V.clientID " & _
                         " LEFT JOIN operator o on o.opid=R.opid " & _
                         " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '04出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId " & _
                        " LEFT JOIN operator o on o.opid=R.opid " & _
                        " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '05出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId " & _
                        " LEFT JOIN operator o on o.opid=R.opid " & _
                        " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '06出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId " & _
                        " LEFT JOIN operator o on o.opid=R.opid " & _
                        " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '07出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS client_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR  FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
                    '08出库列表
                    strSQL += vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo,  Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME  FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  " & _
                        " LEFT JOIN operator o on o.opid=R.opid " & _
                        " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "' Order by 2,3,4"
                Else
                    strSQL = ""
                End If
        End Select


        ' The ORDER BY on the last SELECT sorts the whole union by type code, bill number and
        ' date. The statement goes out in a single TranData call.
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
    '固定资产类别
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '固定资产卡片
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '固定资产折旧
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

End Class
