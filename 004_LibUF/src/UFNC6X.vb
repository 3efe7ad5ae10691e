' Reads general-ledger data from a source spread over several databases and hands each data set to
' the inherited transfer service as SQL text. GetAccounts walks every database, group and company
' and builds one FinRowItem per accounting book, storing the book's keys in ExpPara and a
' connection to its database in ItemConn. The other methods read CurrentRowItem, so they rely on
' it being one of those rows. GetYears and GetPeriods read the period-scheme key, TransferAccount
' the chart key, TransferBalance and TransferVoucher the accounting-book key, and TransferProject,
' TransferVoucher and TransferBalanceFull the company key. Each Transfer method builds one query
' with dialect switches keyed on DataBaseType and returns the Boolean from
' CurrentTransfer.TranData; the inventory, fixed-asset and wage transfers pass empty queries.
Imports Core
Imports Std
''' <summary>
''' Declares no fields of its own. All shared state is reached through inherited members:
''' CurrentMainConfig for connection and checker setup, CurrentRowItem for the book being
''' transferred, and CurrentTransfer for sending each query.
''' </summary>
Public Class UFNC6X
    Inherits LibFinCollect


#Region "初始化数据源"
    ''' <summary>
    ''' Registers the checker entries for the general-ledger, inventory, fixed-asset and wage lists.
    ''' Each Checker pairs a numeric code with a table name. Entries go into each list in the order
    ''' written, and a table name may appear under several codes as separate entries.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' Every dialect branch in this class compares against DataBaseType: GetTbName, the
        ' concatenation switches in GetAccounts and the prefix test in TransferBalanceFull. This
        ' assignment therefore decides which SQL forms later queries contain.
        CurrentMainConfig.DataBaseType = 10000
        '总账检查器配置
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "BD_ACCASOA")) '科目资料设置
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "BD_ACCOUNT")) '科目资料设置
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "BD_MEASDOC")) '计量单位
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "Bd_ACCASS")) '可使用辅助项
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "BD_ACCASSITEM")) '科目使用辅助资料配置
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_BALANCE")) '总账检查器配置-余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "BD_ACCASOA")) '科目资料设置
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "BD_ACCOUNT")) '科目资料设置
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_DOCFREE1")) '自定义项档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ORG_DEPT")) '部门档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "BD_CUST_SUPPLIER")) '内部客商档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "BD_CUSTOMER")) '客户档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "BD_SUPPLIER")) '供应商档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_balance")) '期初余额
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "bd_accsubj")) '会计科目
        ' This entry has an empty table name, like every inventory, fixed-asset and wage entry
        ' that follows.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "ORG_DEPT"))    '部门
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "BD_CUST_SUPPLIER")) '内部客商档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "BD_CUSTOMER")) '客户档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "BD_SUPPLIER")) '供应商档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "ORG_DEPT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "BD_CUST_SUPPLIER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "BD_CUSTOMER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "BD_SUPPLIER")) '总账检查器配置-汇总凭证表
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_voucher")) '总账检查器配置-明细账
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_detail")) '凭证表
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_DOCFREE1")) '辅助核算表
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "bd_vouchertype")) '凭证类别
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ORG_DEPT")) '部门档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "BD_CUST_SUPPLIER")) '内部客商档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "BD_CUSTOMER")) '客户档案
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "BD_SUPPLIER")) '供应商档案
        '存货检查器配置
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "")) '仓库档案
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "")) '计量单位信息----名称默认规则
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "")) '计量单位信息----名称默认规则

        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "")) '商品分类-----名称默认规则
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "")) '商品档案----商品档案
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "")) '收发类别----名称默认规则
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "")) '采购类型----名称默认规则
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "")) '商品分类-----名称默认规则
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "")) '仓库档案----仓库名称默认规则

        '固定资产检查器配置
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "")) '固定资产类别
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "")) '固定资产卡片
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        '薪金
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub


    ''' <summary>
    ''' Returns False whatever the configuration or the current row.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list, so any caller that iterates the result has to
    ''' allow for Nothing.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Return Nothing
    End Function
#End Region


