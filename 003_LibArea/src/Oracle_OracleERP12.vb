' Pulls general-ledger data out of an Oracle ledger database for the LibFinCollect pipeline:
' ledger and balancing-value choices, years, periods, segment and account definitions, opening and
' per-period balances, and posted journal lines. GetAccounts builds one FinRowItem per ledger and
' balancing value. Each item stores the ledger as a T_BOOK under "m_tBook", the value row under
' "vAcct" and the APPS provider as ItemConn, and the later queries read these back from
' CurrentRowItem. GetAccounts also sets m_SPRAS, which the project and account queries use.
' TransferDefine creates a per-chart combination view named in sBD_Accsubj, which the balance and
' voucher transfers read and TransferVoucher then drops.
Imports Std
Imports Core
Imports Core.Common
Imports Core.SQLOperator
Public Class Oracle_OracleERP12
    Inherits LibFinCollect

    ''' <summary>
    ''' Language code written into the FFVT.LANGUAGE filters. Only GetAccounts assigns it (to
    ''' "ZHS"), so TransferProject and TransferAccount depend on GetAccounts having run on the same
    ''' instance first.
    ''' </summary>
    Private m_SPRAS As String
    ''' <summary>
    ''' Name of the combination view built by fn_create_gl_code. TransferDefine sets it;
    ''' TransferBalance, TransferBalanceFull and TransferVoucher select from it; TransferVoucher
    ''' drops it. It holds the name from the latest TransferDefine call, so the view covers the
    ''' chart of the item that was current at that call.
    ''' </summary>
    Private sBD_Accsubj As String


    ''' <summary>
    ''' Ledger record read from GL_LEDGERS in GetAccounts and attached to each FinRowItem under
    ''' "m_tBook". Later queries read ID (the ledger id), CURRENCY_CODE and CHART_OF_ACCOUNTS_ID
    ''' from it. NAME holds the "id-name" text built in SQL, so ledger 2021 named "Main" gives
    ''' "2021-Main".
    ''' </summary>
    Structure T_BOOK
        Public ID As Long
        Public NAME As String
        Public DESCRIPTION As String
        Public CURRENCY_CODE As String
        Public CHART_OF_ACCOUNTS_ID As Long
        Public PERIOD_SET_NAME As String
        Public ACCOUNTED_PERIOD_TYPE As String
    End Structure


    ''' <summary>
    ''' Marks the source as an Oracle database and registers table names on GLChecker under numeric
    ''' codes. Each code's group lines up with the tables read by queries in this class; for
    ''' instance, the 104 group holds the five dictionary tables that TransferProject joins, plus
    ''' dual.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' The database type is set before any table is registered, so the checks that follow are
        ' tied to an Oracle source.
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE

        '必要 表信息
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "FND_ID_FLEX_SEGMENTS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "FND_SEGMENT_ATTRIBUTE_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "FND_FLEX_VALUE_SETS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "FND_FLEX_VALUES_TL"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "dual"))

        ' The 105 group (repeated under 110) names FND_FLEX_VALUES and GL_BALANCES plus the four
        ' sources of the combination view, which are the tables TransferBalance and
        ' TransferBalanceFull touch.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_BALANCES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fnd_id_flex_segments"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fnd_segment_attribute_values"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "dual"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_code_combinations"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_BALANCES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fnd_id_flex_segments"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fnd_segment_attribute_values"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "dual"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_code_combinations"))

        ' The period lookups in GetYears, GetPeriods and TransferPeriod join only these two
        ' tables.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "GL_PERIOD_STATUSES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "FND_APPLICATION"))

        ' The 108 group lists the five dictionary tables that TransferAccount names in its FROM
        ' lists.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "FND_FLEX_VALUE_SETS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "FND_FLEX_VALUES_TL"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "FND_ID_FLEX_SEGMENTS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "FND_SEGMENT_ATTRIBUTE_VALUES"))

        ' The 109 group lists the three tables that TransferProjectType joins.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "FND_FLEX_VALUE_SETS "))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "FND_ID_FLEX_SEGMENTS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "FND_SEGMENT_ATTRIBUTE_VALUES"))

        ' The 106 group is the set TransferVoucher reads. It names FND_USER, GL_PERIOD_STATUSES
        ' and the three journal tables directly, plus fnd_id_flex_segments,
        ' fnd_segment_attribute_values, dual and gl_code_combinations, which it reaches through
        ' the combination view.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "FND_USER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_PERIOD_STATUSES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "fnd_id_flex_segments"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "fnd_segment_attribute_values"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "dual"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_code_combinations"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_JE_LINES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_JE_HEADERS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_JE_BATCHES"))
    End Sub

    ''' <summary>
    ''' 账套信息获取,自动获取不需手工输入信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function AutoGet() As Boolean
        ' Always returns False, and nothing is read here.
        Return False
    End Function

    ''' <summary>
    ''' 安装结果查询
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        ' Always returns Nothing, so no search parameters are defined for this source.
        Return Nothing
    End Function


    ''' <summary>
    ''' Prefixes a table reference with its owner schema, so ("GL_LEDGERS", "APPS") gives
    ''' "APPS.GL_LEDGERS". Callers often pass "table alias" in one string. Trim strips only the
    ''' ends, so ("fnd_flex_values ffv", "APPS") gives "APPS.fnd_flex_values ffv" with the alias
    ''' kept.
    ''' </summary>
    Private Function GetTbName(ByVal sTbName As String, ByVal sOwner As String)
        sTbName = Trim(sTbName)
        Return String.Concat(sOwner, ".", sTbName)

    End Function
    ''' <summary>
    ''' 账套信息的获取
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        'DataBase 获取账套上下文
        Dim m_Conn As DataProvider

        Dim vCurItem As FinRowItem '结果
        Dim vT_Book As New T_BOOK

        Dim m_dt_Book, dt_id As DataTable
        Dim _tmpDT As New DataTable


        Dim sOwer, ssql As String
        Dim i, j As Integer


        Dim __result As List(Of FinRowItem)
        __result = Nothing

        Dim _accounts = New List(Of FinRowItem)()


        ' Stops and returns Nothing unless CheckDataBase accepts the APPS owner on the main
        ' connection. That owner then qualifies every table in the two queries below.
        If CheckDataBase(CurrentMainConfig.MainConn, "APPS", "") = False Then
            Exit Function
        Else
            sOwer = "APPS"
        End If

        ' Opens a provider on the APPS database. This one instance becomes ItemConn of every item
        ' built below, so each later query for an item runs through it and takes its table owner
        ' from its ConnectStringModel.DataBase.
        m_Conn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.NewDatabase, sOwer)

        '读取账套表信息
        ssql = "SELECT LEDGER_ID" '1
        ' Column 2 joins id and name inside SQL, so 2021 and "Main" give "2021-Main". This text
        ' becomes T_BOOK.NAME, CompanyName and the prefix of each item name.
        ssql &= vbCrLf & ",LEDGER_ID || '-' || NAME" '2
        ssql &= vbCrLf & ",DESCRIPTION" '3
        ssql &= vbCrLf & ",CURRENCY_CODE"
        ssql &= vbCrLf & ",CHART_OF_ACCOUNTS_ID"

        ssql &= vbCrLf & " from " & GetTbName("GL_LEDGERS", sOwer)
        ' Ledgers whose category code is 'NONE' are skipped. Rows are ordered by ledger id, which
        ' sets the order of the resulting items.
        ssql &= vbCrLf & " WHERE LEDGER_CATEGORY_CODE <> 'NONE'"

        ssql &= vbCrLf & " order by 1 "

        m_Conn.CommandText = ssql
        m_dt_Book = m_Conn.GetDataTable

        ' With no ledgers, the function returns Nothing, not an empty list.
        If CheckEmpty(m_dt_Book) Then
            Exit Function
        End If

        '添加 valueset id 20140803 增加Accseg  描述
        m_SPRAS = "ZHS"

        ' Lists the values of each chart's balancing segment. Column 0 is the segment number, 1 is
        ' "value|description", 2 is the value set id, 3 is the bare value and 4 is the chart
        ' (id_flex_num). Column 4 pairs rows with ledgers below, and column 3 is later read as
        ' ExpPara("vAcct")(3) to filter GCC.BALANCE_CODE.
        ssql = " select fifs.segment_num,"
        ssql &= vbCrLf & " ffv.flex_value || '|' || ffvt.DESCRIPTION,"
        ssql &= vbCrLf & " fifs.flex_value_set_id,"
        ssql &= vbCrLf & " ffv.flex_value,fsav.id_flex_num"

        ssql &= vbCrLf & " from " & GetTbName("fnd_flex_values ffv", sOwer)
        ssql &= vbCrLf & " , " & GetTbName("fnd_flex_values_tl ffvt", sOwer)
        ssql &= vbCrLf & " , " & GetTbName("fnd_id_flex_segments fifs", sOwer)
        ssql &= vbCrLf & " , " & GetTbName("fnd_segment_attribute_values fsav", sOwer)

        ' These four conditions tie each segment definition to its attribute row for the same
        ' application, flexfield, structure and column. The attribute filters further down then
        ' keep only the segment flagged as balancing.
        ssql &= vbCrLf & " Where fifs.application_id = fsav.application_id"
        ssql &= vbCrLf & " and fifs.id_flex_code = fsav.id_flex_code"
        ssql &= vbCrLf & " and fifs.id_flex_num = fsav.id_flex_num"

        ssql &= vbCrLf & " and fifs.application_column_name = fsav.application_column_name"

        ' Values are joined to their translations by value id and to the segment by value set id.
        ' The language filter below then keeps the translation rows of one language.
        ssql &= vbCrLf & " and ffv.flex_value_id = ffvt.flex_value_id"
        ssql &= vbCrLf & " and ffv.flex_value_set_id = fifs.flex_value_set_id"
        ' The language literal is spliced into the SQL text from m_SPRAS, set just above.
        ssql &= vbCrLf & " AND ffvt.language = '" & m_SPRAS & "'"

        ' Only enabled values with summary_flag 'N' qualify, so summary values never produce an
        ' item.
        ssql &= vbCrLf & " and ffv.summary_flag = 'N'"
        ssql &= vbCrLf & " and ffv.enabled_flag = 'Y'"
        ' Application id 101 and flexfield code 'GL#' are the same literals most of the later
        ' segment queries filter on.
        ssql &= vbCrLf & " and fsav.application_id = 101"
        ssql &= vbCrLf & " and fsav.id_flex_code = 'GL#'"
        ssql &= vbCrLf & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        ssql &= vbCrLf & " and fsav.attribute_value = 'Y'"


        ' Column 4 is ffv.flex_value, so value rows come back in value order, and within a ledger
        ' the items follow that order.
        ssql &= vbCrLf & " order by 4"


        m_Conn.CommandText = ssql
        dt_id = m_Conn.GetDataTable

        ' If no chart has a qualifying balancing value, the whole call returns Nothing, even
        ' though ledgers were found.
        If CheckEmpty(dt_id) Then
            Exit Function
        End If


        ' Every ledger is matched against every value row, giving one item per ledger and matching
        ' value. For example, two ledgers on chart 50328 and three values for that chart give six
        ' items, while a ledger whose chart has no value rows gives none.
        For i = 0 To m_dt_Book.Rows.Count - 1

            ' A fresh T_BOOK is made per ledger, and every item of that ledger is given this one
            ' record.
            vT_Book = New T_BOOK
            vT_Book.ID = m_dt_Book.Rows(i).Item(0)
            vT_Book.NAME = m_dt_Book.Rows(i).Item(1)

            vT_Book.DESCRIPTION = FormatValue(m_dt_Book.Rows(i).Item(2), Core.Enums.iDataFormat.Text, Nothing, -1)
            vT_Book.CURRENCY_CODE = FormatValue(m_dt_Book.Rows(i).Item(3), Core.Enums.iDataFormat.Text, Nothing, -1)
            ' The text returned by FormatValue is converted implicitly to the Long field. The
            ' comparison in the inner loop relies on this numeric chart id.
            vT_Book.CHART_OF_ACCOUNTS_ID = FormatValue(m_dt_Book.Rows(i).Item(4), Core.Enums.iDataFormat.Text, Nothing, -1)

            For j = 0 To dt_id.Rows.Count - 1
                ' Skips value rows of other charts. A row is kept only when its id_flex_num text
                ' equals the ledger's CHART_OF_ACCOUNTS_ID, so row 50328 pairs only with ledgers
                ' on chart 50328.
                If FormatValue(dt_id.Rows(j).Item(4), Core.Enums.iDataFormat.Text, Nothing, -1) <> vT_Book.CHART_OF_ACCOUNTS_ID Then
                    Continue For
                End If
                ' Each ledger and value pair that survives the chart test becomes one selectable
                ' item.
                vCurItem = New FinRowItem

                ' Code is the balancing segment's number (column 0), so all items of one chart
                ' share the same Code. Such items differ only by Name and by their "vAcct" row.
                vCurItem.Code = FormatValue(dt_id.Rows(j).Item(0), Core.Enums.iDataFormat.Text, Nothing, -1)
                ' Name joins the ledger text and the "value|description" column, so "2021-Main"
                ' and "01|Head office" give "2021-Main-01|Head office".
                vCurItem.Name = m_dt_Book.Rows(i).Item(1) & "-" & FormatValue(dt_id.Rows(j).Item(1), Core.Enums.iDataFormat.Text, Nothing, -1)
                vCurItem.CompanyName = m_dt_Book.Rows(i).Item(1)

                ' These two ExpPara entries are what every later method reads. "m_tBook" supplies
                ' the ledger id, currency and chart id, and "vAcct" supplies the balancing value
                ' at index 3.
                vCurItem.ExpPara.Add("m_tBook", vT_Book)
                vCurItem.ExpPara.Add("vAcct", dt_id.Rows(j))

                ' All items share one provider instance rather than each opening its own.
                vCurItem.ItemConn = m_Conn

                _accounts.Add(vCurItem)
            Next

        Next


        ' If value rows exist but none matched a ledger's chart, an empty list is returned here.
        ' The early exits above return Nothing instead.
        __result = _accounts
        Return __result
    End Function

    Protected Overrides Function GetCompanyName() As String
        ' Always returns an empty string. The ledger text already sits on each item's CompanyName,
        ' set in GetAccounts.
        Return ""
    End Function

    ''' <summary>
    ''' Reads the smallest and largest PERIOD_YEAR among the ledger's period rows whose application
    ''' short name is 'SQLGL' and whose closing status is C, P or O. It then hands that pair to
    ''' CreateList with 1 as the third argument. The ledger id comes from the item's T_BOOK.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)

        Dim __result As List(Of Integer)
        __result = Nothing

        Dim m_dt_Year As DataTable

        Dim ssql As String

        ' An aggregate with no GROUP BY always returns exactly one row, so CheckEmpty alone cannot
        ' detect "no matching periods". In that case MIN and MAX are both NULL, which the DBNull
        ' tests below catch.
        ssql = "SELECT DISTINCT min(GPS.PERIOD_YEAR),max(GPS.PERIOD_YEAR)"
        ssql &= vbCrLf & " from " & GetTbName("GL_PERIOD_STATUSES GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ssql &= vbCrLf & " ," & GetTbName("FND_APPLICATION FA", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ssql &= vbCrLf & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        ssql &= vbCrLf & " and FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        ' The ledger id is written into the SQL as a literal taken from the item's "m_tBook"
        ' entry.
        ssql &= vbCrLf & " and GPS.SET_OF_BOOKS_ID = " & CurrentRowItem.ExpPara("m_tBook").ID
        ssql &= vbCrLf & " and GPS.CLOSING_STATUS in ('C','P','O') "
        ssql &= vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = ssql
        m_dt_Year = CurrentRowItem.ItemConn.GetDataTable

        ' Returns Nothing when there are no rows or either bound is NULL, so CreateList never
        ' receives a NULL year.
        If CheckEmpty(m_dt_Year) OrElse IsDBNull(m_dt_Year.Rows(0).Item(0)) OrElse IsDBNull(m_dt_Year.Rows(0).Item(1)) Then
            Exit Function
        End If
        ' The raw row values are passed to CreateList as they came from the data table, minimum
        ' first.
        __result = CreateList(m_dt_Year.Rows(0).Item(0), m_dt_Year.Rows(0).Item(1), 1)

        Return __result

    End Function


    ''' <summary>
    ''' 会计期的获取
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        ' Lists the distinct period numbers and names of the item's current year and passes the
        ' first and last period number to CreateList. Rows are ordered by period number, so
        ' Rows(0) holds the smallest and the last row the largest; the periods in between are not
        ' inspected. Periods 1 to 12 give CreateList(1, 12, 1), and if only 3 and 7 exist it is
        ' CreateList(3, 7, 1).
        Dim m_DataTable As DataTable
        Dim __result As List(Of Integer)
        __result = Nothing
        Dim sSql As String

        sSql = "SELECT DISTINCT GPS.PERIOD_NUM, PERIOD_NAME"
        sSql &= vbCrLf & " from " & GetTbName("GL_PERIOD_STATUSES GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " ," & GetTbName("FND_APPLICATION FA", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        sSql &= vbCrLf & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        ' The ledger, application, status and year filters are the same as in TransferPeriod, so
        ' this lists exactly the periods TransferPeriod sends.
        sSql &= vbCrLf & " and GPS.LEDGER_ID =  " & CurrentRowItem.ExpPara("m_tBook").ID
        sSql &= vbCrLf & " and GPS.CLOSING_STATUS in ('C','P','O') "

        ' The period list depends on CurrentRowItem.Year, so it only covers the year already set
        ' on the item.
        sSql &= vbCrLf & " and GPS.PERIOD_YEAR = " & CurrentRowItem.Year

        sSql &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSql
        m_DataTable = CurrentRowItem.ItemConn.GetDataTable

        ' If no period in that year qualifies, the function returns Nothing.
        If CheckEmpty(m_DataTable) Then
            Exit Function
        End If
        __result = CreateList(m_DataTable.Rows(0).Item(0), m_DataTable.Rows(m_DataTable.Rows.Count - 1).Item(0), 1)

        Return __result
    End Function

    ''' <summary>
    ''' Creates the combination view first and keeps its name in sBD_Accsubj, then sends the
    ''' definition data. The balance and voucher transfers need this to have run for the current
    ''' item, because the view holds only that item's chart.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        '会计账套信息
        sBD_Accsubj = fn_create_gl_code()

        ' The result of GetDefineData goes straight to TranData, and TranData's outcome is
        ' returned.
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Sends one row per period of the current year for the item's ledger: the period number as
    ''' IntPeriod and START_DATE and END_DATE as the period bounds. AppendColName gives each column
    ''' its target name.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim _periodsqlstring As String

        Dim vFinPeriodDefine As Boolean = False

        _periodsqlstring = "SELECT DISTINCT GPS.PERIOD_NUM" & AppendColName("IntPeriod")
        _periodsqlstring &= vbCrLf & " , START_DATE" & AppendColName("StartPeriod")
        _periodsqlstring &= vbCrLf & " ,END_DATE" & AppendColName("EndPeriod")

        _periodsqlstring &= vbCrLf & " from " & GetTbName("GL_PERIOD_STATUSES GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        _periodsqlstring &= vbCrLf & " ," & GetTbName("FND_APPLICATION FA", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        _periodsqlstring &= vbCrLf & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        _periodsqlstring &= vbCrLf & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        _periodsqlstring &= vbCrLf & " and GPS.LEDGER_ID =  " & CurrentRowItem.ExpPara("m_tBook").ID
        _periodsqlstring &= vbCrLf & " and GPS.CLOSING_STATUS in ('C','P','O') "
        _periodsqlstring &= vbCrLf & " and GPS.PERIOD_YEAR = " & CurrentRowItem.Year
        _periodsqlstring &= vbCrLf & " order by 1"
        ' TranData's result is returned unchanged, and no other check is made here.
        vFinPeriodDefine = CurrentTransfer.TranData(_periodsqlstring)

        Return vFinPeriodDefine
    End Function

    ''' <summary>
    ''' Sends, as project items, the values of every segment of the item's chart other than the
    ''' balancing and account segments. ProjTypeCode is the segment number, ProjCode the value and
    ''' ProjName its description in the m_SPRAS language. The hierarchy is flat: every row gets an
    ''' empty parent code and level 1.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean

        Dim sSql As String = ""
        ' Using the segment number as ProjTypeCode gives the same key that TransferProjectType
        ' emits for each segment.
        sSql = " SELECT FIFS.SEGMENT_NUM" & AppendColName("ProjTypeCode")
        sSql &= vbCrLf & " ,FFV.FLEX_VALUE" & AppendColName("ProjCode")
        sSql &= vbCrLf & ",FFVT.DESCRIPTION" & AppendColName("ProjName")

        ' These are constant columns, identical on every row.
        sSql &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sSql &= vbCrLf & ",1" & AppendColName("ProjLevel")


        ' The WHERE clause keeps only SUMMARY_FLAG = 'N', so this CASE yields 1 on every returned
        ' row.
        sSql &= vbCrLf & " ,(CASE"
        sSql &= vbCrLf & " WHEN FFV.SUMMARY_FLAG = 'N' THEN 1" '实体帐
        sSql &= vbCrLf & " Else 0 END) DETAIL_FLAG " & AppendColName("ProjIsDetail")

        ' FFVS is joined only to tie the segment to its value set, and none of its columns are
        ' selected.
        sSql &= vbCrLf & " FROM " & GetTbName("FND_FLEX_VALUE_SETS  FFVS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_FLEX_VALUES_TL FFVT", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_FLEX_VALUES  FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_ID_FLEX_SEGMENTS FIFS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        sSql &= vbCrLf & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= vbCrLf & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sSql &= vbCrLf & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"

        ' This correlated NOT IN drops any segment whose column has a GL_BALANCING or GL_ACCOUNT
        ' attribute set to 'Y' in the same application, flexfield and structure. What remains are
        ' the other segments.
        sSql &= vbCrLf & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= vbCrLf & " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= vbCrLf & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"

        sSql &= vbCrLf & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= vbCrLf & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"

        ' Disabled values and summary values are dropped.
        sSql &= vbCrLf & " AND FFV.ENABLED_FLAG = 'Y'"
        sSql &= vbCrLf & " AND FFV.SUMMARY_FLAG = 'N'"

        sSql &= vbCrLf & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"

        sSql &= vbCrLf & " AND FIFS.ID_FLEX_CODE = 'GL#'"

        ' The structure number is the chart id from the item's T_BOOK. Rows sort by segment
        ' number, then by value.
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_NUM =" & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql &= vbCrLf & " ORDER BY 1, 2"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row for each remaining segment of the item's chart, meaning those that are neither
    ''' balancing nor account. It uses the same exclusion subquery as TransferProject.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""

        ' The type name is the name of the value set the segment uses, so two segments sharing a
        ' value set get the same name.
        sSql = " SELECT FIFS.SEGMENT_NUM" & AppendColName("ProjTypeCode")
        sSql &= vbCrLf & ", FFVS.FLEX_VALUE_SET_NAME" & AppendColName("ProjTypeName")

        sSql &= vbCrLf & " FROM " & GetTbName("FND_FLEX_VALUE_SETS FFVS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_ID_FLEX_SEGMENTS FIFS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        sSql &= vbCrLf & " Where FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        ' This is the same exclusion as in TransferProject: a column flagged GL_BALANCING or
        ' GL_ACCOUNT for this structure is left out.
        sSql &= vbCrLf & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= vbCrLf & " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= vbCrLf & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql &= vbCrLf & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= vbCrLf & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"

        ' Only enabled segments with application id 101, flexfield 'GL#' and the item's chart
        ' qualify.
        sSql &= vbCrLf & " AND FIFS.ENABLED_FLAG = 'Y'"
        sSql &= vbCrLf & " AND FIFS.APPLICATION_ID = 101"
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_CODE = 'GL#'"

        sSql &= vbCrLf & " AND FIFS.ID_FLEX_NUM = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql &= vbCrLf & " ORDER BY 1"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row per enabled value of the account segment of the item's chart, with its m_SPRAS
    ''' description. Each row also carries a category, a balance side, the count and numbers of the
    ''' remaining segments, a parent and level derived from value prefixes, and a detail flag.
    ''' Summary values are not filtered out here; DETAIL_FLAG gives them 0 and other values 1.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSql As String = ""

        ' AcctCode is the account value itself, and AcctName is its description in the m_SPRAS
        ' language.
        sSql = "SELECT FFV.FLEX_VALUE" & AppendColName("AcctCode")
        sSql &= vbCrLf & ", FFVT.DESCRIPTION" & AppendColName("AcctName")
        '--COMPILED_VALUE_ATTRIBUTES , 第 3 位，1-Asset, 2-Liability, 3-Owner's Equity, 4-Expense, 5-Revenue
        sSql &= vbCrLf & " ,(CASE SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10))"
        sSql &= vbCrLf & " ,CHR(32)"
        sSql &= vbCrLf & " ,'')"
        sSql &= vbCrLf & " ,3"
        sSql &= vbCrLf & " ,1)"
        ' The inner two-argument REPLACE removes line feeds and the outer one removes spaces, then
        ' the third character is read. For example, "Y" LF "Y" LF "A" becomes "YYA", whose third
        ' character 'A' gives AcctCate 1. A string shorter than three characters yields NULL and
        ' falls through to 6.
        sSql &= vbCrLf & " WHEN 'A' THEN"
        sSql &= vbCrLf & " 1" '资产
        sSql &= vbCrLf & " WHEN 'L' THEN"
        sSql &= vbCrLf & " 2" '负债
        sSql &= vbCrLf & " WHEN 'O' THEN"
        sSql &= vbCrLf & " 3" '所有者权益
        sSql &= vbCrLf & " WHEN 'E' THEN"
        sSql &= vbCrLf & " 4" '损益
        sSql &= vbCrLf & " WHEN 'R' THEN"
        sSql &= vbCrLf & " 5" '损益
        sSql &= vbCrLf & " Else"
        sSql &= vbCrLf & " 6" '未知
        sSql &= vbCrLf & " END) ACCOUNT_TYPE " & AppendColName("AcctCate")

        ' AcctDC is 1 when that same third character is A, D or E and -1 otherwise. This matches
        ' the drcr column that the combination view derives from account_type.
        sSql &= vbCrLf & " ,(CASE"
        sSql &= vbCrLf & " WHEN SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10))"
        sSql &= vbCrLf & ", CHR(32)"
        sSql &= vbCrLf & " ,'')"
        sSql &= vbCrLf & " ,3"
        sSql &= vbCrLf & " ,1) IN ('A', 'D', 'E') THEN"
        sSql &= vbCrLf & " 1"
        sSql &= vbCrLf & " Else"
        sSql &= vbCrLf & " -1"
        sSql &= vbCrLf & " END) DRCR " & AppendColName("AcctDC")

        ' Counts the enabled segments in the account segment's structure that are neither
        ' balancing nor account. A chart with a balancing segment, an account segment and three
        ' other segments gives 3.
        sSql &= vbCrLf & " ,(SELECT COUNT(FIFSC.SEGMENT_NUM)" & AppendColName("AcctProjCount")
        sSql &= vbCrLf & " FROM " & GetTbName("FND_ID_FLEX_SEGMENTS FIFSC", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= vbCrLf & " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= vbCrLf & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"

        sSql &= vbCrLf & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sSql &= vbCrLf & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= vbCrLf & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"

        sSql &= vbCrLf & " AND FIFSC.ENABLED_FLAG = 'Y'"
        ' These conditions correlate the count to the outer FIFS row, so it is computed per
        ' structure of the account segment being listed.
        sSql &= vbCrLf & " AND FIFSC.APPLICATION_ID = FIFS.APPLICATION_ID"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_CODE = FIFS.ID_FLEX_CODE"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_NUM = FIFS.ID_FLEX_NUM) CNT,"

        ' SEGMENT_NUM1..6 and the columns that follow keep their plain SQL aliases rather than
        ' AppendColName names.
        sSql &= vbCrLf & " P.SEGMENT_NUM1,"
        sSql &= vbCrLf & " P.SEGMENT_NUM2,"
        sSql &= vbCrLf & " P.SEGMENT_NUM3,"
        sSql &= vbCrLf & " P.SEGMENT_NUM4,"
        sSql &= vbCrLf & " P.SEGMENT_NUM5,"
        sSql &= vbCrLf & " P.SEGMENT_NUM6,"
        ' The parent is the greatest value in the same set that is a strict prefix of this one.
        ' With '1001', '100101' and '10010101' in the set, '10010101' has both shorter values as
        ' prefixes, and MAX picks '100101' because a string sorts after its own prefix. A value
        ' with no prefix in the set gets NULL.
        sSql &= vbCrLf & " (SELECT MAX(FFVP.FLEX_VALUE)"
        sSql &= vbCrLf & " FROM " & GetTbName("FND_FLEX_VALUES FFVP", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= vbCrLf & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%'"
        sSql &= vbCrLf & " AND FFVP.FLEX_VALUE <> FFV.FLEX_VALUE) PARENT_FLEX_VALUE,"
        ' The level is the number of values in the set that prefix this one, itself included.
        ' '10010101' above gives 3, and '1001' gives 1.
        sSql &= vbCrLf & " (SELECT COUNT(*)"
        sSql &= vbCrLf & " FROM " & GetTbName("FND_FLEX_VALUES FFVP", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= vbCrLf & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%') LEV,"

        ' Values with SUMMARY_FLAG 'N' are flagged 1, and all others, summary values included, are
        ' flagged 0.
        sSql &= vbCrLf & " (CASE"
        sSql &= vbCrLf & " WHEN FFV.SUMMARY_FLAG = 'N' THEN"
        sSql &= vbCrLf & " 1" '实体帐
        sSql &= vbCrLf & " Else"
        sSql &= vbCrLf & " 0"
        sSql &= vbCrLf & " END) DETAIL_FLAG "

        ' P pivots the remaining segments' numbers into six columns: ROW_NUMBER numbers them 1, 2,
        ' 3 and so on, and each MIN(DECODE(...)) picks out one position. Remaining segments 4, 5
        ' and 7 give SEGMENT_NUM1 = 4, SEGMENT_NUM2 = 5, SEGMENT_NUM3 = 7 and NULL for 4 to 6,
        ' while a seventh remaining segment gets no column. P is an aggregate without GROUP BY, so
        ' it always has exactly one row and neither multiplies nor removes account rows.
        sSql &= vbCrLf & " FROM (SELECT MIN(DECODE(SEQ_NUM, 1, SEGMENT_NUM, NULL)) SEGMENT_NUM1,"
        sSql &= vbCrLf & " MIN(DECODE(SEQ_NUM, 2, SEGMENT_NUM, NULL)) SEGMENT_NUM2,"
        sSql &= vbCrLf & " MIN(DECODE(SEQ_NUM, 3, SEGMENT_NUM, NULL)) SEGMENT_NUM3,"
        sSql &= vbCrLf & " MIN(DECODE(SEQ_NUM, 4, SEGMENT_NUM, NULL)) SEGMENT_NUM4,"
        sSql &= vbCrLf & " MIN(DECODE(SEQ_NUM, 5, SEGMENT_NUM, NULL)) SEGMENT_NUM5,"
        sSql &= vbCrLf & " MIN(DECODE(SEQ_NUM, 6, SEGMENT_NUM, NULL)) SEGMENT_NUM6"

        ' This inner list holds the enabled remaining segments of the item's chart, numbered by
        ' ascending segment_num.
        sSql &= vbCrLf & " FROM (SELECT FIFSC.SEGMENT_NUM,"
        sSql &= vbCrLf & " ROW_NUMBER() OVER(ORDER BY FIFSC.SEGMENT_NUM) AS SEQ_NUM"
        sSql &= vbCrLf & " FROM " & GetTbName("FND_ID_FLEX_SEGMENTS FIFSC", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= vbCrLf & " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= vbCrLf & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"

        sSql &= vbCrLf & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sSql &= vbCrLf & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= vbCrLf & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"

        sSql &= vbCrLf & " AND FIFSC.ENABLED_FLAG = 'Y'"
        sSql &= vbCrLf & " AND FIFSC.APPLICATION_ID = 101"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_CODE = 'GL#'"
        sSql &= vbCrLf & " AND FIFSC.ID_FLEX_NUM = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ' The extra all-NULL row from DUAL has a NULL SEQ_NUM, which matches no DECODE position,
        ' so it leaves the pivoted numbers unchanged.
        sSql &= vbCrLf & " Union All"
        sSql &= vbCrLf & " SELECT NULL SEGMENT_NUM, NULL SEQ_NUM"
        sSql &= vbCrLf & " FROM DUAL"
        sSql &= vbCrLf & " )) P "

        sSql &= vbCrLf & " , " & GetTbName("FND_FLEX_VALUE_SETS FFVS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_FLEX_VALUES_TL FFVT", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_FLEX_VALUES FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_ID_FLEX_SEGMENTS FIFS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= vbCrLf & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sSql = sSql & vbCrLf & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"

        ' Here FSAV is joined directly, not through NOT IN, to pick out the segment whose
        ' GL_ACCOUNT attribute is 'Y'. That segment's values become the accounts.
        sSql &= vbCrLf & " AND FIFS.APPLICATION_COLUMN_NAME = FSAV.APPLICATION_COLUMN_NAME"
        sSql &= vbCrLf & " AND FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= vbCrLf & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"

        sSql &= vbCrLf & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE = 'GL_ACCOUNT'"
        sSql &= vbCrLf & " AND FSAV.ATTRIBUTE_VALUE = 'Y'"
        sSql &= vbCrLf & " AND FFV.ENABLED_FLAG = 'Y'"
        sSql = sSql & vbCrLf & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"

        sSql = sSql & vbCrLf & " AND FIFS.ID_FLEX_CODE = 'GL#'"

        sSql = sSql & vbCrLf & " AND FIFS.ID_FLEX_NUM = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID


        ' Rows are ordered by account code (column 1).
        sSql &= vbCrLf & " ORDER BY 1 "

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends opening balances for BegPeriod of the current year, restricted to the ledger's
    ''' currency, actual balances (ACTUAL_FLAG 'A') and the item's balancing value. The rows come as
    ''' a UNION ALL of three levels: prefix roll-ups, per-account totals and per-combination detail.
    ''' Every amount is DRCR × (debit − credit). A type 'A' combination with DR 800 and CR 300 gives
    ''' 500, and a type 'L' one with DR 100 and CR 500 gives −1 × (−400) = 400.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim sSql As String = ""

        ' In this first part, AcctCode is the roll-up value. The later parts put the view's
        ' account code in this position, and the UNION ALL aligns them by position.
        sSql = " SELECT FFV.FLEX_VALUE" & AppendColName("AcctCode")
        sSql &= vbCrLf & ", NULL SEGMENT_CODE1" & AppendColName("ProjCode1")
        sSql &= vbCrLf & ",NULL SEGMENT_CODE2" & AppendColName("ProjCode2")
        sSql &= vbCrLf & ",NULL SEGMENT_CODE3" & AppendColName("ProjCode3")
        sSql &= vbCrLf & ",NULL SEGMENT_CODE4" & AppendColName("ProjCode4")
        sSql &= vbCrLf & ", NULL SEGMENT_CODE5" & AppendColName("ProjCode5")
        sSql &= vbCrLf & ",NULL SEGMENT_CODE6" & AppendColName("ProjCode6")

        ' NULL project codes mark total rows rather than single combinations.
        sSql &= vbCrLf & ", GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE" & AppendColName("BegBal")
        sSql &= vbCrLf & ", 0  QTY_BALANCE" & AppendColName("BegQty")

        ' The roll-up part joins FFV to the view on the account segment's value set, so only
        ' values from that set can act as parents.
        sSql &= vbCrLf & " FROM " & GetTbName("FND_FLEX_VALUES FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbCrLf & " , " & sBD_Accsubj & " GCC"

        sSql &= vbCrLf & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
        sSql = sSql & vbCrLf & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
        sSql = sSql & vbCrLf & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ' A value acts as a roll-up parent when a combination's account code starts with it but is
        ' not equal to it. Code '10010101' adds to '1001' and '100101' but never to itself; its
        ' own total comes from the second part.
        sSql = sSql & vbCrLf & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
        sSql = sSql & vbCrLf & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
        sSql &= vbCrLf & " AND GCC.SUMMARY_FLAG = 'N'"

        ' Index 3 of the "vAcct" row is the balancing value stored by GetAccounts. Only
        ' combinations whose balancing segment holds that value are counted, so each item sees its
        ' own slice of the ledger.
        sSql &= vbCrLf & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql &= vbCrLf & " AND GB.ACTUAL_FLAG = 'A'"
        sSql &= vbCrLf & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        ' Balances are limited to the currency code held on the item's T_BOOK.
        sSql = sSql & vbCrLf & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbCrLf & " AND GB.PERIOD_NUM = " & CurrentRowItem.BegPeriod
        sSql = sSql & vbCrLf & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year

        ' Grouping also by DRCR means a prefix whose descendants carry both signs returns two rows
        ' with the same code.
        sSql &= vbCrLf & " GROUP BY FFV.FLEX_VALUE,GCC.DRCR"
        sSql &= vbCrLf & " Union All"

        ' This part gives per-account totals: all combinations sharing an account code are summed,
        ' with the segment codes left NULL.
        sSql &= vbCrLf & " SELECT GCC.ACCOUNT_CODE,"
        sSql &= vbCrLf & " NULL SEGMENT_CODE1,"
        sSql &= vbCrLf & " NULL SEGMENT_CODE2,"
        sSql &= vbCrLf & " NULL SEGMENT_CODE3,"
        sSql &= vbCrLf & " NULL SEGMENT_CODE4,"
        sSql &= vbCrLf & " NULL SEGMENT_CODE5,"
        sSql &= vbCrLf & " NULL SEGMENT_CODE6,"

        sSql &= vbCrLf & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
        sSql &= vbCrLf & " 0 QTY_BALANCE"
        sSql &= vbCrLf & " FROM " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbCrLf & " , " & sBD_Accsubj & " GCC"

        sSql &= vbCrLf & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
        sSql = sSql & vbCrLf & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql &= vbCrLf & " AND GCC.SUMMARY_FLAG = 'N'"

        sSql &= vbCrLf & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql &= vbCrLf & " AND GB.ACTUAL_FLAG = 'A'"
        sSql &= vbCrLf & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        sSql = sSql & vbCrLf & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbCrLf & " AND GB.PERIOD_NUM = " & CurrentRowItem.BegPeriod
        sSql = sSql & vbCrLf & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year

        sSql &= vbCrLf & " GROUP BY GCC.ACCOUNT_CODE ,GCC.DRCR"
        sSql &= vbCrLf & " Union All"

        ' This part gives detail rows, one per matching GL_BALANCES row and combination. Its
        ' segment codes come from the view's first six remaining segments.
        sSql &= vbCrLf & " SELECT GCC.ACCOUNT_CODE,"
        sSql &= vbCrLf & " GCC.SEGMENT_CODE1,"
        sSql &= vbCrLf & " GCC.SEGMENT_CODE2,"
        sSql &= vbCrLf & " GCC.SEGMENT_CODE3,"
        sSql &= vbCrLf & " GCC.SEGMENT_CODE4,"
        sSql &= vbCrLf & " GCC.SEGMENT_CODE5,"
        sSql &= vbCrLf & " GCC.SEGMENT_CODE6,"
        ' There is no SUM here, so each GL_BALANCES row is emitted on its own with its sign
        ' applied.
        sSql &= vbCrLf & " GCC.DRCR * (NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
        sSql &= vbCrLf & " 0 QTY_BALANCE"
        sSql &= vbCrLf & " FROM " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbCrLf & " , " & sBD_Accsubj & " GCC"

        sSql &= vbCrLf & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
        sSql &= vbCrLf & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql &= vbCrLf & " AND GCC.SUMMARY_FLAG = 'N'"
        sSql &= vbCrLf & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"

        sSql &= vbCrLf & " AND GB.ACTUAL_FLAG = 'A'"
        sSql &= vbCrLf & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        sSql = sSql & vbCrLf & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbCrLf & " AND GB.PERIOD_NUM = " & CurrentRowItem.BegPeriod
        sSql = sSql & vbCrLf & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year
        ' Rows sort by account code, then by segment codes. Oracle sorts NULLs last in ascending
        ' order, so within one code the total rows, whose segment codes are NULL, follow the
        ' detail rows that have a first segment code.
        sSql &= vbCrLf & " ORDER BY 1, 2, 3, 4, 5, 6, 7"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Works like TransferBalance, but covers every period of the current year that has GL_BALANCES
    ''' rows, grouping by period as well. Only the prefix roll-up and per-account levels are sent,
    ''' with no per-combination part. A type 'A' account with opening DR 100 and CR 0, and net DR 50
    ''' and CR 20 in period 3, yields IntPeriod 3, BegBal 100, DebitBal 50 and CreditBal 20.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSql As String = ""

        sSql = " SELECT FFV.FLEX_VALUE" & AppendColName("Code")

        sSql &= vbCrLf & " ,GB.PERIOD_NUM" & AppendColName("IntPeriod")
        ' The opening balance of each period is signed by DRCR, as in TransferBalance.
        sSql &= vbCrLf & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE" & AppendColName("BegBal")
        sSql &= vbCrLf & " ,0  QTY_BALANCE" & AppendColName("BegQty")
        ' The period net debit and credit are summed without the DRCR sign.
        sSql &= vbCrLf & " ,sum(GB.period_net_dr)" & AppendColName("DebitBal")
        sSql &= vbCrLf & " ,sum(GB.period_net_cr)" & AppendColName("CreditBal")
        sSql &= vbCrLf & " ,0" & AppendColName("DebitQty")
        sSql &= vbCrLf & " ,0" & AppendColName("CreditQty")

        sSql &= vbCrLf & " FROM " & GetTbName("FND_FLEX_VALUES FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbCrLf & " , " & sBD_Accsubj & " GCC"

        sSql &= vbCrLf & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
        sSql = sSql & vbCrLf & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
        sSql = sSql & vbCrLf & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ' The same prefix rule applies as in TransferBalance: an account code adds to each strict
        ' prefix value in its set.
        sSql = sSql & vbCrLf & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
        sSql = sSql & vbCrLf & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
        sSql &= vbCrLf & " AND GCC.SUMMARY_FLAG = 'N'"

        sSql &= vbCrLf & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql &= vbCrLf & " AND GB.ACTUAL_FLAG = 'A'"

        sSql &= vbCrLf & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        sSql = sSql & vbCrLf & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbCrLf & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year

        sSql &= vbCrLf & " GROUP BY FFV.FLEX_VALUE,GB.PERIOD_NUM,GCC.DRCR"
        sSql &= vbCrLf & " Union All"

        ' The second and last level gives per-account totals for each period.
        sSql &= vbCrLf & " SELECT GCC.ACCOUNT_CODE"
        sSql &= vbCrLf & " ,GB.PERIOD_NUM"

        sSql &= vbCrLf & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
        sSql &= vbCrLf & " ,0  QTY_BALANCE"
        sSql &= vbCrLf & " ,sum(GB.period_net_dr)"
        sSql &= vbCrLf & " ,sum(GB.period_net_cr)"
        sSql &= vbCrLf & " ,0"
        sSql &= vbCrLf & " ,0"
        sSql = sSql & vbCrLf & " FROM " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbCrLf & " , " & sBD_Accsubj & " GCC"

        sSql &= vbCrLf & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
        sSql &= vbCrLf & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql &= vbCrLf & " AND GCC.SUMMARY_FLAG = 'N'"

        sSql &= vbCrLf & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql &= vbCrLf & " AND GB.ACTUAL_FLAG = 'A'"
        sSql &= vbCrLf & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        sSql = sSql & vbCrLf & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbCrLf & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year

        sSql &= vbCrLf & " GROUP BY GCC.ACCOUNT_CODE ,GB.PERIOD_NUM,GCC.DRCR"
        ' Rows are ordered by code, then by period number.
        sSql &= vbCrLf & " Order BY 1,2"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row per journal line from headers with STATUS 'P' and ACTUAL_FLAG 'A', for periods
    ''' BegPeriod to EndPeriod of the current year and the item's balancing value. Each row carries
    ''' header data, the line's account and segment codes from the combination view, its
    ''' description, its accounted debit and credit, and the creator's user name. The view is
    ''' dropped at the end, so a later balance or voucher transfer needs TransferDefine to run again
    ''' first.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean


        Dim sSql As String = ""

        ' Flag carries JE_HEADER_ID, so all lines of one journal share it.
        sSql = " SELECT GH.JE_HEADER_ID" & AppendColName("Flag")
        sSql &= vbCrLf & " ,GH.DEFAULT_EFFECTIVE_DATE" & AppendColName("MakeDate")
        sSql &= vbCrLf & " ,GPS.PERIOD_NUM" & AppendColName("IntPeriod")
        sSql &= vbCrLf & " ,GH.JE_CATEGORY" & AppendColName("VchGroup")
        ' The document number falls back to the header id when DOC_SEQUENCE_VALUE is NULL. Oracle
        ' treats '' as NULL, so both tests take the same branch. Header 7001 without a sequence
        ' gives 7001, and one with sequence 45 gives 45.
        sSql &= vbCrLf & " ,decode(GH.DOC_SEQUENCE_VALUE,null,GH.JE_HEADER_ID,'',GH.JE_HEADER_ID,GH.DOC_SEQUENCE_VALUE)" & AppendColName("GroupNum")
        sSql &= vbCrLf & " ,0" & AppendColName("AttachmentCount")
        ' The account and project codes come from the combination view row that matches the line's
        ' code combination.
        sSql &= vbCrLf & " ,GCC.ACCOUNT_CODE" & AppendColName("AcctCode")
        sSql &= vbCrLf & " ,GCC.SEGMENT_CODE1" & AppendColName("ProjCode1")
        sSql &= vbCrLf & " ,GCC.SEGMENT_CODE2" & AppendColName("ProjCode2")
        sSql &= vbCrLf & ", GCC.SEGMENT_CODE3" & AppendColName("ProjCode3")
        sSql &= vbCrLf & ", GCC.SEGMENT_CODE4" & AppendColName("ProjCode4")
        sSql &= vbCrLf & ", GCC.SEGMENT_CODE5" & AppendColName("ProjCode5")
        sSql &= vbCrLf & ", GCC.SEGMENT_CODE6" & AppendColName("ProjCode6")
        sSql &= vbCrLf & " ,GL.DESCRIPTION" & AppendColName("Summary")
        ' NULL accounted amounts become 0, so every line carries numeric values in both columns.
        sSql &= vbCrLf & ", NVL(GL.ACCOUNTED_DR, 0)" & AppendColName("DebitBal")
        sSql &= vbCrLf & ", NVL(GL.ACCOUNTED_CR, 0)" & AppendColName("CreditBal")
        sSql &= vbCrLf & " ,0" & AppendColName("DebitQty")
        sSql &= vbCrLf & ", 0" & AppendColName("CreditQty")
        ' This is the user name of the header's creator. A header whose CREATED_BY has no FND_USER
        ' row drops out of the inner join.
        sSql &= vbCrLf & ", FU.USER_NAME" & AppendColName("MakeUser")

        sSql &= vbCrLf & " FROM " & GetTbName("FND_USER FU", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("GL_PERIOD_STATUSES  GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ' sBD_Accsubj must name an existing view: TransferDefine has run for this item, and no
        ' TransferVoucher has dropped that view since.
        sSql = sSql & vbCrLf & " , " & sBD_Accsubj & " GCC"
        sSql &= vbCrLf & " , " & GetTbName("GL_JE_LINES GL", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("GL_JE_HEADERS GH", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql &= vbCrLf & " , " & GetTbName("GL_JE_BATCHES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        ' The joins run from batch to header to line to the combination view. The header's creator
        ' links to FND_USER, and the header's period name and ledger link to GL_PERIOD_STATUSES
        ' for the period number and year.
        sSql = sSql & vbCrLf & " Where GB.JE_BATCH_ID = GH.JE_BATCH_ID"
        sSql = sSql & vbCrLf & " AND GH.JE_HEADER_ID = GL.JE_HEADER_ID"
        sSql = sSql & vbCrLf & " AND GCC.CODE_COMBINATION_ID = GL.CODE_COMBINATION_ID"
        sSql = sSql & vbCrLf & " AND FU.USER_ID = GH.CREATED_BY"
        sSql = sSql & vbCrLf & " AND GH.PERIOD_NAME = GPS.PERIOD_NAME"
        sSql = sSql & vbCrLf & " AND GH.LEDGER_ID = GPS.SET_OF_BOOKS_ID"
        sSql = sSql & vbCrLf & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql &= vbCrLf & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql = sSql & vbCrLf & " AND GPS.APPLICATION_ID = 101" '账户表和期间表联合查询条件

        sSql &= vbCrLf & " AND GPS.PERIOD_YEAR = " & CurrentRowItem.Year

        ' BETWEEN is inclusive, so BegPeriod 1 and EndPeriod 3 take periods 1, 2 and 3.
        sSql &= vbCrLf & " AND GPS.PERIOD_NUM between " & CurrentRowItem.BegPeriod & " And " & CurrentRowItem.EndPeriod


        ' Only headers with STATUS 'P' and ACTUAL_FLAG 'A' are taken.
        sSql &= vbCrLf & " AND GH.STATUS = 'P'"
        sSql &= vbCrLf & " AND GH.ACTUAL_FLAG = 'A'"

        ' The item's "m_Flg" entry, passed through CBool, decides whether the ledger id is matched
        ' against GH.SET_OF_BOOKS_ID or GH.LEDGER_ID.
        If CBool(CurrentRowItem.ExpPara("m_Flg")) Then
            sSql &= vbCrLf & " AND GH.SET_OF_BOOKS_ID = " & CurrentRowItem.ExpPara("m_tBook").ID
        Else
            sSql &= vbCrLf & " AND GH.LEDGER_ID = " & CurrentRowItem.ExpPara("m_tBook").ID
        End If

        ' Ordering by period, header and line number keeps the lines of one journal together and
        ' in line order.
        sSql = sSql & vbCrLf & " ORDER BY GPS.PERIOD_NUM, GH.JE_HEADER_ID, GL.JE_LINE_NUM"

        ' The view is dropped either way, and the method returns the result of TranData unless
        ' the drop throws.
        Dim bResult As Boolean = CurrentTransfer.TranData(sSql)

        ' Drops the view whose name sBD_Accsubj holds. sBD_Accsubj keeps that name afterwards, so
        ' any query using it needs a new TransferDefine first.
        sSql = "drop view " & sBD_Accsubj
        CurrentRowItem.ItemConn.CommandText = sSql
        CurrentRowItem.ItemConn.Execute()
        Return bResult
    End Function

    ''' <summary>
    ''' No source query is built for this category, so an empty SQL string goes to TranData and its
    ''' result is returned. The inventory, wage and fixed-asset transfers that follow do the same.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' The empty string is assigned twice, and the outcome is the same as in the other empty
    ''' transfers.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim sSql As String = ""
        sSql = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)

    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Wage data also gets an empty query, as above.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Fixed-asset categories, cards and depreciation each pass an empty query to TranData in the
    ''' same way.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function
    ''' <summary>
    ''' Creates a view over gl_code_combinations for the item's chart and returns the view's name.
    ''' For each combination it exposes the id, summary flag, chart and account type, a sign (drcr),
    ''' the balancing value, the account segment's value set and value, and the codes of the first
    ''' six remaining segments. The SEGMENTn column that holds each role differs per chart, so a
    ''' CASE on the segment's application column name chooses it. The chart id is written into the
    ''' view text, so the view serves only the item current at creation.
    ''' </summary>
    Private Function fn_create_gl_code() As String
        Dim ssql As String
        Dim sReturn As String = ""

        Dim m_view As String

        ' The name is a prefix plus a 17-digit timestamp down to milliseconds, so each call
        ' normally gets its own view. Two calls in the same millisecond would share the name, and
        ' CREATE OR REPLACE would then replace the earlier view.
        m_view = "SS_mm_gl_code" & Format(Now(), "yyyyMMddHHmmssfff")
        ' The view name has no schema prefix, so the view is created in the connection's current
        ' schema, while the tables inside it are owner-qualified through GetTbName.
        ssql = " create or replace view " & m_view & " as"
        ssql = ssql & vbCrLf & " select gcc.code_combination_id,gcc.SUMMARY_FLAG ,gcc.chart_of_accounts_id,"
        ssql = ssql & vbCrLf & " gcc.account_type,"
        ssql = ssql & vbCrLf & " (CASE"
        ' drcr is 1 for account types A, D and E and −1 for every other type, NULL included. The
        ' balance queries multiply debit minus credit by it.
        ssql = ssql & vbCrLf & " WHEN gcc.account_type IN ('A', 'D', 'E') THEN"
        ssql = ssql & vbCrLf & " 1"
        ssql = ssql & vbCrLf & " Else"
        ssql = ssql & vbCrLf & " -1"
        ssql = ssql & vbCrLf & " END) drcr,"

        ' Maps the balancing segment's column name to the matching gcc column, so 'SEGMENT1' makes
        ' balance_code equal gcc.segment1. A name outside SEGMENT1 to SEGMENT30, or NULL when the
        ' chart has no balancing segment, gives NULL.
        ssql = ssql & vbCrLf & " (case balance_seg.application_column_name"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) balance_code,"

        'acc seg flex value set id=acc_seg.flex_value_set_id
        ssql = ssql & vbCrLf & " acc_seg.flex_value_set_id,"

        ' The same mapping is applied to the account segment. Its result is what the balance and
        ' voucher queries report as the account code and match against FND_FLEX_VALUES prefixes.
        ssql = ssql & vbCrLf & " (case acc_seg.application_column_name"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) account_code,"

        ' segment_code1 to segment_code6 apply the same mapping to the column names pivoted in
        ' p_code. If the first remaining segment by number is stored in 'SEGMENT3', segment_code1
        ' equals gcc.segment3.
        ssql = ssql & vbCrLf & " (case p_code.segment_code1"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) segment_code1, "

        ssql = ssql & vbCrLf & " (case p_code.segment_code2"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) segment_code2,"

        ssql = ssql & vbCrLf & " (case p_code.segment_code3"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) segment_code3,"

        ssql = ssql & vbCrLf & " (case p_code.segment_code4"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) segment_code4,"

        ssql = ssql & vbCrLf & " (case p_code.segment_code5"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) segment_code5,"

        ssql = ssql & vbCrLf & " (case p_code.segment_code6"
        ssql = ssql & vbCrLf & " when 'SEGMENT1' then"
        ssql = ssql & vbCrLf & " gcc.segment1"
        ssql = ssql & vbCrLf & " when 'SEGMENT2' then"
        ssql = ssql & vbCrLf & " gcc.segment2"
        ssql = ssql & vbCrLf & " when 'SEGMENT3' then"
        ssql = ssql & vbCrLf & " gcc.segment3"
        ssql = ssql & vbCrLf & " when 'SEGMENT4' then"
        ssql = ssql & vbCrLf & " gcc.segment4"
        ssql = ssql & vbCrLf & " when 'SEGMENT5' then"
        ssql = ssql & vbCrLf & " gcc.segment5"
        ssql = ssql & vbCrLf & " when 'SEGMENT6' then"
        ssql = ssql & vbCrLf & " gcc.segment6"
        ssql = ssql & vbCrLf & " when 'SEGMENT7' then"
        ssql = ssql & vbCrLf & " gcc.segment7"
        ssql = ssql & vbCrLf & " when 'SEGMENT8' then"
        ssql = ssql & vbCrLf & " gcc.segment8"
        ssql = ssql & vbCrLf & " when 'SEGMENT9' then"
        ssql = ssql & vbCrLf & " gcc.segment9"
        ssql = ssql & vbCrLf & " when 'SEGMENT10' then"
        ssql = ssql & vbCrLf & " gcc.segment10"
        ssql = ssql & vbCrLf & " when 'SEGMENT11' then"
        ssql = ssql & vbCrLf & " gcc.segment11"
        ssql = ssql & vbCrLf & " when 'SEGMENT12' then"
        ssql = ssql & vbCrLf & " gcc.segment12"
        ssql = ssql & vbCrLf & " when 'SEGMENT13' then"
        ssql = ssql & vbCrLf & " gcc.segment13"
        ssql = ssql & vbCrLf & " when 'SEGMENT14' then"
        ssql = ssql & vbCrLf & " gcc.segment14"
        ssql = ssql & vbCrLf & " when 'SEGMENT15' then"
        ssql = ssql & vbCrLf & " gcc.segment15"
        ssql = ssql & vbCrLf & " when 'SEGMENT16' then"
        ssql = ssql & vbCrLf & " gcc.segment16"
        ssql = ssql & vbCrLf & " when 'SEGMENT17' then"
        ssql = ssql & vbCrLf & " gcc.segment17"
        ssql = ssql & vbCrLf & " when 'SEGMENT18' then"
        ssql = ssql & vbCrLf & " gcc.segment18"
        ssql = ssql & vbCrLf & " when 'SEGMENT19' then"
        ssql = ssql & vbCrLf & " gcc.segment19"
        ssql = ssql & vbCrLf & " when 'SEGMENT20' then"
        ssql = ssql & vbCrLf & " gcc.segment20"
        ssql = ssql & vbCrLf & " when 'SEGMENT21' then"
        ssql = ssql & vbCrLf & " gcc.segment21"
        ssql = ssql & vbCrLf & " when 'SEGMENT22' then"
        ssql = ssql & vbCrLf & " gcc.segment22"
        ssql = ssql & vbCrLf & " when 'SEGMENT23' then"
        ssql = ssql & vbCrLf & " gcc.segment23"
        ssql = ssql & vbCrLf & " when 'SEGMENT24' then"
        ssql = ssql & vbCrLf & " gcc.segment24"
        ssql = ssql & vbCrLf & " when 'SEGMENT25' then"
        ssql = ssql & vbCrLf & " gcc.segment25"
        ssql = ssql & vbCrLf & " when 'SEGMENT26' then"
        ssql = ssql & vbCrLf & " gcc.segment26"
        ssql = ssql & vbCrLf & " when 'SEGMENT27' then"
        ssql = ssql & vbCrLf & " gcc.segment27"
        ssql = ssql & vbCrLf & " when 'SEGMENT28' then"
        ssql = ssql & vbCrLf & " gcc.segment28"
        ssql = ssql & vbCrLf & " when 'SEGMENT29' then"
        ssql = ssql & vbCrLf & " gcc.segment29"
        ssql = ssql & vbCrLf & " when 'SEGMENT30' then"
        ssql = ssql & vbCrLf & " gcc.segment30"
        ssql = ssql & vbCrLf & " end) segment_code6"
        ' In acc_seg, MIN reduces the account segment lookup to exactly one row, even when nothing
        ' matches (both columns are then NULL). So the cross join keeps every combination.
        ssql = ssql & vbCrLf & " from (select min(fifsc.application_column_name) application_column_name,"
        ssql = ssql & vbCrLf & " min(flex_value_set_id) flex_value_set_id"
        ssql = ssql & vbCrLf & " from " & GetTbName("fnd_id_flex_segments fifsc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & ","
        ssql = ssql & GetTbName("fnd_segment_attribute_values fsav", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ssql = ssql & vbCrLf & " Where fifsc.application_column_name = fsav.application_column_name"
        ssql = ssql & vbCrLf & " and fifsc.application_id = fsav.application_id"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_code = fsav.id_flex_code"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_num = fsav.id_flex_num"
        ssql = ssql & vbCrLf & " and fsav.segment_attribute_type = 'GL_ACCOUNT'"
        ssql = ssql & vbCrLf & " and fsav.attribute_value = 'Y'"
        ssql = ssql & vbCrLf & " and fifsc.enabled_flag = 'Y'"
        ssql = ssql & vbCrLf & " and fifsc.application_id = 101"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_code = 'GL#'"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_num = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ssql = ssql & vbCrLf & " ) acc_seg,"

        ' balance_seg is the same one-row lookup for the segment flagged GL_BALANCING.
        ssql = ssql & vbCrLf & "(select min(fifsc.application_column_name) application_column_name,"
        ssql = ssql & vbCrLf & " min(flex_value_set_id) flex_value_set_id"
        ssql = ssql & vbCrLf & " from " & GetTbName("fnd_id_flex_segments fifsc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & ", "
        ssql = ssql & GetTbName("fnd_segment_attribute_values fsav", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ssql = ssql & vbCrLf & " Where fifsc.application_column_name = fsav.application_column_name"
        ssql = ssql & vbCrLf & " and fifsc.application_id = fsav.application_id"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_code = fsav.id_flex_code"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_num = fsav.id_flex_num"
        ssql = ssql & vbCrLf & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        ssql = ssql & vbCrLf & " and fsav.attribute_value = 'Y'"
        ssql = ssql & vbCrLf & " and fifsc.enabled_flag = 'Y'"
        ssql = ssql & vbCrLf & " and fifsc.application_id = 101"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_code = 'GL#'"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_num = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ssql = ssql & vbCrLf & " ) balance_seg,"
        ' p_code pivots the column names of the enabled remaining segments, in segment number
        ' order, into six columns. Positions beyond the count stay NULL, and a seventh remaining
        ' segment is left out.
        ssql = ssql & vbCrLf & " (select min(decode(seq_num, 1, segment_code, null)) segment_code1,"
        ssql = ssql & vbCrLf & " min(decode(seq_num, 2, segment_code, null)) segment_code2,"
        ssql = ssql & vbCrLf & " min(decode(seq_num, 3, segment_code, null)) segment_code3,"
        ssql = ssql & vbCrLf & " min(decode(seq_num, 4, segment_code, null)) segment_code4,"
        ssql = ssql & vbCrLf & " min(decode(seq_num, 5, segment_code, null)) segment_code5,"
        ssql = ssql & vbCrLf & " min(decode(seq_num, 6, segment_code, null)) segment_code6"
        ssql = ssql & vbCrLf & " from (select fifsc.application_column_name segment_code,"
        ssql = ssql & vbCrLf & " row_number() over(order by fifsc.segment_num) as seq_num"
        ssql = ssql & vbCrLf & " from " & GetTbName("fnd_id_flex_segments fifsc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ssql = ssql & vbCrLf & " where fifsc.application_column_name not in"
        ssql = ssql & vbCrLf & " (select application_column_name"
        ssql = ssql & vbCrLf & " from " & GetTbName("fnd_segment_attribute_values fsav", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        ssql = ssql & vbCrLf & " Where fifsc.application_id = fsav.application_id"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_code = fsav.id_flex_code"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_num = fsav.id_flex_num"
        ssql = ssql & vbCrLf & " and fsav.segment_attribute_type in"
        ssql = ssql & vbCrLf & " ('GL_BALANCING', 'GL_ACCOUNT')"
        ssql = ssql & vbCrLf & " and fsav.attribute_value = 'Y')"
        ssql = ssql & vbCrLf & " and fifsc.enabled_flag = 'Y'"
        ssql = ssql & vbCrLf & " and fifsc.application_id = 101"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_code = 'GL#'"
        ssql = ssql & vbCrLf & " and fifsc.id_flex_num = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ' The extra row from DUAL has a NULL seq_num, so it fills no position and the pivot stays
        ' one row.
        ssql = ssql & vbCrLf & " Union All"
        ssql = ssql & vbCrLf & " select null application_column_name, null seq_num"
        ssql = ssql & vbCrLf & " from dual"
        ssql = ssql & vbCrLf & " )) p_code,"

        ' Three one-row subqueries are cross-joined with the chart's combinations, giving one view
        ' row per code combination.
        ssql = ssql & vbCrLf & GetTbName("gl_code_combinations gcc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        ssql = ssql & vbCrLf & " where gcc.chart_of_accounts_id = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID

        ' Runs the DDL on the item's connection. The name is returned only after Execute returns,
        ' so TransferDefine stores it only once the statement has been run.
        CurrentRowItem.ItemConn.CommandText = ssql
        CurrentRowItem.ItemConn.Execute()

        sReturn = m_view
        Return sReturn
    End Function
End Class
