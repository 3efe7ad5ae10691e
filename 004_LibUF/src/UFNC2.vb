' Reads general-ledger data from one source database layout and feeds it to the transfer pipeline
' of Std.LibFinCollect. Initial registers Checker entries per module. GetAccounts walks each
' database listed for BD_CORP, then each company with accounts, then each started ledger book, and
' emits one FinRowItem per book carrying the company key m_PK_Corp and a connection bound to that
' database. GetYears, GetPeriods and most Transfer methods build their SQL from CurrentRowItem's
' ItemConn and that key, and only GetAccounts fills these in here, so accounts must be enumerated
' first. GetTbName shapes every table reference, and each Transfer method hands its SQL text to
' CurrentTransfer.TranData.
Imports Core

Public Class UFNC2
    Inherits Std.LibFinCollect
    ''' <summary>
    ''' Fills four checker lists (GLChecker, ICChecker, FAChecker, WageChecker), each entry pairing
    ''' a numeric code with a table name or an empty name.
    ''' </summary>
    Protected Overrides Sub Initial()

        ' GetTbName and the dialect branches below all compare against DataBaseType, so a value
        ' matching none of the DbCate members they test makes GetTbName return an empty string.
        Me.CurrentMainConfig.DataBaseType = 10000

        '总账
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "bd_subjass"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "bd_bdinfo"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "bd_accsubj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "bd_subjtype"))

        ' Code 105 lists the subject, balance, free-value and base-info tables that
        ' TransferBalance's customer-level branch joins.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "bd_accsubj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_balance"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_freevalue"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "bd_bdinfo"))

        ' Code 110 lists only the subject and balance tables, the same pair TransferBalanceFull's
        ' rollup joins.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "bd_accsubj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "gl_balance"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, ""))

        ' Code 108 lists the customer and company tables that TransferProject reads.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "bd_cubasdoc"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "bd_corp"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, ""))

        ' Code 106 lists the six tables TransferVoucher joins, including the two inside its
        ' correlated subquery.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "gl_freevalue"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "bd_bdinfo"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "gl_voucher"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "gl_detail"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "bd_voucherType"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "bd_accsubj"))

        '存货

        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, ""))
        ' Inventory entries, like the fixed-asset and wage entries below, pass an empty table
        ' name, so only the numeric code tells them apart.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, ""))

        '固定资产

        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, ""))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, ""))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, ""))

        '工资

        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, ""))

    End Sub

    ''' <summary>
    ''' Answers False unconditionally for this source.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Supplies no search parameters; the base class receives Nothing rather than an empty list.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the list of selectable ledger books in three nested levels (database, company, book).
    ''' It returns Nothing when no database is found, and an empty list when databases exist but
    ''' none yields a started book.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim lls As List(Of Std.FinRowItem) = Nothing
        Dim lls2 As List(Of Std.FinRowItem) = New List(Of Std.FinRowItem)

        ' Rebuilds MainConn from itself with "master" as the database argument before listing
        ' databases.
        Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Master, "master")

        Dim dtb As DataTable
        Dim dtc As DataTable
        Dim dtp As DataTable
        ' The first column of each returned row is used below as a database name, both to rebind
        ' the connection and to qualify table names.
        dtp = Core.SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "BD_CORP")
        Dim fri As Std.FinRowItem

        If Core.Common.CheckEmpty(dtp) Then
            lls = Nothing
        Else
            For i1 As Integer = 0 To dtp.Rows.Count - 1
                ' MainConn is reassigned for every database, so after the loop it stays bound to
                ' the last one listed; later code must not assume it points at the master
                ' database.
                Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Master, Core.Common.FormatValue(dtp.Rows(i1)(0)))
                Dim sSQL As String
                ' Lists companies whose ishasaccount is 'Y' and whose dr is 0; of the four
                ' columns, only pk_corp (index 2) is read later.
                sSQL = "Select unitcode , unitname , pk_corp , fathercorp"
                sSQL &= vbCrLf & " from " & Me.GetTbName("bd_corp", Core.Common.FormatValue(dtp.Rows(i1)(0)))
                sSQL &= vbCrLf & " where ishasaccount = 'Y'"
                sSQL &= vbCrLf & " and dr=0"
                sSQL &= vbCrLf & " order by 1"
                Me.CurrentMainConfig.MainConn.CommandText = sSQL
                dtc = Me.CurrentMainConfig.MainConn.GetDataTable()
                sSQL = ""
                ' A database with no qualifying company is skipped silently and adds nothing to
                ' the result.
                If Core.Common.CheckEmpty(dtc) Then
                Else
                    For i2 As Integer = 0 To dtc.Rows.Count - 1
                        '获取会计科目
                        '获取会计期间
                        sSQL = "Select g.glorgbookcode"
                        sSQL &= vbCrLf & ",g.glorgbookname"
                        sSQL &= vbCrLf & ",g.pk_glorgbook"
                        sSQL &= vbCrLf & ",b.pk_main_currtype"
                        sSQL &= vbCrLf & ",b.pk_accperiodscheme"
                        sSQL &= vbCrLf & ",g.pk_startaccperiod"
                        sSQL &= vbCrLf & ",b.pk_subjscheme"
                        ' Joins the book to its organisation and its book definition, keeping only
                        ' rows whose dr is 0 and whose isstartuse is 'Y'; the alias travels inside
                        ' the name passed to GetTbName, which is valid because qualification only
                        ' prefixes it.
                        sSQL &= vbCrLf & " from " & Me.GetTbName("bd_glorgbook g", Core.Common.FormatValue(dtp.Rows(i1)(0)))
                        sSQL &= vbCrLf & " , " & Me.GetTbName("bd_glorg o", Core.Common.FormatValue(dtp.Rows(i1)(0)))
                        sSQL &= vbCrLf & " , " & Me.GetTbName("bd_glbook b", Core.Common.FormatValue(dtp.Rows(i1)(0)))
                        sSQL &= vbCrLf & " where g.pk_glorg = o.pk_glorg"
                        sSQL &= vbCrLf & " and g.pk_glbook = b.pk_glbook"
                        ' Single quotes in the company key are doubled before it is embedded in
                        ' the literal, so a key such as a'b becomes 'a''b'.
                        sSQL &= vbCrLf & " and o.pk_entityorg = '" & Replace(Convert.ToString(dtc.Rows(i2)(2)), "'", "''") & "'"
                        sSQL &= vbCrLf & " and g.dr = 0 "
                        sSQL &= vbCrLf & " and g.isstartuse = 'Y'"
                        sSQL &= vbCrLf & " order by 1"
                        Me.CurrentMainConfig.MainConn.CommandText = sSQL
                        dtb = Me.CurrentMainConfig.MainConn.GetDataTable()
                        If Core.Common.CheckEmpty(dtb) Then
                        Else
                            For i3 As Integer = 0 To dtb.Rows.Count - 1
                                ' Produces one item per started book. Code and Name come from
                                ' columns 0 and 1, and CompanyName and m_PK_Corp both receive the
                                ' company's pk_corp.
                                fri = New Std.FinRowItem
                                fri.Code = dtb.Rows(i3)(0)
                                fri.Name = dtb.Rows(i3)(1)
                                fri.CompanyName = dtc.Rows(i2)(2)
                                fri.ExpPara.Add("m_PK_Corp", dtc.Rows(i2)(2))
                                ' Column 5 is pk_startaccperiod, stored under m_PK_StartAccPeriod
                                ' in the extra-parameter map.
                                fri.ExpPara.Add("m_PK_StartAccPeriod", dtb.Rows(i3)(5))
                                ' Each item gets its own provider built for its database,
                                ' independent of MainConn's later reassignment; the Transfer
                                ' queries run on this ItemConn.
                                fri.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Master, Core.Common.FormatValue(dtp.Rows(i1)(0)))

                                lls2.Add(fri)
                            Next
                        End If

                    Next
                End If

            Next
            ' Reached only when at least one database was listed, so the result here is a list,
            ' possibly empty.
            lls = lls2
        End If

        GetAccounts = lls
    End Function

    ''' <summary>
    ''' Returns an empty company name.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        GetCompanyName = ""
    End Function

    ''' <summary>
    ''' Returns the name used to reference a table in SQL: trimmed and prefixed with sDbName and a
    ''' dot for DbCate.Oracle, and unchanged for SQLServer, DBF and UF. For example ("bd_corp g ",
    ''' "db1") yields "db1.bd_corp g" under Oracle and "bd_corp g" otherwise. Any other DataBaseType
    ''' leaves the initial empty string.
    ''' </summary>
    Private Function GetTbName(ByVal sTableName As String, ByVal sDbName As String) As String
        sTableName = Trim(sTableName)

        GetTbName = ""

        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer Then
            GetTbName = sTableName
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.DBF Then
            GetTbName = sTableName
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            GetTbName = sDbName & "." & sTableName
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.UF Then
            GetTbName = sTableName
        End If
    End Function

    ''' <summary>
    ''' Returns every year from the earliest to the latest periodyear among bd_accperiod rows whose
    ''' dr is 0, inclusive, or Nothing when the query returns no rows.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim llsRet As List(Of Integer) = Nothing

        Dim endYear As Integer, begYear As Integer
        Dim years As List(Of Integer)

        Dim dt As DataTable = Nothing
        Dim sSQL As String = ""

        sSQL = "select min(p.periodyear),max(p.periodyear) "
        ' The schema prefix comes from the item connection's DataBase, not from the name used in
        ' GetAccounts, so both must refer to the same database for Oracle qualification to match.
        sSQL &= vbCrLf & " from " & Me.GetTbName("bd_accperiod p", Me.CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where 1=1"
        sSQL &= vbCrLf & " and p.dr=0"
        sSQL &= vbCrLf & " order by 2"
        Me.CurrentRowItem.ItemConn.CommandText = sSQL
        dt = Me.CurrentRowItem.ItemConn.GetDataTable

        If Core.Common.CheckEmpty(dt) Then Return llsRet

        begYear = dt.Rows(0)(0)
        ' With only aggregates selected the result has a single row, so Rows.Count - 1 is 0 and
        ' both values come from that row.
        endYear = dt.Rows(dt.Rows.Count - 1)(1)
        years = New List(Of Integer)

        ' The range is filled without gaps: a minimum of N and a maximum of N+2 yield N, N+1 and
        ' N+2. If the minimum exceeds the maximum, the list stays empty.
        For i As Integer = begYear To endYear
            years.Add(i)
        Next

        llsRet = years

        Return llsRet
    End Function

    ''' <summary>
    ''' Returns the distinct month values from bd_accperiodmonth rows whose dr is 0, in ascending
    ''' order, or Nothing when there are none.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim llsRet As List(Of Integer) = Nothing

        Dim periods As List(Of Integer)

        Dim dt As DataTable = Nothing
        Dim sSQL As String = ""

        sSQL = "select distinct month "
        sSQL &= vbCrLf & " from " & Me.GetTbName("bd_accperiodmonth", Me.CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where 1=1"
        sSQL &= vbCrLf & " and dr=0"
        sSQL &= vbCrLf & " order by 1"
        Me.CurrentRowItem.ItemConn.CommandText = sSQL
        dt = Me.CurrentRowItem.ItemConn.GetDataTable

        If Core.Common.CheckEmpty(dt) Then Return llsRet

        periods = New List(Of Integer)

        For i As Integer = 0 To dt.Rows.Count - 1
            ' Each cell is converted to Integer as it is added, so a text value such as "01"
            ' becomes 1.
            periods.Add(dt.Rows(i)(0))
        Next

        llsRet = periods

        Return llsRet
    End Function


#Region "Transfer"
    ''' <summary>
    ''' Passes the base class's definition data straight to TranData and returns its result.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        '定义

        Return Me.CurrentTransfer.TranData(Me.GetDefineData())

    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        '期间定义
        Dim bRet As Boolean = False
        ' Transfers period definitions built by the base class at month granularity.
        bRet = Me.CurrentTransfer.TranData(Me.GetPeriodSQL(Enums.ePeriodType.Month))
        TransferPeriod = bRet
    End Function
    ''' <summary>
    ''' Exports customers as projects of type 'WL', each at level 1, marked as detail and with no
    ''' parent. Rows owned by the current company, by '0001' or by an empty key are all included,
    ''' and DISTINCT removes duplicates among them.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""
        '往来单位
        sSQL = "SELECT distinct 'WL'" & Me.AppendColName("ProjTypeCode")
        sSQL &= vbCrLf & ",custcode" & Me.AppendColName("ProjCode")
        sSQL &= vbCrLf & ",custname" & Me.AppendColName("ProjName")
        sSQL &= vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        sSQL &= vbCrLf & ",1" & Me.AppendColName("ProjLevel")
        sSQL &= vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
        sSQL &= vbCrLf & " FROM  " & Me.GetTbName("bd_cubasdoc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ' The company key is quote-doubled the same way as in GetAccounts; every company-filtered
        ' query in this class repeats that step.
        sSQL &= vbCrLf & " where (pk_corp = '" & Replace(Convert.ToString(CurrentRowItem.ExpPara("m_PK_Corp")), "'", "''") & "' or pk_corp ='0001' or pk_corp= '')"
        sSQL &= vbCrLf & " and   dr = 0"
        sSQL &= vbCrLf & " union all"
        ' Adds one placeholder project whose code and name are both '往来单位代码丢失'. TransferBalance
        ' substitutes that same code when a balance has no customer code, so those balances still
        ' point at an existing project. The unioned branch needs no aliases because UNION takes
        ' column names from the first SELECT.
        sSQL &= vbCrLf & " SELECT distinct 'WL'"
        sSQL &= vbCrLf & ",'往来单位代码丢失'"
        sSQL &= vbCrLf & ",'往来单位代码丢失'"
        sSQL &= vbCrLf & ",'',1,1 "
        sSQL &= vbCrLf & " FROM  " & Me.GetTbName("bd_corp", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            sSQL &= vbCrLf & " FROM  dual"
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.UF Then
            sSQL &= vbCrLf & " FROM  " & Me.GetTbName("bd_corp", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        End If
        sSQL &= vbCrLf & " ORDER BY 1"
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Defines the single project type 'WL' that TransferProject's rows refer to.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""
        '往来单位
        sSQL = "select 'WL'" & Me.AppendColName("ProjTypeCode")
        sSQL &= vbCrLf & ",'往来单位'" & Me.AppendColName("ProjTypeName")
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Exports the company's chart of accounts, keeping subjects whose dr is 0 and joining each to
    ''' its type, whose typeindex becomes the category.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""
        '科目表
        sSQL = "SELECT distinct a.subjcode" & Me.AppendColName("AcctCode")
        sSQL &= vbCrLf & ",a.subjname" & Me.AppendColName("AcctName")
        sSQL &= vbCrLf & ",t.typeindex" & Me.AppendColName("AcctCate")
        ' Direction is 1 when balanorient is 1 and -1 for any other value; a subject with
        ' balanorient 2, for example, gets -1.
        sSQL &= vbCrLf & ",case when a.balanorient = 1 then 1 else -1 end" & Me.AppendColName("AcctDC")
        ' The correlated subquery groups by the outer subject, so it returns at most one row. It
        ' gives 1 if any auxiliary entry of the subject points at base info whose TABLEPKNAME is
        ' 'pk_cubasdoc', 0 if entries exist but none does, and NULL if the subject has no
        ' bd_subjass rows.
        sSQL &= vbCrLf & ",(select max(case  when i.TABLEPKNAME='pk_cubasdoc' then 1 else 0 end) fIsCust"
        sSQL &= vbCrLf & " from " & Me.GetTbName("bd_subjass s", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " , " & Me.GetTbName("bd_bdinfo i", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where s.pk_bdinfo = i.pk_bdinfo"
        sSQL &= vbCrLf & " and a.pk_accsubj = s.pk_accsubj"
        sSQL &= vbCrLf & " group by s.pk_accsubj"
        sSQL &= vbCrLf & ")" & Me.AppendColName("AcctProjCount")
        sSQL &= vbCrLf & " FROM " & Me.GetTbName("bd_accsubj a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & ", " & Me.GetTbName("bd_subjtype t", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where a.PK_CORP = '" & Replace(Convert.ToString(CurrentRowItem.ExpPara("m_PK_Corp")), "'", "''") & "'"
        sSQL &= vbCrLf & " and   a.dr = 0"
        sSQL &= vbCrLf & " and   a.pk_subjtype = t.pk_subjtype"
        sSQL &= vbCrLf & " Order by 1"

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns opening balances before BegPeriod in two parts joined by UNION ALL: a subject-level
    ''' rollup, and customer-level balances keyed by customer code.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        '余额
        Dim sSQL As String = ""
        '非项目余额
        sSQL = "SELECT distinct p.subjcode" & Me.AppendColName("AcctCode")
        sSQL &= vbCrLf & ",''" & Me.AppendColName("ProjCode1")
        ' The sign follows p's orientation: a debit of 500 and a credit of 200 give 300 when
        ' balanorient is 1, and -300 otherwise. Quantities use the same rule.
        sSQL &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)" & Me.AppendColName("BegBal")
        sSQL &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)" & Me.AppendColName("BegQty")
        sSQL &= vbCrLf & " FROM " & Me.GetTbName("bd_accsubj a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " ," & Me.GetTbName("bd_accsubj p", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " ," & Me.GetTbName("gl_balance b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where a.PK_CORP = '" & Replace(Convert.ToString(CurrentRowItem.ExpPara("m_PK_Corp")), "'", "''") & "'"
        sSQL &= vbCrLf & " and p.PK_CORP = a.PK_CORP"
        sSQL &= vbCrLf & " and b.PK_CORP = a.PK_CORP"
        sSQL &= vbCrLf & " and a.pk_accsubj = b.pk_accsubj"
        sSQL &= vbCrLf & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
        ' The prefix test is spelled per dialect: string + for SQLServer, || for Oracle, and
        ' substr/length for UF.
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer Then
            sSQL &= vbCrLf & " and a.subjcode Like p.subjcode + '%'"
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            sSQL &= vbCrLf & " and a.subjcode Like p.subjcode || '%'"
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.UF Then
            sSQL &= vbCrLf & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
        End If
        ' Year and period are compared as zero-padded text. BegPeriod 3 becomes '03', so periods
        ' '01' and '02' are summed and '10' is not. Without padding, '3' would sort after '10'.
        sSQL &= vbCrLf & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
        sSQL &= vbCrLf & " and b.period < '" & Format(CurrentRowItem.BegPeriod, "00") & "'"
        sSQL &= vbCrLf & " and b.dr = 0"
        sSQL &= vbCrLf & " group by p.pk_accsubj,p.subjcode,p.balanorient"
        sSQL &= vbCrLf & vbCrLf
        sSQL &= vbCrLf & " UNION ALL "
        '项目余额
        sSQL &= vbCrLf & " SELECT a.subjcode"
        ' A NULL customer code is replaced by the placeholder code that TransferProject adds as a
        ' project.
        sSQL &= vbCrLf & " ,case when f.valuecode is null then '往来单位代码丢失' else f.valuecode end"
        sSQL &= vbCrLf & " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
        sSQL &= vbCrLf & " ,(case when a.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"
        sSQL &= vbCrLf & " FROM " & Me.GetTbName("bd_accsubj a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " ," & Me.GetTbName("gl_balance b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ' The trailing space inside the name is trimmed by GetTbName before the alias is appended
        ' outside the call.
        sSQL &= vbCrLf & " ," & Me.GetTbName("gl_freevalue ", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " f"
        sSQL &= vbCrLf & " ," & Me.GetTbName("bd_bdinfo", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " i"
        sSQL &= vbCrLf & " where a.PK_CORP = '" & Replace(Convert.ToString(CurrentRowItem.ExpPara("m_PK_Corp")), "'", "''") & "'"
        sSQL &= vbCrLf & " and b.PK_CORP = a.PK_CORP"
        sSQL &= vbCrLf & " and i.TABLEPKNAME='pk_cubasdoc'"
        sSQL &= vbCrLf & " and a.pk_accsubj = b.pk_accsubj"
        sSQL &= vbCrLf & " and b.assid = f.freevalueid"
        sSQL &= vbCrLf & " and f.checktype = i.pk_bdinfo"
        sSQL &= vbCrLf & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
        sSQL &= vbCrLf & " and b.period < '" & Format(CurrentRowItem.BegPeriod, "00") & "'"
        sSQL &= vbCrLf & " and b.dr = 0"
        sSQL &= vbCrLf & " group by a.pk_accsubj,a.subjcode,a.balanorient,f.valuecode"
        ' The ORDER BY applies to the whole union, sorting by subject code and then project code.
        sSQL &= vbCrLf & " Order By 1,2"
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferBalanceFull() As Boolean
        '余额
        Dim sSQL As String = ""
        ' The text computes the same parent rollup and sign rule as TransferBalance's first part,
        ' but over periods BegPeriod through EndPeriod inclusive rather than before BegPeriod.
        sSQL = "SELECT distinct p.subjcode,''"
        sSQL &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount)"
        sSQL &= vbCrLf & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity)"
        sSQL &= vbCrLf & " FROM " & Me.GetTbName("bd_accsubj a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " ," & Me.GetTbName("bd_accsubj p", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " ," & Me.GetTbName("gl_balance b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where a.PK_CORP = '" & Replace(Convert.ToString(CurrentRowItem.ExpPara("m_PK_Corp")), "'", "''") & "'"
        sSQL &= vbCrLf & " and p.PK_CORP = a.PK_CORP"
        sSQL &= vbCrLf & " and b.PK_CORP = a.PK_CORP"
        sSQL &= vbCrLf & " and a.pk_accsubj = b.pk_accsubj"
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer Then
            sSQL &= vbCrLf & " and a.subjcode Like p.subjcode + '%'"
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            sSQL &= vbCrLf & " and a.subjcode Like p.subjcode || '%'"
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.UF Then
            sSQL &= vbCrLf & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
        End If
        sSQL &= vbCrLf & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
        sSQL &= vbCrLf & " and b.period >= '" & Format(CurrentRowItem.BegPeriod, "00") & "'"
        sSQL &= vbCrLf & " and b.period <= '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        sSQL &= vbCrLf & " and b.dr = 0"
        sSQL &= vbCrLf & " group by p.pk_accsubj,p.subjcode,p.balanorient"
        ' TranData is called once per period in the range, the first time without the extra
        ' argument and afterwards with True. The method returns True whatever those calls report.
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = ""
            If i = CurrentRowItem.BegPeriod Then
                Me.CurrentTransfer.TranData(sSQL)
            Else
                Me.CurrentTransfer.TranData(sSQL, True)
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Exports voucher detail lines for the company whose periods fall between BegPeriod and
    ''' EndPeriod of Year, one row per detail line.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""
        '凭证
        sSQL = "SELECT case when 1=1 then NULL else 0 end" & Me.AppendColName("Flag")
        sSQL &= vbCrLf & ",v.prepareddate" & Me.AppendColName("MakeDate")
        sSQL &= vbCrLf & ",v.period" & Me.AppendColName("IntPeriod")
        sSQL &= vbCrLf & ",t.vouchtypename" & Me.AppendColName("VchGroup")
        sSQL &= vbCrLf & ",v.no" & Me.AppendColName("GroupNum")
        sSQL &= vbCrLf & ",v.attachment" & Me.AppendColName("AttachmentCount")
        sSQL &= vbCrLf & ",a.subjcode" & Me.AppendColName("AcctCode")
        ' The customer code of a line comes from its assid through the customer base info. The
        ' subquery yields NULL when a line has none, and unlike the balances, no placeholder is
        ' substituted here.
        sSQL &= vbCrLf & ",(select f.valuecode "
        sSQL &= vbCrLf & " from " & Me.GetTbName("gl_freevalue f", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & ", " & Me.GetTbName("bd_bdinfo i", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where f.freevalueid = d.assid"
        sSQL &= vbCrLf & " and f.checktype = i.pk_bdinfo"
        sSQL &= vbCrLf & " and i.TABLEPKNAME='pk_cubasdoc' "
        sSQL &= vbCrLf & " and f.dr=0"
        sSQL &= vbCrLf & ")" & Me.AppendColName("ProjCode1")
        sSQL &= vbCrLf & ",d.explanation" & Me.AppendColName("Summary")
        sSQL &= vbCrLf & ",d.localdebitamount" & Me.AppendColName("DebitBal")
        sSQL &= vbCrLf & ",d.localcreditamount" & Me.AppendColName("CreditBal")
        sSQL &= vbCrLf & ",d.debitquantity" & Me.AppendColName("DebitQty")
        sSQL &= vbCrLf & ",d.creditquantity" & Me.AppendColName("CreditQty")
        ' MakeUser is the constant 1 for every line.
        sSQL &= vbCrLf & ",1" & Me.AppendColName("MakeUser")
        sSQL &= vbCrLf & " FROM " & Me.GetTbName("gl_voucher v", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & ", " & Me.GetTbName("gl_detail d ", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & ", " & Me.GetTbName("bd_voucherType t", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & ", " & Me.GetTbName("bd_accsubj a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL &= vbCrLf & " where v.pk_corp ='" & Replace(Convert.ToString(CurrentRowItem.ExpPara("m_PK_Corp")), "'", "''") & "'"
        ' The year is embedded without the "0000" formatting used in the balance queries, so the
        ' two match only for four-digit years.
        sSQL &= vbCrLf & " and v.year = '" & CurrentRowItem.Year & "'"
        ' Periods are zero-padded text, so BETWEEN '01' AND '12' compares as text, just as in the
        ' balance filters.
        sSQL &= vbCrLf & " and v.period between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        ' Vouchers with voucherkind 2 or 255, with a DISCARDFLAG other than 'N', or whose voucher
        ' or detail dr is not 0 are left out.
        sSQL &= vbCrLf & " and v.voucherkind <> 2 "
        sSQL &= vbCrLf & " and v.voucherkind <> 255 "
        sSQL &= vbCrLf & " and v.DISCARDFLAG='N'"
        sSQL &= vbCrLf & " and v.dr=0"
        sSQL &= vbCrLf & " and d.dr=0"
        sSQL &= vbCrLf & " and v.pk_voucher = d.pk_voucher"
        sSQL &= vbCrLf & " and v.pk_vouchertype = t.pk_vouchertype"
        sSQL &= vbCrLf & " and d.pk_accsubj = a.pk_accsubj"
        ' Ordering by voucher key and then detail key keeps each voucher's lines together and in
        ' stable order.
        sSQL &= vbCrLf & " order by v.pk_voucher,d.pk_detail"
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function


#End Region

#Region "ICC"

    ''' <summary>
    ''' Like the other inventory, wage and fixed-asset transfers below, this passes an empty SQL
    ''' string and returns TranData's result unchanged.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""
        '存货分类
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        '类别代码
        Dim sSQL As String = ""
        sSQL = ""

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        '存货档案
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        '仓库档案
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        '收发类别
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        '期初余额
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        '收发明细
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        '采购发票
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        '销售发票
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

#End Region

#Region "Wage"
    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

#End Region

#Region "FA"
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

#End Region

End Class
