' Reads general-ledger data (accounting periods, customer projects, accounts, opening balances,
' per-period balances and vouchers) from a company database and hands each result to
' CurrentTransfer.TranData, one SQL query per step. GetAccounts walks every database listed for
' BD_CORP and creates a FinRowItem for each qualifying company, holding its own connection and the
' company key in ExpPara. Every later method reads that row item through CurrentRowItem, builds
' its SQL text from ExpPara values and the chosen Year and BegPeriod/EndPeriod, and labels the
' output columns with AppendColName. GetTbName and the DataBaseType checks adjust table names and
' SQL syntax for each database type, and GetYears writes back into the row item's ExpPara.
Imports System.Data.Common
Imports Core
Imports Core.Common
Imports Core.SQLOperator
Imports Core.ConnectService
Imports Core.Enums
Imports Std
Imports Extend


Public Class UFNC3
    Inherits LibFinCollect


    ''' <summary>
    ''' Sets the database type and registers the checks. Each GL checker pairs a numeric code with a
    ''' table name, and one code can appear with several tables (106 is paired with six). The
    ''' inventory, fixed-asset and wage checkers carry only a code and an empty table name.
    ''' </summary>
    Protected Overrides Sub Initial()

        CurrentMainConfig.DataBaseType = DataProvider.DbCate.UFNC3

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "bd_subjass"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "bd_bdinfo"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "bd_accsubj"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "bd_subjtype"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "bd_accsubj"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_freevalue"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "bd_bdinfo"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "bd_accsubj"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "bd_accperiodmonth"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "bd_accperiod"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "bd_cubasdoc"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dual"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_freevalue"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "bd_bdinfo"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_voucher"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_detail"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "bd_voucherType"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "bd_accsubj"))

        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the table reference used in every FROM clause. The name is trimmed, then only Oracle
    ''' prefixes it with the database (schema) name. SQL Server, MySQL and DB2 use the bare name.
    ''' Any other DataBaseType leaves bf empty, so an empty string is returned.
    ''' </summary>
    Private Function GetTbName(ByVal sTableName As String, ByVal sDbName As String) As String
        sTableName = Trim(sTableName)
        Dim bf As String = ""
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer Then
            bf = sTableName
        Else
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MySql Then
                bf = sTableName
            Else
                If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
                    ' An alias passed with the name is kept. For example, "bd_corp b" with sDbName
                    ' "X" becomes "X.bd_corp b".
                    bf = sDbName & "." & sTableName
                Else
                    If CurrentMainConfig.DataBaseType = DataProvider.DbCate.DB2 Then
                        bf = sTableName
                    End If
                End If
            End If
        End If
        Return bf
    End Function

    ''' <summary>
    ''' Lists the selectable companies in three nested queries: databases, then companies in each
    ''' database, then rows from SM_CREATECORP for each company. Each row from the third query
    ''' becomes one FinRowItem. Databases or companies whose query returns nothing add no items.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim result As List(Of FinRowItem) = Nothing
        Dim oList As New List(Of FinRowItem)
        ' The main connection is first pointed at "master" so that GetDataBases can list the
        ' databases that hold BD_CORP.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, UpdateCate.Modify, CStr(Common.FormatValue("master", iDataFormat.Text, Nothing, -1)))
        Dim dt, dtOrg As DataTable
        dtOrg = GetDataBases(CurrentMainConfig.MainConn, "BD_CORP")
        ' When no database is found, the result is Nothing rather than an empty list, so callers
        ' must handle Nothing.
        If CheckEmpty(dtOrg) Then
            Return result
        End If
        Dim mSql As String = ""
        Dim ri As FinRowItem
        For i As Integer = 0 To dtOrg.Rows.Count - 1
            ' MainConn is rebound to each database in turn and stays bound to the last one after
            ' the loop ends. Items therefore get their own ItemConn further down.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, UpdateCate.Modify, CStr(Common.FormatValue(dtOrg.Rows(i)(0), iDataFormat.Text, Nothing, -1)))
            mSql = "Select unitcode "
            mSql &= vbCrLf & " , unitname "
            mSql &= vbCrLf & " , pk_corp "
            mSql &= vbCrLf & " , unitcode || '|' || unitname"
            mSql &= vbCrLf & " from " & GetTbName("bd_corp", dtOrg.Rows(i)(0))
            ' Only companies with ishasaccount = 'Y' and dr = 0 are kept. Column 2 (pk_corp) is
            ' the key used by every later query.
            mSql &= vbCrLf & " where ishasaccount = 'Y'"
            mSql &= vbCrLf & " and dr=0"
            mSql &= vbCrLf & " order by 1"
            CurrentMainConfig.MainConn.CommandText = mSql
            dt = CurrentMainConfig.MainConn.GetDataTable()
            mSql = ""
            If CheckEmpty(dt) Then
                Continue For
            End If
            Dim dtPeriod As DataTable
            For j As Integer = 0 To dt.Rows.Count - 1
                ' The column positions matter to the loop below. Index 0 is an empty string and
                ' becomes Code, 1 is unitname, 5 is ACCOUNTYEAR||ACCOUNTMONTH and 7 is
                ' ACCOUNTYEAR. The empty-string columns only fill the positions.
                mSql = "Select ''"
                mSql &= vbCrLf & ",b.unitname"
                mSql &= vbCrLf & ",''"
                mSql &= vbCrLf & ",b.PK_CURRENCY"
                mSql &= vbCrLf & ",''"
                mSql &= vbCrLf & ",ACCOUNTYEAR||ACCOUNTMONTH"
                mSql &= vbCrLf & ",''"
                mSql &= vbCrLf & ",ACCOUNTYEAR"
                mSql &= vbCrLf & " from " & GetTbName("SM_CREATECORP c", dtOrg.Rows(i)(0))
                mSql &= vbCrLf & "," & GetTbName("bd_corp b", dtOrg.Rows(i)(0))
                ' The company key is pasted into the SQL as a quoted literal for both the bd_corp
                ' and the SM_CREATECORP alias, which joins the two tables through the same value.
                mSql &= vbCrLf & " where b.pk_corp = '" & dt.Rows(j)(2) & "'"
                mSql &= vbCrLf & " and c.pk_corp = '" & dt.Rows(j)(2) & "'"
                mSql &= vbCrLf & " and c.funccode = '2002' "
                mSql &= vbCrLf & " order by 1"
                CurrentMainConfig.MainConn.CommandText = mSql
                dtPeriod = CurrentMainConfig.MainConn.GetDataTable
                If CheckEmpty(dtPeriod) Then Continue For
                For k As Integer = 0 To dtPeriod.Rows.Count - 1
                    ri = New FinRowItem
                    ri.Code = dtPeriod.Rows(k)(0)
                    ri.Name = dtPeriod.Rows(k)(1)
                    ' CompanyName receives the pk_corp key from the company query, not the unit
                    ' name. The unit name goes into Name.
                    ri.CompanyName = dt.Rows(j)(2)
                    ' m_PK_Corp is the key that GetYears, TransferProject, TransferAccount,
                    ' TransferBalance, TransferBalanceFull and TransferVoucher filter on.
                    ri.ExpPara.Add("m_PK_Corp", dt.Rows(j)(2))
                    ri.ExpPara.Add("m_PK_StartAccPeriod", dtPeriod.Rows(k)(5))
                    ' This is a placeholder. GetYears overwrites it with the key of the earliest
                    ' fiscal year; GetPeriods and TransferPeriod look up the chosen year's key.
                    ri.ExpPara.Add("m_PK_AccPeriod", 0)
                    ri.ExpPara.Add("m_StartAccYear", dtPeriod.Rows(k)(7))
                    ' Each item gets its own provider bound to its database. Per-item queries run
                    ' on ItemConn and are not affected when MainConn is rebound on the next loop
                    ' pass.
                    ri.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, UpdateCate.Modify, CStr(Common.FormatValue(dtOrg.Rows(i)(0), iDataFormat.Text, Nothing, -1)))
                    oList.Add(ri)
                Next
            Next
        Next
        result = oList
        Return result
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every year from the earliest to the latest periodyear in bd_accperiod, for rows with
    ''' dr = 0. It returns Nothing when the table has no such rows. Each query runs on the row
    ''' item's own connection, and the database name is read from ExpPara("mDBName").
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim result As List(Of Integer) = Nothing
        Dim dt As DataTable = Nothing

        Dim mSql As String = "Select  unitname"
        mSql &= vbCrLf & " from " & GetTbName("bd_corp", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where ishasaccount = 'Y' and pk_corp='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        mSql &= vbCrLf & " and dr=0"
        mSql &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = mSql

        mSql = "select p.pk_accperiod, p.periodyear "
        mSql &= vbCrLf & " from " & GetTbName("bd_accperiod p", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where  p.dr=0"
        mSql &= vbCrLf & " order by 2"
        CurrentRowItem.ItemConn.CommandText = mSql

        dt = CurrentRowItem.ItemConn.GetDataTable
        If CheckEmpty(dt) Then
            Return result
        End If
        ' The query is ordered by periodyear, so row 0 gives the first year and the last row gives
        ' the last year. CType throws if periodyear cannot convert to an Integer.
        Dim BegYear As Integer = CType(dt.Rows(0)(1), Integer)
        Dim EndYear As Integer = CType(dt.Rows(dt.Rows.Count - 1)(1), Integer)
        ' The key of the earliest fiscal year is kept; period queries look up the chosen year's key.
        CurrentRowItem.ExpPara("m_PK_AccPeriod") = dt.Rows(0)(0)
        Dim InitYears As New List(Of Integer)
        ' The range is filled without gaps. If the table holds years Y and Y+2 only, the list is
        ' Y, Y+1 and Y+2, including a year that has no period rows.
        For i As Integer = BegYear To EndYear
            InitYears.Add(i)
        Next
        result = InitYears
        Return result
    End Function

    ''' <summary>
    ''' Returns the month numbers of the chosen year's non-adjustment periods, in ascending order.
    ''' It returns Nothing when none match, for example when the year has no bd_accperiod row with
    ''' dr = 0.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim result As List(Of Integer) = Nothing
        Dim dt As DataTable = Nothing

        Dim mSql = "select month "
        mSql &= vbCrLf & " from " & GetTbName("bd_accperiodmonth", CurrentRowItem.ExpPara("mDBName"))
        ' The year is zero-padded to four digits because periodyear is compared as a string. The
        ' subquery accepts every bd_accperiod row of that year, not only one key.
        mSql &= vbCrLf & " where pk_accperiod in (select pk_accperiod from " & GetTbName("bd_accperiod", CurrentRowItem.ExpPara("mDBName")) & " where periodyear = '" & Format(CurrentRowItem.Year, "0000") & "' and dr=0)"
        ' A period is kept when isadj is anything but 'Y', including NULL. The dr test likewise
        ' accepts NULL.
        mSql &= vbCrLf & " and (isadj<>'Y' or isadj is null)"
        mSql &= vbCrLf & " and (dr=0 or dr is null)"
        mSql &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = mSql
        dt = CurrentRowItem.ItemConn.GetDataTable

        If CheckEmpty(dt) Then
            Return result
        End If
        Dim InitPeriod As New List(Of Integer)
        For i As Integer = 0 To dt.Rows.Count - 1
            ' Month values such as "03" convert to 3. A value that cannot convert to an Integer
            ' throws here.
            InitPeriod.Add(CType(dt.Rows(i)(0), Integer))
        Next
        result = InitPeriod
        Return result
    End Function

    ''' <summary>
    ''' Passes the result of the inherited GetDefineData straight to TranData and returns its
    ''' success flag.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Uses the same year, isadj and dr filters as GetPeriods, so the transferred period rows match
    ''' the month list offered there. Each row also carries begindate and enddate.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim mSql As String = ""
        Dim result As Boolean = False
        mSql = "SELECT month " & AppendColName("IntPeriod")
        mSql &= vbCrLf & ",begindate" & AppendColName("StartPeriod")
        mSql &= vbCrLf & ",enddate" & AppendColName("EndPeriod")
        mSql &= vbCrLf & " from " & GetTbName("bd_accperiodmonth", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where pk_accperiod in (select pk_accperiod from " & GetTbName("bd_accperiod", CurrentRowItem.ExpPara("mDBName")) & " where periodyear = '" & Format(CurrentRowItem.Year, "0000") & "' and dr=0)"
        mSql &= vbCrLf & " and (isadj<>'Y' or isadj is null)"
        mSql &= vbCrLf & " and (dr = 0 or dr is null)"
        mSql &= vbCrLf & " Order by 1 "
        result = CurrentTransfer.TranData(mSql)
        Return result
    End Function

    ''' <summary>
    ''' Turns customer records into projects of type 'wl'. Every project is flat, at level 1, marked
    ''' as detail and without a parent code.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim mSql As String = ""
        mSql = "SELECT distinct 'wl'" & AppendColName("ProjTypeCode")
        mSql &= vbCrLf & ",custcode" & AppendColName("ProjCode")
        mSql &= vbCrLf & ",custname" & AppendColName("ProjName")
        mSql &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        mSql &= vbCrLf & ",1" & AppendColName("ProjLevel")
        mSql &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        mSql &= vbCrLf & " FROM  " & GetTbName("bd_cubasdoc", CurrentRowItem.ExpPara("mDBName"))
        ' Records of the company, records with pk_corp '0001' and records with an empty pk_corp
        ' are all included.
        mSql &= vbCrLf & " where (pk_corp = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or pk_corp ='0001' or pk_corp= '')"
        mSql &= vbCrLf & " and   dr = 0"
        mSql &= vbCrLf & " union all"
        ' One extra project row uses the fixed text '往来单位代码丢失' as both code and name.
        ' TransferBalance puts the same text in ProjCode1 when a customer value code is NULL, so
        ' those balance rows still match a project.
        mSql &= vbCrLf & " SELECT distinct 'wl','往来单位代码丢失'"
        mSql &= vbCrLf & ",'往来单位代码丢失'"
        mSql &= vbCrLf & ",''"
        mSql &= vbCrLf & ",1"
        mSql &= vbCrLf & ",1"
        ' The constant row needs a FROM clause. Oracle takes it from dual. DB2 reads bd_corp,
        ' where DISTINCT collapses the table's rows to one, and its database name comes from the
        ' item connection rather than ExpPara. For other database types no FROM clause is
        ' appended.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            mSql &= vbCrLf & " FROM  dual"
        Else
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.DB2 Then
                mSql &= vbCrLf & " FROM  " & GetTbName("bd_corp", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            End If
        End If
        mSql &= vbCrLf & " ORDER BY 1"
        Return CurrentTransfer.TranData(mSql)
    End Function

    ''' <summary>
    ''' Emits the single project type 'WL'. DISTINCT over constant columns gives exactly one row
    ''' whenever bd_corp holds any row, and no row when it is empty.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim mSql As String = ""
        mSql = "SELECT  distinct 'WL' " & AppendColName("ProjTypeCode")
        mSql &= vbCrLf & ",'往来核算'" & AppendColName("ProjTypeName")
        mSql &= vbCrLf & " from " & GetTbName("bd_corp", CurrentRowItem.ExpPara("mDBName"))
        Return CurrentTransfer.TranData(mSql)
    End Function

    ''' <summary>
    ''' Lists the company's accounts that have dr = 0, joined to their subject type. AcctCate is the
    ''' type's typeindex.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim mSql As String = ""
        mSql = "SELECT a.subjcode" & AppendColName("AcctCode")
        mSql &= vbCrLf & ",a.subjname" & AppendColName("AcctName")
        mSql &= vbCrLf & ",t.typeindex" & AppendColName("AcctCate")
        ' Normal balance side: balanorient 1 maps to 1, and any other value, including NULL, maps
        ' to -1.
        mSql &= vbCrLf & ",case when a.balanorient = 1 then 1 else -1 end" & AppendColName("AcctDC")

        ' Per account, the value is 1 if any of its assist entries points at bd_bdinfo with
        ' TABLEPKNAME 'pk_cubasdoc', and 0 if entries exist but none does. It is NULL when the
        ' account has no assist rows, because the grouped subquery then returns no row.
        mSql &= vbCrLf & ",(select max(case  when i.TABLEPKNAME='pk_cubasdoc' then 1 else 0 end) fIsCust"
        mSql &= vbCrLf & " from " & GetTbName("bd_subjass s", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " , " & GetTbName("bd_bdinfo i", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where s.pk_bdinfo = i.pk_bdinfo"
        mSql &= vbCrLf & " and a.pk_accsubj = s.pk_accsubj"
        mSql &= vbCrLf & " group by s.pk_accsubj"
        mSql &= vbCrLf & ")" & AppendColName("AcctProjCount")

        mSql &= vbCrLf & " FROM " & GetTbName("bd_accsubj a", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & ", " & GetTbName("bd_subjtype t", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where a.PK_CORP = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        mSql &= vbCrLf & " and   a.dr = 0"
        mSql &= vbCrLf & " and   a.pk_subjtype = t.pk_subjtype"
        mSql &= vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(mSql)
    End Function

    ''' <summary>
    ''' Opening balance before BegPeriod in two parts joined by UNION ALL. The first part rolls each
    ''' account's balances up into every ancestor account. The second part gives leaf-level balances
    ''' split by customer value code. Amounts are local-currency debit minus credit, signed by the
    ''' account's balance direction.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim mSql As String = ""
        mSql = "SELECT p.subjcode" & AppendColName("AcctCode")
        mSql &= vbCrLf & ",''" & AppendColName("ProjCode1")
        ' The sign comes from the parent p. For example, if p has balanorient 2 and its children
        ' net 100 debit minus 30 credit, BegBal is -70.
        mSql &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)" & AppendColName("BegBal")
        mSql &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)" & AppendColName("BegQty")
        mSql &= vbCrLf & " FROM " & GetTbName("bd_accsubj a", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " ," & GetTbName("bd_accsubj p", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " ," & GetTbName("gl_balance b", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where a.PK_CORP = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        mSql &= vbCrLf & " and p.PK_CORP = a.PK_CORP"
        mSql &= vbCrLf & " and b.PK_CORP = a.PK_CORP"
        mSql &= vbCrLf & " and a.pk_accsubj = b.pk_accsubj"
        ' A parent p matches an account a when a's code starts with p's code, so "1002" collects
        ' "1002", "100201" and "100202". Each database type gets its own concatenation or substr
        ' syntax. For other types no prefix condition is added.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer Then
            mSql &= vbCrLf & " and a.subjcode Like p.subjcode + '%'"
        Else
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
                mSql &= vbCrLf & " and a.subjcode Like p.subjcode || '%'"
            Else
                If CurrentMainConfig.DataBaseType = DataProvider.DbCate.DB2 Then
                    mSql &= vbCrLf & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                End If
            End If
        End If
        mSql &= vbCrLf & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
        ' period is compared as a two-digit string. BegPeriod 3 gives < '03', which keeps periods
        ' '01' and '02'. BegPeriod 1 keeps none, so the first part returns no rows.
        mSql &= vbCrLf & " and b.period < '" & Format(CurrentRowItem.BegPeriod, "00") & "'"
        mSql &= vbCrLf & " and b.dr = 0"
        mSql &= vbCrLf & " group by p.pk_accsubj,p.subjcode,p.balanorient"
        mSql &= vbCrLf & vbCrLf
        ' The second part works per account (no roll-up) and only for balances whose assist is a
        ' customer value, with one row per account and value code.
        mSql &= vbCrLf & " UNION ALL "
        mSql &= vbCrLf & " SELECT a.subjcode"
        ' A NULL valuecode is replaced by the same fixed text that TransferProject adds as a
        ' project.
        mSql &= vbCrLf & " ,case when f.valuecode is null then '往来单位代码丢失' else f.valuecode end"
        mSql &= vbCrLf & " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
        mSql &= vbCrLf & " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"
        mSql &= vbCrLf & " FROM " & GetTbName("bd_accsubj a", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " ," & GetTbName("gl_balance b", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " ," & GetTbName("gl_freevalue", CurrentRowItem.ExpPara("mDBName")) & " f"
        mSql &= vbCrLf & " ," & GetTbName("bd_bdinfo", CurrentRowItem.ExpPara("mDBName")) & " i"
        mSql &= vbCrLf & " where a.PK_CORP = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        mSql &= vbCrLf & " and b.PK_CORP = a.PK_CORP"
        mSql &= vbCrLf & " and i.TABLEPKNAME='pk_cubasdoc'"
        mSql &= vbCrLf & " and a.pk_accsubj = b.pk_accsubj"
        mSql &= vbCrLf & " and b.assid = f.freevalueid"
        mSql &= vbCrLf & " and f.checktype = i.pk_bdinfo"
        mSql &= vbCrLf & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
        mSql &= vbCrLf & " and b.period < '" & Format(CurrentRowItem.BegPeriod, "00") & "'"
        mSql &= vbCrLf & " and b.dr = 0"
        mSql &= vbCrLf & " group by a.pk_accsubj,a.subjcode,a.balanorient,f.valuecode"
        mSql &= vbCrLf & " Order By 1,2"
        Return CurrentTransfer.TranData(mSql)
    End Function

    ''' <summary>
    ''' Runs one query per period from BegPeriod to EndPeriod. Each query yields, per account code
    ''' and period, the rolled-up opening amount and quantity plus that period's debit and credit
    ''' movements. For example, BegPeriod 2 and EndPeriod 4 give three queries, tagged 2, 3 and 4.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim mSql As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            mSql = ("SELECT subjcode") & AppendColName("Code")
            mSql &= vbCrLf & ",qj " & AppendColName("IntPeriod")
            mSql &= vbCrLf & " ,sum(qcje)" & AppendColName("BegBal")
            mSql &= vbCrLf & " ,sum(qcsl)" & AppendColName("BegQty")
            mSql &= vbCrLf & " ,sum(jf)" & AppendColName("DebitBal")
            mSql &= vbCrLf & " ,sum(df)" & AppendColName("CreditBal")
            mSql &= vbCrLf & " ,sum(jfsl)" & AppendColName("DebitQty")
            mSql &= vbCrLf & " ,sum(dfsl)" & AppendColName("CreditQty")
            mSql &= vbCrLf & " from ("
            ' This branch rolls up the signed net of the periods before i to every ancestor
            ' account, using the same prefix join as TransferBalance.
            mSql &= vbCrLf & "SELECT p.subjcode"
            ' The loop counter is written into the SQL as a literal so every row carries its
            ' period number in qj.
            mSql &= vbCrLf & "," & i & " qj "
            mSql &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount) qcje"
            mSql &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) qcsl"
            mSql &= vbCrLf & " ,0 jf"
            mSql &= vbCrLf & " ,0 df"
            mSql &= vbCrLf & " ,0 jfsl"
            mSql &= vbCrLf & " ,0 dfsl"
            mSql &= vbCrLf & " FROM " & GetTbName("gl_balance b", CurrentRowItem.ExpPara("mDBName"))
            mSql &= vbCrLf & " ," & GetTbName("bd_accsubj a", CurrentRowItem.ExpPara("mDBName"))
            mSql &= vbCrLf & " ," & GetTbName("bd_accsubj p", CurrentRowItem.ExpPara("mDBName"))
            mSql &= vbCrLf & " where a.PK_CORP = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            mSql &= vbCrLf & " and p.PK_CORP = a.PK_CORP"
            mSql &= vbCrLf & " and b.PK_CORP = a.PK_CORP"
            mSql &= vbCrLf & " and a.pk_accsubj = b.pk_accsubj"
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer Then
                mSql &= vbCrLf & " and a.subjcode Like p.subjcode + '%'"
            Else
                If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
                    mSql &= vbCrLf & " and a.subjcode Like p.subjcode || '%'"
                Else
                    If CurrentMainConfig.DataBaseType = DataProvider.DbCate.DB2 Then
                        mSql &= vbCrLf & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                    End If
                End If
            End If
            mSql &= vbCrLf & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
            ' The opening figure for period i covers all earlier periods of the year. Unlike
            ' TransferBalance, rows with a NULL dr are also counted.
            mSql &= vbCrLf & " and b.period < '" & Format(i, "00") & "'"
            mSql &= vbCrLf & " and (b.dr = 0 or b.dr is null)"
            mSql &= vbCrLf & " group by p.pk_accsubj,p.subjcode,p.balanorient"
            mSql &= vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            ' The second branch supplies period i's movements, rolled up to ancestor accounts with
            ' the same prefix join. Opening columns are zero here.
            mSql &= vbCrLf & " SELECT p.subjcode"
            mSql &= vbCrLf & "," & i & " qj "
            mSql &= vbCrLf & " ,0 qcje"
            mSql &= vbCrLf & " ,0 qcsl"
            ' Movements keep raw debit and credit values, which are not signed by balance
            ' direction. Only the opening columns are signed.
            mSql &= vbCrLf & " ,b.localdebitamount jf"
            mSql &= vbCrLf & " ,b.localcreditamount df"
            mSql &= vbCrLf & " ,b.debitquantity jfsl"
            mSql &= vbCrLf & " ,b.creditquantity dfsl"
            mSql &= vbCrLf & " FROM " & GetTbName("gl_balance b", CurrentRowItem.ExpPara("mDBName"))
            mSql &= vbCrLf & " ," & GetTbName("bd_accsubj a", CurrentRowItem.ExpPara("mDBName"))
            mSql &= vbCrLf & " ," & GetTbName("bd_accsubj p", CurrentRowItem.ExpPara("mDBName"))
            mSql &= vbCrLf & " where a.PK_CORP = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            mSql &= vbCrLf & " and p.PK_CORP = a.PK_CORP"
            mSql &= vbCrLf & " and b.PK_CORP = a.PK_CORP"
            mSql &= vbCrLf & " and a.pk_accsubj = b.pk_accsubj"
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer Then
                mSql &= vbCrLf & " and a.subjcode Like p.subjcode + '%'"
            Else
                If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
                    mSql &= vbCrLf & " and a.subjcode Like p.subjcode || '%'"
                Else
                    If CurrentMainConfig.DataBaseType = DataProvider.DbCate.DB2 Then
                        mSql &= vbCrLf & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                    End If
                End If
            End If
            mSql &= vbCrLf & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
            mSql &= vbCrLf & " and b.period = '" & Format(i, "00") & "'"
            mSql &= vbCrLf & " and (b.dr = 0 or b.dr is null)"
            mSql &= vbCrLf & " ) a"
            ' The outer GROUP BY sums the opening row and the movement rows into one row per
            ' account code and period.
            mSql &= vbCrLf & " group by subjcode,qj"
            mSql &= vbCrLf & " order by 1,2"
            ' The second argument is False only for the first period and True for each later one.
            ' The first failing TranData call returns False at once and skips the remaining
            ' periods.
            If Not CurrentTransfer.TranData(mSql, i <> CurrentRowItem.BegPeriod) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Lists voucher lines for the company, year and period range, joined to voucher type and
    ''' account. The type name becomes VchGroup, the voucher number becomes GroupNum, and MakeUser
    ''' is the constant 1.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim mSql As String = ""
        mSql = "SELECT ''" & AppendColName("Flag")
        mSql &= vbCrLf & ",v.prepareddate" & AppendColName("MakeDate")
        mSql &= vbCrLf & ",v.period" & AppendColName("IntPeriod")
        mSql &= vbCrLf & ",t.vouchtypename" & AppendColName("VchGroup")
        mSql &= vbCrLf & ",v.no" & AppendColName("GroupNum")
        mSql &= vbCrLf & ",v.attachment" & AppendColName("AttachmentCount")
        mSql &= vbCrLf & ",a.subjcode" & AppendColName("AcctCode")
        ' ProjCode1 is the line's customer value code, found through its assist id. It is NULL
        ' when the line has no assist value of type pk_cubasdoc.
        mSql &= vbCrLf & ",(select f.valuecode "
        mSql &= vbCrLf & " from " & GetTbName("gl_freevalue f", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & ", " & GetTbName("bd_bdinfo i", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where f.freevalueid = d.assid"
        mSql &= vbCrLf & " and f.checktype = i.pk_bdinfo"
        mSql &= vbCrLf & " and i.TABLEPKNAME='pk_cubasdoc' "
        mSql &= vbCrLf & " and f.dr=0"
        mSql &= vbCrLf & ")" & AppendColName("ProjCode1")
        mSql &= vbCrLf & ",d.explanation" & AppendColName("Summary")
        mSql &= vbCrLf & ",d.localdebitamount" & AppendColName("DebitBal")
        mSql &= vbCrLf & ",d.localcreditamount" & AppendColName("CreditBal")
        mSql &= vbCrLf & ",d.debitquantity" & AppendColName("DebitQty")
        mSql &= vbCrLf & ",d.creditquantity" & AppendColName("CreditQty")
        mSql &= vbCrLf & ",1" & AppendColName("MakeUser")
        mSql &= vbCrLf & " FROM " & GetTbName("gl_voucher v", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & ", " & GetTbName("gl_detail d", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & ", " & GetTbName("bd_voucherType t", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & ", " & GetTbName("bd_accsubj a", CurrentRowItem.ExpPara("mDBName"))
        mSql &= vbCrLf & " where v.pk_corp ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        ' Unlike the other queries, the year is inserted without "0000" formatting.
        mSql &= vbCrLf & " and v.year = '" & CurrentRowItem.Year & "'"
        ' The bounds are two-digit strings. BegPeriod 1 and EndPeriod 12 give between '01' and
        ' '12'.
        mSql &= vbCrLf & " and v.period between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        ' Vouchers with voucherkind 2 or 255 are skipped, along with any whose DISCARDFLAG is not
        ' 'N' or whose voucher or line dr is not 0.
        mSql &= vbCrLf & " and v.voucherkind <> 2 "
        mSql &= vbCrLf & " and v.voucherkind <> 255 "
        mSql &= vbCrLf & " and v.DISCARDFLAG='N'"
        mSql &= vbCrLf & " and v.dr=0"
        mSql &= vbCrLf & " and d.dr=0"
        mSql &= vbCrLf & " and v.pk_voucher = d.pk_voucher"
        mSql &= vbCrLf & " and v.pk_vouchertype = t.pk_vouchertype"
        mSql &= vbCrLf & " and d.pk_accsubj = a.pk_accsubj"
        ' Ordering by voucher key and then detail key keeps each voucher's lines together and in a
        ' fixed order.
        mSql &= vbCrLf & " order by v.pk_voucher,d.pk_detail"
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferICCate() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferICType() As Boolean
        Dim mSql As String = ""
        mSql = ""
        Return CurrentTransfer.TranData(mSql)
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferICStock() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferICBussType() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferICBal() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferICList() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferFA_Card() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function


    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim mSql As String = ""
        Return CurrentTransfer.TranData(mSql)
    End Function

End Class