#Region "账套和期间期限信息"

    ''' <summary>
    ''' Trims the table name, then qualifies it with the database name only for Oracle. For example,
    ''' ("org_accountingbook A", "DB1") gives "DB1.org_accountingbook A" there, and
    ''' "org_accountingbook A" for SybaseASE, Sybase and KDB. An alias after the name survives
    ''' because Trim removes only leading and trailing spaces.
    ''' </summary>
    Private Function GetTbName(sTableName As String, sDbName As String) As String
        sTableName = Trim(sTableName)
        Dim sChrREsult As String = ""
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SybaseASE Then
            sChrREsult = sTableName
        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Sybase Then
            sChrREsult = sTableName
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            sChrREsult = sDbName & "." & sTableName
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.KDB Then
            sChrREsult = sTableName
        End If
        Return sChrREsult
    End Function

    ''' <summary>
    ''' Prepares a value for use inside a single-quoted SQL literal by doubling each apostrophe, so
    ''' a'b becomes a''b. Every quoted key in this class passes through here. Nothing and DBNull
    ''' become an empty string through Convert.ToString, so the literal reads ''.
    ''' </summary>
    Private Function SqlValue(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' 获取所有账套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        ' Stays Nothing when the function exits early at the empty-database check, so in that case
        ' the caller receives Nothing instead of an empty list.
        Dim returnList As List(Of FinRowItem) = Nothing
        Dim myList As New List(Of FinRowItem)


        Dim sSQL As String = ""
        Dim DBTemptable As DataTable
        Dim GROUPtable As DataTable
        Dim REStable1 As DataTable
        Dim REStable2 As DataTable


        ' Points the main connection at "master" so the databases can be enumerated. From here on,
        ' MainConn is replaced on every database pass, so after the method returns it refers to
        ' the last database visited.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Current, "master")

        ' Column 0 of each row in this table is used below as a database name, both to connect and
        ' as the qualifier passed to GetTbName.
        DBTemptable = CurrentMainConfig.MainConn.GetDataBases("ORG_CORP")

        '-----查该表格中所有可用的数据库
        If Common.CheckEmpty(DBTemptable) Then Exit Function

        ' i walks databases, j walks the groups of one database, k walks the companies of one
        ' group, and m walks the accounting books matched to one company. Every book that is found
        ' becomes one FinRowItem.
        Dim i, j, k As Integer
        For i = 0 To DBTemptable.Rows.Count - 1
            '连接该数据库
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Current, Common.FormatValue(DBTemptable.Rows(i)(0), Core.Enums.iDataFormat.Text, Nothing, -1))
            '获取该数据库中所有的账层
            sSQL = "select CODE"
            sSQL = sSQL & vbNewLine & " ,NAME"
            sSQL = sSQL & vbNewLine & " ,PK_GROUP"
            ' The fourth column joins CODE and NAME with '|'. Oracle and KDB get the || operator
            ' and the other types get +. For CODE 01 and NAME Main the value is 01|Main.
            If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Or Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.KDB Then
                sSQL = sSQL & vbNewLine & " ,CODE || '|' || NAME"
            Else
                sSQL = sSQL & vbNewLine & " ,CODE + '|' + NAME"
            End If
            sSQL = sSQL & vbNewLine & " from " & GetTbName("ORG_GROUP", Common.FormatValue(DBTemptable.Rows(i)(0), Core.Enums.iDataFormat.Text, Nothing, -1))
            sSQL = sSQL & vbNewLine & " order by 1"
            Me.CurrentMainConfig.MainConn.CommandText = sSQL
            GROUPtable = Me.CurrentMainConfig.MainConn.GetDataTable
            sSQL = ""
            ' A database with no groups moves the loop on to the next database instead of ending
            ' the search.
            If Common.CheckEmpty(GROUPtable) Then Continue For
            '获取账务核算本位币信息
            For j = 0 To GROUPtable.Rows.Count - 1
                sSQL = "select CODE"
                sSQL = sSQL & vbNewLine & " ,NAME"
                sSQL = sSQL & vbNewLine & " ,PK_CORP"
                If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Or Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.KDB Then
                    sSQL = sSQL & vbNewLine & " ,CODE || '|' || NAME"
                Else
                    sSQL = sSQL & vbNewLine & " ,CODE + '|' + NAME"
                End If
                sSQL = sSQL & vbNewLine & " from " & GetTbName("org_corp", Common.FormatValue(DBTemptable.Rows(i)(0), Core.Enums.iDataFormat.Text, Nothing, -1))
                ' Companies are limited to the current group through its key, which is column 2 of
                ' the group query.
                sSQL = sSQL & vbNewLine & " where PK_GROUP = '" & SqlValue(GROUPtable.Rows(j)(2)) & "'"
                sSQL = sSQL & vbNewLine & " order by 1"
                Me.CurrentMainConfig.MainConn.CommandText = sSQL
                REStable1 = Me.CurrentMainConfig.MainConn.GetDataTable
                sSQL = ""
                ' This Continue For belongs to the j loop, so a group without companies skips only
                ' to the next group.
                If Common.CheckEmpty(REStable1) Then Continue For
                For k = 0 To REStable1.Rows.Count - 1
                    '----------取核算本位币
                    sSQL = "select A.CODE"
                    sSQL = sSQL & vbNewLine & " ,A.NAME"
                    sSQL = sSQL & vbNewLine & " ,A.pk_accountingbook"
                    If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Or Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.KDB Then
                        sSQL = sSQL & vbNewLine & " ,A.CODE || '|' || A.NAME "
                    Else
                        sSQL = sSQL & vbNewLine & " ,A.CODE  + '|' +  A.NAME "
                    End If
                    sSQL = sSQL & vbNewLine & " ,a.pk_curraccchart"
                    sSQL = sSQL & vbNewLine & " ,A.pk_group"
                    sSQL = sSQL & vbNewLine & " ,A.pk_org"
                    sSQL = sSQL & vbNewLine & " ,A.pk_relorg"
                    sSQL = sSQL & vbNewLine & " ,B.pk_standardcurr "
                    sSQL = sSQL & vbNewLine & " ,A.pk_setofbook "
                    sSQL = sSQL & vbNewLine & " ,B.pk_accperiodscheme "
                    ' Books are joined to their set of books because the standard currency and the
                    ' period scheme are read from B, not A.
                    sSQL = sSQL & vbNewLine & " from " & GetTbName("org_accountingbook A", Common.FormatValue(DBTemptable.Rows(i)(0), Core.Enums.iDataFormat.Text, Nothing, -1))
                    sSQL = sSQL & vbNewLine & " , " & GetTbName("org_setofbook B", Common.FormatValue(DBTemptable.Rows(i)(0), Core.Enums.iDataFormat.Text, Nothing, -1))
                    sSQL = sSQL & vbNewLine & " WHERE A.pk_setofbook=B.pk_setofbook "
                    sSQL = sSQL & vbNewLine & " AND A.PK_Group='" & SqlValue(GROUPtable.Rows(j)(2)) & "'"
                    ' A book matches the company when its pk_relorg equals the company key or its
                    ' code begins with the company code. With company code 01, a book coded 0105
                    ' matches by prefix even when pk_relorg differs. A book that matches two
                    ' companies in a group is emitted once for each.
                    sSQL = sSQL & vbNewLine & " AND (A.pk_relorg ='" & SqlValue(REStable1.Rows(k)(2)) & "' or a.code like '" & SqlValue(REStable1.Rows(k)(0)) & "%')"
                    sSQL = sSQL & vbNewLine & " ORDER BY 1"
                    Me.CurrentMainConfig.MainConn.CommandText = sSQL
                    REStable2 = Me.CurrentMainConfig.MainConn.GetDataTable
                    For m As Integer = 0 To REStable2.Rows.Count - 1
                        Dim row As New FinRowItem
                        ' These column indexes follow the select list above: 0 CODE, 1 NAME, 2
                        ' pk_accountingbook, 4 pk_curraccchart, 5 pk_group, 7 pk_relorg, 8
                        ' pk_standardcurr, 9 pk_setofbook and 10 pk_accperiodscheme. Inserting or
                        ' reordering a select column shifts all of them.
                        row.Code = REStable2.Rows(m)(0)
                        row.Name = REStable2.Rows(m)(1)
                        ' CompanyName takes column 3 of the company query, which is the code|name
                        ' string rather than the bare name.
                        row.CompanyName = REStable1.Rows(k)(3)
                        row.ExpPara.Add("mDBName", DBTemptable.Rows(i)(0))
                        row.ExpPara.Add("m_PK_Group", REStable2.Rows(m)(5))
                        ' m_PK_Corp holds the book's pk_relorg. TransferProject, TransferVoucher
                        ' and TransferBalanceFull filter on this key.
                        row.ExpPara.Add("m_PK_Corp", REStable2.Rows(m)(7))
                        row.ExpPara.Add("m_PK_Org_AccountingBook", REStable2.Rows(m)(2))
                        row.ExpPara.Add("m_PK_AccChart", REStable2.Rows(m)(4))
                        row.ExpPara.Add("m_PK_Standardcurr", REStable2.Rows(m)(8))
                        row.ExpPara.Add("m_PK_SetofBook", REStable2.Rows(m)(9))
                        ' GetYears and GetPeriods read this key. TransferAccount reads
                        ' m_PK_AccChart, and the balance and voucher transfers read
                        ' m_PK_Org_AccountingBook.
                        row.ExpPara.Add("m_PK_AccPeriodScheme", REStable2.Rows(m)(10))
                        row.ExpPara.Add("m_Corp_Code", REStable1.Rows(k)(0))
                        ' Each row receives its own provider bound to its database, so later
                        ' queries run against that database no matter where MainConn points by
                        ' then.
                        row.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Current, Common.FormatValue(DBTemptable.Rows(i)(0), Core.Enums.iDataFormat.Text, Nothing, -1))
                        myList.Add(row)
                    Next
                Next
            Next
        Next
        returnList = myList
        Return returnList
    End Function


    ''' <summary>
    ''' Returns an empty string. The company text for each book travels in FinRowItem.CompanyName,
    ''' which GetAccounts sets.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Reads the lowest and highest periodyear of the row's period scheme and returns every year in
    ''' between, inclusive. A minimum of 2019 and a maximum of 2022 give 2019, 2020, 2021 and 2022.
    ''' If the two are equal, the list has one year.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim returnList As List(Of Integer) = Nothing
        Dim iFirstyear, iLastyear As Integer
        Dim listResult As List(Of Integer)

        Dim sSQL As String = ""
        Dim YearTable As DataTable = Nothing

        ' Both aggregates come back in a single row, so the first and the last row read below are
        ' the same row.
        sSQL = "select distinct min(periodyear),max(periodyear) "
        sSQL = sSQL & vbNewLine & " from " & GetTbName("bd_accperiod", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " where pk_accperiodscheme='" & SqlValue(CurrentRowItem.ExpPara("m_PK_AccPeriodScheme")) & "'"
        sSQL = sSQL & vbNewLine & " Order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        YearTable = CurrentRowItem.ItemConn.GetDataTable()
        ' An empty result ends the function with Nothing as its return value.
        If Common.CheckEmpty(YearTable) Then
            Exit Function
        End If
        iFirstyear = YearTable.Rows(0)(0)
        iLastyear = YearTable.Rows(YearTable.Rows.Count - 1)(1)
        listResult = New List(Of Integer)
        ' The loop adds nothing when iFirstyear is greater than iLastyear, so an empty list comes
        ' back rather than Nothing.
        For actYear As Integer = iFirstyear To iLastyear
            listResult.Add(actYear)
        Next

        returnList = listResult
        Return returnList
    End Function

    ''' <summary>
    ''' Lists the distinct accperiodmth values of the row's period scheme whose YEARMTH starts with
    ''' the formatted BegYear text. The values come back in ascending order, one Integer per row.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim returnList As List(Of Integer) = Nothing
        Dim listResult As List(Of Integer)

        Dim sSQL As String = ""
        Dim PeriodTable As DataTable = Nothing
        '先获取期间的长度
        sSQL = "select distinct accperiodmth "
        sSQL = sSQL & vbNewLine & " from " & GetTbName("bd_accperiodmonth", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " where pk_accperiodscheme='" & SqlValue(CurrentRowItem.ExpPara("m_PK_AccPeriodScheme")) & "' "
        sSQL = sSQL & vbNewLine & " and YEARMTH like '" & String.Format(CurrentRowItem.BegYear, "0000") & "%'"
        sSQL = sSQL & vbNewLine & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        PeriodTable = CurrentRowItem.ItemConn.GetDataTable()
        ' When no period matches, the function returns Nothing.
        If Common.CheckEmpty(PeriodTable) Then Exit Function

        listResult = New List(Of Integer)
        For actperiod As Integer = 0 To PeriodTable.Rows.Count - 1
            ' Each value goes through VB's implicit conversion to Integer, so a text value such as
            ' '03' becomes 3.
            listResult.Add(PeriodTable.Rows(actperiod)(0))
        Next
        returnList = listResult

        Return returnList
    End Function

    ''' <summary>
    ''' Passes the query from the inherited GetDefineData to TranData unchanged and returns its
    ''' result.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Requests monthly periods with a second argument of 0 from the inherited GetPeriodSQL and
    ''' returns the TranData result.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bResult As Boolean = False
        bResult = CurrentTransfer.TranData(GetPeriodSQL(Enums.ePeriodType.Month, 0))
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the auxiliary-item list as five UNIONed selects, one for each type code: Dept, WBKS,
    ''' NBKS, KH and GYS. Every item has level 1, is a detail item and has an empty parent code.
    ''' Output column names come only from the first select, which is why only it calls
    ''' AppendColName.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        '----------构建核算项目表
        sSQL = "Select 'Dept'" & AppendColName("ProjTypeCode")
        sSQL = sSQL & vbNewLine & ",CODE" & AppendColName("ProjCode")
        sSQL = sSQL & vbNewLine & ",NAME" & AppendColName("ProjName")
        sSQL = sSQL & vbNewLine & ",''" & AppendColName("ProjParentCode")
        sSQL = sSQL & vbNewLine & ",1" & AppendColName("ProjLevel")
        sSQL = sSQL & vbNewLine & ",1" & AppendColName("ProjIsDetail")
        sSQL = sSQL & vbNewLine & " From " & GetTbName("ORG_DEPT", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ' A row qualifies when its PK_ORG equals the fixed GLOBLE00000000000000 literal or the
        ' book's m_PK_Corp value. The same test repeats in every branch.
        sSQL = sSQL & vbNewLine & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'))"
        ' UNION, not UNION ALL, so identical rows across branches, or within one branch, appear
        ' only once.
        sSQL = sSQL & vbNewLine & " union "
        ' The WBKS and NBKS branches both read BD_CUST_SUPPLIER with the same filter, so each such
        ' record is listed under both type codes.
        sSQL = sSQL & vbNewLine & " Select 'WBKS',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sSQL = sSQL & vbNewLine & " From " & GetTbName("BD_CUST_SUPPLIER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'))"
        sSQL = sSQL & vbNewLine & " union "
        sSQL = sSQL & vbNewLine & " Select 'NBKS',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sSQL = sSQL & vbNewLine & " From " & GetTbName("BD_CUST_SUPPLIER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'))"
        sSQL = sSQL & vbNewLine & " union "
        sSQL = sSQL & vbNewLine & " Select 'KH',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sSQL = sSQL & vbNewLine & " From " & GetTbName("BD_CUSTOMER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'))"
        sSQL = sSQL & vbNewLine & " union "
        sSQL = sSQL & vbNewLine & " Select 'GYS',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sSQL = sSQL & vbNewLine & " From " & GetTbName("BD_SUPPLIER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'))"
        ' Results are sorted by type code, then by item code.
        sSQL = sSQL & vbNewLine & " order by 1,2"
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Produces one row per type code by selecting a constant from each source table; UNION
    ''' collapses the repeats. A type therefore appears only when its source table has at least one
    ''' row: an empty ORG_DEPT leaves Dept out of the result.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        '----------构建核算项目类别表
        sSQL = "select 'Dept'" & AppendColName("ProjTypeCode")
        sSQL = sSQL & vbNewLine & ",'部门'" & AppendColName("ProjTypeName")
        sSQL = sSQL & vbNewLine & " from " & GetTbName("ORG_DEPT", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Union select distinct 'WBKS','外部客商' from " & GetTbName("BD_CUST_SUPPLIER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Union select distinct 'NBKS','内部客商' from " & GetTbName("BD_CUST_SUPPLIER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Union select distinct 'KH','客户' from " & GetTbName("BD_CUSTOMER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " Union select distinct 'GYS','供应商' from " & GetTbName("BD_SUPPLIER", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSQL = sSQL & vbNewLine & " order by 1"
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

#End Region
#Region "基础建设"
    ''' <summary>
    ''' Lists each subject of the book's chart with its code, name, category, balance direction and
    ''' up to five auxiliary project types. A is the chart-subject table, B the account, C the unit,
    ''' D the auxiliary assignment, and E01 to E05 one auxiliary slot each.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim strSql, strProjTypeCode, strProjCode1 As String

        strSql = ""
        strProjTypeCode = ""
        strProjCode1 = ""
        strSql = "Select B.CODE " & AppendColName("AcctCode")
        ' The name falls back to A.NAME when B.NAME is null, empty or '~'. GetSQLCase and
        ' GetSQLIsNull write the CASE and the null test in the configured dialect.
        strSql = strSql & vbNewLine & "," & Core.SQLOperator.GetSQLCase(Me.CurrentMainConfig.DataBaseType, New String() {Core.SQLOperator.GetSQLIsNull(Me.CurrentMainConfig.DataBaseType, "B.NAME", "''") & "='' or B.NAME='~'", "A.NAME", "B.NAME"}) & AppendColName("AcctName")
        ' AcctCate is the first character of the account code, so code 1002 gives category 1.
        strSql = strSql & vbNewLine & " ," & Core.SQLOperator.GetSQLSubString(Me.CurrentMainConfig.DataBaseType, "B.Code", 1, CStr(1)) & AppendColName("AcctCate")
        ' balanorient '1' maps to -1, and any other value, null included, maps to 1.
        strSql = strSql & vbNewLine & " ,case when B.balanorient = '1' then -1 else 1 end" & AppendColName("AcctDC")
        ' AcctProjCount adds 1 for each of E01 to E05 that found a non-empty code. An account
        ' linked to the Dept and KH items counts 2.
        strSql = strSql & vbNewLine & " ,case when E01.Code is null or E01.Code='' then 0 else 1 end "
        ' Format(I, "00") produces the aliases E02 to E05, which must match the aliases written by
        ' the join loop below.
        For I As Integer = 2 To 5
            strSql = strSql & vbNewLine & " + case when E" & Format(I, "00") & ".Code is null Or E" & Format(I, "00") & ".Code ='' then 0 else 1 end "
        Next I
        strSql = strSql & vbNewLine & AppendColName("AcctProjCount")
        For I As Integer = 1 To 5
            Select Case I
                Case 1
                    strProjTypeCode = "Dept"
                Case 2
                    strProjTypeCode = "WBKS"
                Case 3
                    strProjTypeCode = "NBKS"
                Case 4
                    strProjTypeCode = "KH"
                Case 5
                    strProjTypeCode = "GYS"
            End Select
            ' A slot whose join found nothing yields an empty string, not null. With only KH
            ' present, slots 1 to 5 read '', '', '', 'KH', ''.
            strSql = strSql & vbNewLine & " ,case when E" & Format(I, "00") & ".code is null or E" & Format(I, "00") & ".Code='' then '' else '" & strProjTypeCode & "' end"
            Select Case I
                Case 1
                    strSql = strSql & vbNewLine & AppendColName("AcctProjTypeCode1")
                Case 2
                    strSql = strSql & vbNewLine & AppendColName("AcctProjTypeCode2")
                Case 3
                    strSql = strSql & vbNewLine & AppendColName("AcctProjTypeCode3")
                Case 4
                    strSql = strSql & vbNewLine & AppendColName("AcctProjTypeCode4")
                Case 5
                    strSql = strSql & vbNewLine & AppendColName("AcctProjTypeCode5")
            End Select
        Next I
        strSql = strSql & vbNewLine & " From " & GetTbName("BD_ACCASOA A", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCOUNT B", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSql = strSql & vbNewLine & " On A.PK_ACCOUNT=B.PK_ACCOUNT "
        strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_MEASDOC C", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSql = strSql & vbNewLine & " On B.UNIT=C.PK_MEASDOC "
        strSql = strSql & vbNewLine & " Left Join " & GetTbName("Bd_ACCASS D", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ' Only D rows with Id = 1 are joined here; each E join below reads every auxiliary item
        ' of the account on its own.
        strSql = strSql & vbNewLine & " on A.PK_ACCASOA = D.pk_accasoa AND D.Id=1"
        ' Slot 1 looks up item code 0001 (from Format(1, "0000")), and slots 2 to 5 look up 0004,
        ' 0005, 0012 and 0013. These pair with the type codes Dept, WBKS, NBKS, KH and GYS in the
        ' same order.
        For I As Integer = 1 To 5
            Select Case I
                Case 1
                    strProjCode1 = Format(I, "0000")
                    strProjTypeCode = "Dept"
                Case 2
                    strProjCode1 = "0004"
                    strProjTypeCode = "WBKS"
                Case 3
                    strProjCode1 = "0005"
                    strProjTypeCode = "NBKS"
                Case 4
                    strProjCode1 = "0012"
                    strProjTypeCode = "KH"
                Case 5
                    strProjCode1 = "0013"
                    strProjTypeCode = "GYS"
            End Select
            ' The subquery pairs each auxiliary assignment with its item and keeps only the rows
            ' carrying this slot's item code; those rows are then left-joined to A by pk_accasoa.
            strSql = strSql & vbNewLine & " Left Join (select X.pk_accasoa, Y.Code from " & GetTbName("Bd_ACCASS X", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " inner join " & GetTbName("BD_ACCASSITEM Y", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " on X.Pk_Entity = Y.pk_accassitem "
            strSql = strSql & vbNewLine & " and Y.Code = '" & strProjCode1 & "') E" & Format(I, "00")
            strSql = strSql & vbNewLine & " on A.PK_ACCASOA = E" & Format(I, "00") & ".pk_accasoa "

        Next I
        ' Only subjects of the book's chart are returned, sorted by account code.
        strSql = strSql & vbNewLine & " Where A.PK_ACCCHART='" & SqlValue(CurrentRowItem.ExpPara("m_PK_AccChart")) & "'"
        strSql = strSql & vbNewLine & " Order By B.CODE"
        Return Me.CurrentTransfer.TranData(strSql)
    End Function

    ''' <summary>
    ''' Builds opening balances at BegPeriod of the row's Year from GL_BALANCE. The first union part
    ''' gives one total per account, with the five project codes NULL. The second gives totals per
    ''' account and auxiliary combination. Amounts and quantities are debit minus credit, negated
    ''' when balanorient is '1'.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        '------------取科目期初
        Dim strSql As String = ""

        ' For period 1 only PERIOD '00' is read. Otherwise every stored period below BegPeriod is
        ' summed: BegPeriod 4 reads '00' through '03', because the comparison is on two-digit
        ' text.
        If CurrentRowItem.BegPeriod = 1 Then
            strSql = "Select C.CODE" & AppendColName("AcctCode")
            For I = 1 To 5
                strSql = strSql & vbNewLine & ",NULL"
                Select Case I
                    Case 1
                        strSql = strSql & vbNewLine & AppendColName("ProjCode1")
                    Case 2
                        strSql = strSql & vbNewLine & AppendColName("ProjCode2")
                    Case 3
                        strSql = strSql & vbNewLine & AppendColName("ProjCode3")
                    Case 4
                        strSql = strSql & vbNewLine & AppendColName("ProjCode4")
                    Case 5
                        strSql = strSql & vbNewLine & AppendColName("ProjCode5")
                End Select
            Next I
            ' Debit 500 and credit 200 give -300 when balanorient is '1' and 300 for any other
            ' orientation.
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT))" & AppendColName("BegBal")
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY))" & AppendColName("BegQty")
            strSql = strSql & vbNewLine & " From " & GetTbName("GL_BALANCE A", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCASOA B", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On A.PK_ACCASOA=B.PK_ACCASOA"
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCOUNT C", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
            strSql = strSql & vbNewLine & " Where (A.PK_ACCOUNTINGBOOK='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Org_AccountingBook")) & "') And " & "(A.YEAR='" & CurrentRowItem.Year & "') And " & "(A.PERIOD='00')"
            strSql = strSql & vbNewLine & " GROUP BY C.CODE,C.balanorient"
            ' UNION ALL keeps both parts, so a balance that carries a department is counted once
            ' in the account total and once in its breakdown row.
            strSql = strSql & vbNewLine & " union all "
            strSql = strSql & vbNewLine & " Select C.CODE"
            strSql = strSql & vbNewLine & " ,E.CODE"
            strSql = strSql & vbNewLine & " ,G.CODE"
            strSql = strSql & vbNewLine & " ,H.CODE"
            strSql = strSql & vbNewLine & " ,J.CODE"
            strSql = strSql & vbNewLine & " ,K.CODE"
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"
            strSql = strSql & vbNewLine & " From " & GetTbName("GL_BALANCE A", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCASOA B", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On A.PK_ACCASOA=B.PK_ACCASOA"
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCOUNT C", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
            ' D maps the balance row's ASSID to auxiliary fields: f1 to ORG_DEPT, f4 and f5 to
            ' BD_CUST_SUPPLIER, f12 to BD_CUSTOMER and f13 to BD_SUPPLIER. These feed ProjCode1 to
            ' ProjCode5 in that order.
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("GL_DOCFREE1 D", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On A.ASSID=D.ASSID"
            strSql = strSql & vbNewLine & " left join " & GetTbName("ORG_DEPT E", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On D.f1 = E.Pk_Dept "
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUST_SUPPLIER G", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on D.f4 = G.Pk_Cust_Sup"
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUST_SUPPLIER H", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on D.F5 = h.pk_cust_sup"
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUSTOMER J", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on d.f12 = j.pk_customer"
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_SUPPLIER K", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on d.f13= K.Pk_Supplier"
            strSql = strSql & vbNewLine & " Where (A.PK_ACCOUNTINGBOOK='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Org_AccountingBook")) & "')"
            strSql = strSql & vbNewLine & " And (A.YEAR='" & CurrentRowItem.Year & "')"
            strSql = strSql & vbNewLine & " And (A.PERIOD='00')"
            ' A balance with no resolved auxiliary code is left out of this part, since the
            ' account total above already covers it.
            strSql = strSql & vbNewLine & " And (E.CODE is not null "
            strSql = strSql & vbNewLine & " or G.CODE is not null "
            strSql = strSql & vbNewLine & " or H.CODE is not null "
            strSql = strSql & vbNewLine & " or J.CODE is not null "
            strSql = strSql & vbNewLine & " or K.CODE is not null )"
            strSql = strSql & vbNewLine & " group by C.CODE,C.balanorient,E.Code,G.CODE,H.CODE,J.CODE,K.CODE"
            ' The sort applies to the combined result: by account first, then by each project
            ' code.
            strSql = strSql & vbNewLine & " order by 1,2,3,4,5,6,7"
        Else
            strSql = "Select C.CODE" & AppendColName("AcctCode")
            For I = 1 To 5
                strSql = strSql & vbNewLine & ",NULL"
                Select Case I
                    Case 1
                        strSql = strSql & vbNewLine & AppendColName("ProjCode1")
                    Case 2
                        strSql = strSql & vbNewLine & AppendColName("ProjCode2")
                    Case 3
                        strSql = strSql & vbNewLine & AppendColName("ProjCode3")
                    Case 4
                        strSql = strSql & vbNewLine & AppendColName("ProjCode4")
                    Case 5
                        strSql = strSql & vbNewLine & AppendColName("ProjCode5")
                End Select
            Next I
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT))" & AppendColName("BegBal")
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY))" & AppendColName("BegQty")
            strSql = strSql & vbNewLine & " From " & GetTbName("GL_BALANCE A", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCASOA B", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On A.PK_ACCASOA=B.PK_ACCASOA"
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCOUNT C", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
            ' The same two-part query as the first branch; only the period test changes to a text
            ' comparison below BegPeriod. Format "00" keeps the width at two digits, so period 10
            ' compares as '10' and sorts after '09'.
            strSql = strSql & vbNewLine & " Where (A.PK_ACCOUNTINGBOOK='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Org_AccountingBook")) & "') And " & "(A.YEAR='" & CurrentRowItem.Year & "') And " & "(A.PERIOD < '" & Format(CurrentRowItem.BegPeriod, "00") & "')"
            strSql = strSql & vbNewLine & " GROUP BY C.CODE,C.balanorient"
            strSql = strSql & vbNewLine & " union all "
            strSql = strSql & vbNewLine & " Select C.CODE"
            strSql = strSql & vbNewLine & " ,E.CODE"
            strSql = strSql & vbNewLine & " ,G.CODE"
            strSql = strSql & vbNewLine & " ,H.CODE"
            strSql = strSql & vbNewLine & " ,J.CODE"
            strSql = strSql & vbNewLine & " ,K.CODE"
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"
            strSql = strSql & vbNewLine & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"
            strSql = strSql & vbNewLine & " From " & GetTbName("GL_BALANCE A", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCASOA B", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On A.PK_ACCASOA=B.PK_ACCASOA"
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("BD_ACCOUNT C", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
            strSql = strSql & vbNewLine & " Left Join " & GetTbName("GL_DOCFREE1 D", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On A.ASSID=D.ASSID"
            strSql = strSql & vbNewLine & " left join " & GetTbName("ORG_DEPT E", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On D.f1 = E.Pk_Dept "
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUST_SUPPLIER G", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on D.f4 = G.Pk_Cust_Sup"
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUST_SUPPLIER H", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on D.F5 = h.pk_cust_sup"
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUSTOMER J", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on d.f12 = j.pk_customer"
            strSql = strSql & vbNewLine & " left join " & GetTbName("BD_SUPPLIER K", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on d.f13= K.Pk_Supplier"
            strSql = strSql & vbNewLine & " Where (A.PK_ACCOUNTINGBOOK='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Org_AccountingBook")) & "')"
            strSql = strSql & vbNewLine & " And (A.YEAR='" & CurrentRowItem.Year & "')"
            strSql = strSql & vbNewLine & " And (A.PERIOD < '" & Format(CurrentRowItem.BegPeriod, "00") & "')"
            strSql = strSql & vbNewLine & " And (E.CODE is not null "
            strSql = strSql & vbNewLine & " or G.CODE is not null "
            strSql = strSql & vbNewLine & " or H.CODE is not null "
            strSql = strSql & vbNewLine & " or J.CODE is not null "
            strSql = strSql & vbNewLine & " or K.CODE is not null )"
            strSql = strSql & vbNewLine & " group by C.CODE,C.balanorient,E.Code,G.CODE,H.CODE,J.CODE,K.CODE"
            strSql = strSql & vbNewLine & " order by 1,2,3,4,5,6,7"
        End If
        ' The single combined query goes to TranData, and its result becomes the method's result.
        Return Me.CurrentTransfer.TranData(strSql)
    End Function

    ''' <summary>
    ''' Runs one query per period from BegPeriod to EndPeriod. Each query returns, for each subject
    ''' code, that period's opening amount and quantity plus its debit and credit movements.
    ''' Subjects come from bd_accsubj for the book's m_PK_Corp, and each parent code rolls up its
    ''' children's rows.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSql As String = ""
        '----------构建余额期初表
        For intPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            strSql = "SELECT subjcode" & AppendColName("Code")
            strSql = strSql & vbNewLine & ",qj " & AppendColName("IntPeriod")
            strSql = strSql & vbNewLine & " ,sum(qcje)" & AppendColName("BegBal")
            strSql = strSql & vbNewLine & " ,sum(qcsl)" & AppendColName("BegQty")
            strSql = strSql & vbNewLine & " ,sum(jf)" & AppendColName("DebitBal")
            strSql = strSql & vbNewLine & " ,sum(df)" & AppendColName("CreditBal")
            strSql = strSql & vbNewLine & " ,sum(jfsl)" & AppendColName("DebitQty")
            strSql = strSql & vbNewLine & " ,sum(dfsl)" & AppendColName("CreditQty")
            strSql = strSql & vbNewLine & " from ("
            strSql = strSql & vbNewLine & "SELECT p.subjcode"
            ' The loop period is written in as a literal, so every row of one call carries the
            ' same IntPeriod.
            strSql = strSql & vbNewLine & "," & CStr(intPeriod) & " qj "
            ' The sign is +1 when balanorient is 1 and -1 otherwise; debit 800 and credit 300 with
            ' balanorient 1 give 500.
            strSql = strSql & vbNewLine & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount) qcje"
            strSql = strSql & vbNewLine & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) qcsl"
            strSql = strSql & vbNewLine & " ,0 jf"
            strSql = strSql & vbNewLine & " ,0 df"
            strSql = strSql & vbNewLine & " ,0 jfsl"
            strSql = strSql & vbNewLine & " ,0 dfsl"
            strSql = strSql & vbNewLine & " FROM " & GetTbName("gl_balance b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " ," & GetTbName("bd_accsubj a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            ' a is the subject that owns the balance row, and p is any subject whose code is a
            ' prefix of a's code. A balance on 100201 is therefore counted toward 1002, toward
            ' 100201 itself, and toward any other prefix code that exists.
            strSql = strSql & vbNewLine & " ," & GetTbName("bd_accsubj p", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " where a.PK_CORP = '" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'"
            strSql = strSql & vbNewLine & " and p.PK_CORP = a.PK_CORP"
            strSql = strSql & vbNewLine & " and b.PK_CORP = a.PK_CORP"
            strSql = strSql & vbNewLine & " and a.pk_accsubj = b.pk_accsubj"
            ' The prefix test is written per dialect: + concatenation with LIKE for SybaseASE, ||
            ' with LIKE for Oracle, and a substr and length comparison for KDB.
            If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SybaseASE Then
                strSql = strSql & vbNewLine & " and a.subjcode Like p.subjcode + '%'"
            ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
                strSql = strSql & vbNewLine & " and a.subjcode Like p.subjcode || '%'"
            ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.KDB Then
                strSql = strSql & vbNewLine & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
            End If
            strSql = strSql & vbNewLine & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
            strSql = strSql & vbNewLine & " and b.period = '" & Format(intPeriod, "00") & "'"
            ' Only balance rows whose dr is 0 or null are read.
            strSql = strSql & vbNewLine & " and (b.dr = 0 or b.dr is null)"
            strSql = strSql & vbNewLine & " group by p.pk_accsubj,p.subjcode,p.balanorient"
            ' The second part contributes the period's debit and credit movements with zero
            ' opening values. The outer sum merges both parts into one row per subject and period.
            strSql = strSql & vbNewLine & vbNewLine & " UNION ALL " & vbNewLine
            strSql = strSql & vbNewLine & " SELECT p.subjcode"
            strSql = strSql & vbNewLine & "," & CStr(intPeriod) & " qj "
            strSql = strSql & vbNewLine & " ,0 qcje"
            strSql = strSql & vbNewLine & " ,0 qcsl"
            strSql = strSql & vbNewLine & " ,b.localdebitamount jf"
            strSql = strSql & vbNewLine & " ,b.localcreditamount df"
            strSql = strSql & vbNewLine & " ,b.debitquantity jfsl"
            strSql = strSql & vbNewLine & " ,b.creditquantity dfsl"
            strSql = strSql & vbNewLine & " FROM " & GetTbName("gl_balance b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " ," & GetTbName("bd_accsubj a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " ," & GetTbName("bd_accsubj p", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSql = strSql & vbNewLine & " where a.PK_CORP = '" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'"
            strSql = strSql & vbNewLine & " and p.PK_CORP = a.PK_CORP"
            strSql = strSql & vbNewLine & " and b.PK_CORP = a.PK_CORP"
            strSql = strSql & vbNewLine & " and a.pk_accsubj = b.pk_accsubj"
            If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SybaseASE Then
                strSql = strSql & vbNewLine & " and a.subjcode Like p.subjcode + '%'"
            ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
                strSql = strSql & vbNewLine & " and a.subjcode Like p.subjcode || '%'"
            ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.KDB Then
                strSql = strSql & vbNewLine & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
            End If
            strSql = strSql & vbNewLine & " and b.year = '" & Format(CurrentRowItem.Year, "0000") & "'"
            strSql = strSql & vbNewLine & " and b.period = '" & Format(intPeriod, "00") & "'"
            strSql = strSql & vbNewLine & " and (b.dr = 0 or b.dr is null)"
            strSql = strSql & vbNewLine & " ) a"
            ' Grouping on subjcode and qj folds the opening row and the movement rows of a subject
            ' into a single output row.
            strSql = strSql & vbNewLine & " group by subjcode,qj"
            strSql = strSql & vbNewLine & " order by 1,2"
            ' The second argument to TranData is False only for the first period in the range and
            ' True for every later one. For example, periods 3 to 5 make three calls with False,
            ' True, True. The method returns False as soon as one of these calls fails.
            If Not Me.CurrentTransfer.TranData(strSql, intPeriod <> CurrentRowItem.BegPeriod) Then Return False
        Next
        ' Reached only when every period succeeded. An empty range, with BegPeriod greater than
        ' EndPeriod, runs no query and still returns True.
        Return True
    End Function

    ''' <summary>
    ''' Returns one row per voucher detail line in BegPeriod through EndPeriod of the row's Year for
    ''' the book. Auxiliary slot codes are resolved through GL_DOCFREE1 using the same
    ''' field-to-table mapping as TransferBalance.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSql As String = ""

        strSql = ""
        '----------构建凭证表凭证部分
        strSql = "SELECT NULL" & AppendColName("Flag")
        strSql = strSql & vbNewLine & " ,voucher.prepareddate" & AppendColName("MakeDate")
        strSql = strSql & vbNewLine & " ,voucher.period" & AppendColName("IntPeriod")
        ' The voucher type joins only when its PK_ORG is the fixed global literal or the book's
        ' company; otherwise VchGroup is null for that voucher.
        strSql = strSql & vbNewLine & " ,vouType.Name" & AppendColName("VchGroup")
        strSql = strSql & vbNewLine & " ,voucher.NUM" & AppendColName("GroupNum")
        strSql = strSql & vbNewLine & " ,voucher.attachment" & AppendColName("AttachmentCount")
        strSql = strSql & vbNewLine & " ,detail.ACCOUNTCODE" & AppendColName("AcctCode")
        strSql = strSql & vbNewLine & " ,E.CODE" & AppendColName("ProjCode1")
        strSql = strSql & vbNewLine & " ,G.CODE" & AppendColName("ProjCode2")
        strSql = strSql & vbNewLine & " ,H.CODE" & AppendColName("ProjCode3")
        strSql = strSql & vbNewLine & " ,J.CODE" & AppendColName("ProjCode4")
        strSql = strSql & vbNewLine & " ,K.CODE" & AppendColName("ProjCode5")
        strSql = strSql & vbNewLine & " ,detail.explanation" & AppendColName("Summary")
        strSql = strSql & vbNewLine & " ,detail.localdebitamount" & AppendColName("DebitBal")
        strSql = strSql & vbNewLine & " ,detail.localcreditamount" & AppendColName("CreditBal")
        strSql = strSql & vbNewLine & " ,detail.debitquantity" & AppendColName("DebitQty")
        strSql = strSql & vbNewLine & " ,detail.creditquantity" & AppendColName("CreditQty")
        strSql = strSql & vbNewLine & " ,voucher.billmaker" & AppendColName("MakeUser")
        strSql = strSql & vbNewLine & " From " & GetTbName("gl_voucher voucher", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSql = strSql & vbNewLine & " Left Join " & GetTbName("gl_detail detail", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On voucher.pk_voucher=detail.pk_voucher"
        strSql = strSql & vbNewLine & " Left Join " & GetTbName("GL_DOCFREE1 Free", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On detail.Assid=Free.Assid"
        strSql = strSql & vbNewLine & " Left Join " & GetTbName("bd_vouchertype vouType", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on voucher.pk_vouchertype = vouType.Pk_Vouchertype"
        strSql = strSql & vbNewLine & " and ((vouType.PK_ORG='GLOBLE00000000000000') Or (vouType.PK_ORG='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Corp")) & "'))"
        strSql = strSql & vbNewLine & " left join " & GetTbName("ORG_DEPT E", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " On Free.f1 = E.Pk_Dept "
        strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUST_SUPPLIER G", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on Free.f4 = G.Pk_Cust_Sup"
        strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUST_SUPPLIER H", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on Free.F5 = h.pk_cust_sup"
        strSql = strSql & vbNewLine & " left join " & GetTbName("BD_CUSTOMER J", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on Free.f12 = j.pk_customer"
        strSql = strSql & vbNewLine & " left join " & GetTbName("BD_SUPPLIER K", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & " on Free.f13= K.Pk_Supplier"
        strSql = strSql & vbNewLine & " Where (voucher.PK_ACCOUNTINGBOOK='" & SqlValue(CurrentRowItem.ExpPara("m_PK_Org_AccountingBook")) & "')"
        strSql = strSql & vbNewLine & " And (voucher.year='" & CurrentRowItem.Year & "')"
        ' Discarded vouchers and rows with a nonzero dr are excluded. The period range is compared
        ' as two-digit text, so 1 to 12 becomes '01' to '12'.
        strSql = strSql & vbNewLine & " And (voucher.discardflag <> 'Y' )"
        strSql = strSql & vbNewLine & " And (voucher.dr = 0 )"
        strSql = strSql & vbNewLine & " And (voucher.period between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "' )"
        strSql = strSql & vbNewLine & " And (detail.dr = 0 )"
        ' Rows are sorted by period, voucher type name, voucher number and then preparation date,
        ' so the lines of one voucher stay together.
        strSql = strSql & vbNewLine & " Order By 3,4,5,2"
        Return Me.CurrentTransfer.TranData(strSql)
    End Function

    ''' <summary>
    ''' Builds no SQL for inventory categories: an empty query string goes to TranData, and its
    ''' result is returned.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean '存货分类
        Dim strSql As String = ""

        Return Me.CurrentTransfer.TranData(strSql)
    End Function

    ''' <summary>
    ''' Item archive transfer: strsql stays empty, so TranData receives an empty query.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean '商品档案
        Dim strsql As String = ""

        strsql = ""
        Return Me.CurrentTransfer.TranData(strsql)
    End Function

    ''' <summary>
    ''' Inventory item transfer also hands TranData an empty string and returns what it reports.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim strsql As String = ""

        Return Me.CurrentTransfer.TranData(strsql)
    End Function

    ''' <summary>
    ''' Warehouse transfer: no query is assembled; the empty string is passed through.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim strsql As String = ""
        Return Me.CurrentTransfer.TranData(strsql)
    End Function

    ''' <summary>
    ''' Inventory business-type transfer passes an empty query, the same as the other inventory
    ''' methods.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim strsql As String = ""

        Return Me.CurrentTransfer.TranData(strsql)
    End Function

    ''' <summary>
    ''' Inventory balance transfer: sSQL stays empty when it reaches TranData.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function


    ''' <summary>
    ''' Inventory document list: an empty query string goes to TranData.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim strsql As String = ""
        Return Me.CurrentTransfer.TranData(strsql)
    End Function


    ''' <summary>
    ''' Purchase transfer builds no SQL and returns the TranData result for an empty string.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sales transfer builds no SQL and returns the TranData result for an empty string.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Wage transfer passes an empty literal straight to TranData.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Return Me.CurrentTransfer.TranData("")
    End Function

    ''' <summary>
    ''' Fixed-asset category transfer: an empty query string goes to TranData.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Fixed-asset card transfer: no SQL is built before TranData is called.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Depreciation transfer passes an empty query, like the other fixed-asset methods, and returns
    ''' the TranData result.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

#End Region

End Class
