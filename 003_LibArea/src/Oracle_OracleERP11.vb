' Collects general-ledger data from an Oracle database by building SQL strings over GL and
' flexfield tables under an owner schema and handing each one to CurrentTransfer.TranData.
' GetAccounts produces one item per pair of book and balancing-segment value. It stores the book,
' a column-choice flag and the balancing row in that item's ExpPara, and every later method reads
' them back through CurrentRowItem. TransferDefine creates a timestamped view over
' gl_code_combinations and keeps its name in sBD_Accsubj. The balance and voucher transfers join
' that view, and TransferVoucher drops it at the end. The inventory, wage and fixed-asset hooks
' send empty statements.
Imports System.Text.RegularExpressions
Imports Core
Imports Std.Utils
Imports Std
Imports System.Data.OleDb

''' <summary>
''' Each override is a hook of Std.LibFinCollect. The GL hooks index ExpPara("m_tBook"),
''' ExpPara("m_Flg") and ExpPara("vAcct"), which only GetAccounts fills, so they depend on
''' CurrentRowItem being one of the items this class produced.
''' </summary>
Public Class Oracle_OracleERP11 : Inherits Std.LibFinCollect
    ''' <summary>
    ''' One row of GL_SETS_OF_BOOKS as read by GetAccounts. NAME holds the combined 'id|name' text,
    ''' not the bare name. ID feeds the SET_OF_BOOKS_ID or LEDGER_ID filters, CURRENCY_CODE feeds
    ''' the GL_BALANCES currency filter, and CHART_OF_ACCOUNTS_ID feeds every ID_FLEX_NUM and chart
    ''' filter below.
    ''' </summary>
    Public Structure T_BOOK
        Dim ID As Long
        Dim NAME As String
        Dim DESCRIPTION As String
        Dim CURRENCY_CODE As String
        Dim CHART_OF_ACCOUNTS_ID As Long
        Dim PERIOD_SET_NAME As String
        Dim ACCOUNTED_PERIOD_TYPE As String
    End Structure
    ''' <summary>
    ''' Language code used to pick FND_FLEX_VALUES_TL descriptions. It is assigned only inside
    ''' GetAccounts, and only after the books query has returned rows. TransferProject and
    ''' TransferAccount read it, so they must run on an instance where GetAccounts got that far.
    ''' </summary>
    Private m_SPRAS As String
    ''' <summary>
    ''' Name of the view built by fn_create_gl_code during TransferDefine. TransferBalance,
    ''' TransferBalanceFull and TransferVoucher splice it into FROM as a bare name aliased GCC.
    ''' TransferVoucher drops the view, so for one item all three must follow TransferDefine, and
    ''' the two balance transfers must come before TransferVoucher.
    ''' </summary>
    Private sBD_Accsubj As String

#Region "基本方法"
    ''' <summary>
    ''' Declares the Oracle provider and registers table names with the GL checker, grouped by a
    ''' numeric first argument. What the checker does with each entry is decided by Std.Checker and
    ''' CheckService. Names appear in mixed case and some repeat under different numbers.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle
        ' The tables listed under 104 are the ones TransferAccount reads, DUAL included. The lists
        ' under 105 and 110 match the balance transfers plus the tables behind the view.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "FND_ID_FLEX_SEGMENTS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "FND_SEGMENT_ATTRIBUTE_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "FND_FLEX_VALUE_SETS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "FND_FLEX_VALUES_TL"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "DUAL"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GL_BALANCES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "fnd_id_flex_segments"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "fnd_segment_attribute_values"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "dual"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_code_combinations"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "GL_BALANCES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "fnd_id_flex_segments"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "fnd_segment_attribute_values"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "dual"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "gl_code_combinations"))
        ' The two names under 101 are the tables GetYears, GetPeriods and TransferPeriod join. The
        ' groups under 108 and 109 list the tables read by TransferProject and
        ' TransferProjectType.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, "GL_PERIOD_STATUSES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, "FND_APPLICATION"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "FND_FLEX_VALUE_SETS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "FND_FLEX_VALUES_TL"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "FND_FLEX_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "FND_ID_FLEX_SEGMENTS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "FND_SEGMENT_ATTRIBUTE_VALUES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "FND_FLEX_VALUE_SETS "))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "FND_ID_FLEX_SEGMENTS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "FND_SEGMENT_ATTRIBUTE_VALUES"))

        ' The list under 106 covers the tables TransferVoucher joins, plus those fn_create_gl_code
        ' reads to build the view.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "FND_USER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_PERIOD_STATUSES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "fnd_id_flex_segments"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "fnd_segment_attribute_values"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "dual"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "gl_code_combinations"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_JE_LINES"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_JE_HEADERS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_JE_BATCHES"))
    End Sub

    ''' <summary>
    ''' Always returns False and touches no database.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list, so this collector contributes no search
    ''' parameters.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an owner-qualified table reference: it trims outer spaces from sTbName, then prefixes
    ''' sOwner and a dot. An alias in the argument passes through, so ('GL_BALANCES GB', 'APPS')
    ''' gives 'APPS.GL_BALANCES GB', and inner double spaces such as 'FND_FLEX_VALUES  FFV' stay. No
    ''' return type is declared, so the result is an Object holding that String.
    ''' </summary>
    Private Function GetTbName(ByVal sTbName As String, ByVal sOwner As String)
        sTbName = Trim$(sTbName)

        GetTbName = sOwner & "." & sTbName
    End Function
#End Region

#Region "帐簿采集"

    ''' <summary>
    ''' Builds the list of collectable items. It checks the APPS schema, opens one provider on it
    ''' and reads every set of books. It then reads every enabled, non-summary balancing-segment
    ''' value with its description and pairs each book with the values of its own chart of accounts.
    ''' If the schema check fails or either query is empty, the function exits without assigning a
    ''' result and returns Nothing. If both queries return rows but no chart matches, it returns an
    ''' empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim rstItem As Std.FinRowItem
        Dim TmpList As New List(Of Std.FinRowItem)
        Dim VdtBook As DataTable, VBalancCode As DataTable
        Dim VflgBook As Integer
        Dim TmpBook As T_BOOK
        Dim TmpConn As Core.DataProvider
        Dim sSql As String
        Dim sAPPS As String
        Dim VdtJE_SOURCE As New DataTable
        Dim i As Integer, j As Integer
        Dim cc As Boolean

        ' cc is True when CheckDataBase reports failure for the APPS owner. The check runs on the
        ' main connection before any provider exists.
        cc = Not CheckDataBase(CurrentMainConfig.MainConn, "APPS", "")

        If cc Then
            Exit Function
        End If
        sAPPS = "APPS"
        ' This single provider is later assigned to every item's ItemConn, so all items share one
        ' connection object and its CommandText. Later methods take the owner prefix from
        ' ItemConn.ConnectStringModel.DataBase instead of the APPS literal.
        TmpConn = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Base, sAPPS)
        ' Column 1 joins the ID and the name with '|', so a book with ID 2 named 'Main' yields
        ' '2|Main'. That text is what TmpBook.NAME, the item Name prefix and CompanyName carry.
        ' Rows come back in ID order.
        sSql = " SELECT SET_OF_BOOKS_ID,"
        sSql = sSql & vbNewLine & "SET_OF_BOOKS_ID || '|' || NAME,"
        sSql = sSql & vbNewLine & "DESCRIPTION,"
        sSql = sSql & vbNewLine & "CURRENCY_CODE,"
        sSql = sSql & vbNewLine & "CHART_OF_ACCOUNTS_ID"
        sSql = sSql & vbNewLine & " from " & GetTbName("GL_SETS_OF_BOOKS", sAPPS)
        sSql = sSql & vbNewLine & " order by 1"

        With TmpConn
            .CommandText = sSql
            VdtBook = .GetDataTable
        End With

        If CheckEmpty(VdtBook) Then                  '为空则退出
            Exit Function
        End If

        ' Set only once the books query has returned rows. The balancing-value query below,
        ' TransferProject and TransferAccount all filter descriptions on this code.
        m_SPRAS = "ZHS"

        ' Reads balancing-segment values. Its columns are: 0, the segment number; 1,
        ' 'value|description'; 2, the value set ID; 3, the bare value; and 4, the structure number
        ' that is compared with each book's chart. Rows are ordered by the bare value. A value
        ' appears once for each structure whose segment uses its value set.
        sSql = " select fifs.segment_num,"
        sSql = sSql & vbNewLine & " ffv.flex_value || '|' || ffvt.DESCRIPTION,"
        sSql = sSql & vbNewLine & " fifs.flex_value_set_id,"
        sSql = sSql & vbNewLine & " ffv.flex_value,fsav.id_flex_num"

        sSql = sSql & vbNewLine & " from " & GetTbName("fnd_flex_values ffv", sAPPS)
        sSql = sSql & vbNewLine & " , " & GetTbName("fnd_flex_values_tl ffvt", sAPPS)
        sSql = sSql & vbNewLine & " , " & GetTbName("fnd_id_flex_segments fifs", sAPPS)
        sSql = sSql & vbNewLine & " , " & GetTbName("fnd_segment_attribute_values fsav", sAPPS)

        sSql = sSql & vbNewLine & " Where fifs.application_id = fsav.application_id"
        sSql = sSql & vbNewLine & " and fifs.id_flex_code = fsav.id_flex_code"
        sSql = sSql & vbNewLine & " and fifs.id_flex_num = fsav.id_flex_num"
        sSql = sSql & vbNewLine & " and fifs.application_column_name = fsav.application_column_name"
        sSql = sSql & vbNewLine & " and ffv.flex_value_id = ffvt.flex_value_id"
        sSql = sSql & vbNewLine & " and ffv.flex_value_set_id = fifs.flex_value_set_id"
        sSql = sSql & vbNewLine & " AND ffvt.language = '" & m_SPRAS & "'"
        ' Keeps only detail (summary flag 'N') and enabled values. It also keeps only segments of
        ' the GL# flexfield of application 101 that are flagged GL_BALANCING = 'Y'.
        sSql = sSql & vbNewLine & " and ffv.summary_flag = 'N'"
        sSql = sSql & vbNewLine & " and ffv.enabled_flag = 'Y'"
        sSql = sSql & vbNewLine & " and fsav.application_id = 101"
        sSql = sSql & vbNewLine & " and fsav.id_flex_code = 'GL#'"
        sSql = sSql & vbNewLine & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        sSql = sSql & vbNewLine & " and fsav.attribute_value = 'Y'"
        sSql = sSql & vbNewLine & " order by 4"
        With TmpConn
            .CommandText = sSql
            VBalancCode = .GetDataTable
        End With

        If CheckEmpty(VBalancCode) Then                  '为空则退出
            Exit Function
        End If

        ' The outer loop runs over books and the inner loop over balancing values; one item is
        ' made for each pair whose structure number equals the book's chart. Example: books A and
        ' B on chart 50, with three values of structure 50, give six items. A book on chart 60
        ' with no values of structure 60 gives none.
        For j = 0 To VdtBook.Rows.Count - 1
            ' TmpBook is one variable reused for every book. Its fields are overwritten here
            ' before the inner loop copies it into that book's items.
            TmpBook.ID = VdtBook.Rows(j)(0)
            TmpBook.NAME = VdtBook.Rows(j)(1)
            TmpBook.DESCRIPTION = FormatValue(VdtBook.Rows(j)(2), Core.Enums.iDataFormat.Text, Nothing, -1)
            TmpBook.CURRENCY_CODE = FormatValue(VdtBook.Rows(j)(3), Core.Enums.iDataFormat.Text, Nothing, -1)
            TmpBook.CHART_OF_ACCOUNTS_ID = FormatValue(VdtBook.Rows(j)(4), Core.Enums.iDataFormat.Text, Nothing, -1)

            For i = 0 To VBalancCode.Rows.Count - 1

                If FormatValue(VBalancCode.Rows(i)(4), Core.Enums.iDataFormat.Text, Nothing, -1) <> TmpBook.CHART_OF_ACCOUNTS_ID Then                  '不同科目表的值清除
                    Continue For
                End If

                ' Reads one value from GL_BALANCES' SET_OF_BOOKS_ID column through GetValue and
                ' stores it as an Integer. The statement has no filter and is identical for every
                ' item. Downstream, a nonzero flag makes the balance and voucher queries filter on
                ' SET_OF_BOOKS_ID, and zero makes them filter on LEDGER_ID.
                sSql = "select SET_OF_BOOKS_ID from  " & GetTbName("GL_BALANCES GB", sAPPS)
                TmpConn.CommandText = sSql
                VflgBook = TmpConn.GetValue

                ' Code is column 0, the segment number, so all items built from one chart share
                ' the same Code; Name is what tells them apart.
                rstItem = New Std.FinRowItem
                rstItem.Code = FormatValue(VBalancCode.Rows(i)(0), Core.Enums.iDataFormat.Text, Nothing, -1)
                ' Example: book '2|Main' with balancing row '01|Head office' gives Name
                ' '2|Main-01|Head office', while CompanyName is just '2|Main'.
                rstItem.Name = VdtBook.Rows(j)(1) & "-" & FormatValue(VBalancCode.Rows(i)(1), Core.Enums.iDataFormat.Text, Nothing, -1)
                rstItem.CompanyName = VdtBook.Rows(j)(1)
                ' T_BOOK is a Structure, so storing it in ExpPara boxes a copy; later overwrites
                ' of TmpBook leave items already added unchanged. vAcct holds the DataRow itself,
                ' and the later queries read its column 3, the bare balancing value, as the
                ' GCC.BALANCE_CODE filter.
                rstItem.ExpPara.Add("m_tBook", TmpBook)
                rstItem.ExpPara.Add("m_Flg", VflgBook)
                rstItem.ExpPara.Add("vAcct", VBalancCode.Rows(i))
                rstItem.ItemConn = TmpConn
                TmpList.Add(rstItem)
            Next
        Next

        ' Reached only when both queries returned rows, yet the list can still be empty.
        GetAccounts = TmpList

    End Function

    ''' <summary>
    ''' Returns an empty string without querying. The book's 'id|name' text is carried per item in
    ''' CompanyName instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Finds the year range of the current item's book. It takes MIN and MAX of PERIOD_YEAR over
    ''' the SQLGL application's period statuses that match the status list. The book ID comes from
    ''' the stored T_BOOK, and the owner prefix from the item's connection model.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim sSql As String, voTable As DataTable
        Dim PersonnelList As List(Of Integer)
        sSql = "SELECT DISTINCT min(GPS.PERIOD_YEAR),max(GPS.PERIOD_YEAR)"
        sSql = sSql & vbNewLine & " from " & GetTbName("GL_PERIOD_STATUSES GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " ," & GetTbName("FND_APPLICATION FA", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        sSql = sSql & vbNewLine & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        sSql = sSql & vbNewLine & " and FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        sSql = sSql & vbNewLine & " and GPS.SET_OF_BOOKS_ID = " & CurrentRowItem.ExpPara("m_tBook").ID              '通过参数机构查询条件
        sSql = sSql & vbNewLine & " and GPS.CLOSING_STATUS in ('C','P','O') "  '已打开 O 已关闭C 已做帐P

        sSql = sSql & vbNewLine & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSql
        voTable = CurrentRowItem.ItemConn.GetDataTable
        ' Aggregates without GROUP BY return one row even when nothing matches, with both columns
        ' NULL. That is why the DBNull tests, not CheckEmpty, catch a book with no periods; the
        ' function then returns Nothing.
        If CheckEmpty(voTable) OrElse IsDBNull(voTable.Rows(0)(0)) OrElse IsDBNull(voTable.Rows(0)(1)) Then
            Exit Function
        End If
        ' Both bounds go to CreateList with step 1. When MIN equals MAX, the two bounds are the
        ' same year.
        PersonnelList = CreateList(CInt(voTable.Rows(0)(0)), CInt(voTable.Rows(0)(1)), 1)

        Return PersonnelList
    End Function

    ''' <summary>
    ''' Lists the period numbers of the item's book in CurrentRowItem.Year, using the same
    ''' application and status filters as GetYears.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim sSql As String, voTable As DataTable
        Dim PersonnelList As List(Of Integer)

        ' DISTINCT covers the number and the name together, so one number may sit on several rows.
        ' Only the first and last rows are read, so such repeats change nothing.
        sSql = "SELECT DISTINCT GPS.PERIOD_NUM, PERIOD_NAME"

        sSql = sSql & vbNewLine & " from " & GetTbName("GL_PERIOD_STATUSES GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " ," & GetTbName("FND_APPLICATION FA", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        sSql = sSql & vbNewLine & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"

        sSql = sSql & vbNewLine & " and GPS.SET_OF_BOOKS_ID =  " & CurrentRowItem.ExpPara("m_tBook").ID
        sSql = sSql & vbNewLine & " and GPS.CLOSING_STATUS in ('C','P','O') "  '已打开 O 已关闭C 已做帐P
        sSql = sSql & vbNewLine & " and GPS.PERIOD_YEAR = " & CurrentRowItem.Year
        sSql = sSql & vbNewLine & " order by 1"

        CurrentRowItem.ItemConn.CommandText = sSql
        voTable = CurrentRowItem.ItemConn.GetDataTable
        If CheckEmpty(voTable) Then
            Exit Function
        End If
        ' Rows are ordered by PERIOD_NUM, so the first row holds the smallest number and the last
        ' row the largest. Gaps between them are not reflected: rows numbered 1 to 13 pass bounds
        ' 1 and 13 to CreateList. An empty result returns Nothing.
        PersonnelList = CreateList(CInt(voTable.Rows(0)(0)), CInt(voTable.Rows(voTable.Rows.Count - 1)(0)), 1)

        Return PersonnelList
    End Function

    ''' <summary>
    ''' Creates the view first and stores its name, then transfers whatever GetDefineData returns.
    ''' sBD_Accsubj must hold the name before the balance and voucher transfers build their SQL.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        sBD_Accsubj = fn_create_gl_code()
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    ''' <summary>
    ''' Sends one row per period number of the item's year, with start and end dates, filtered the
    ''' same way as GetPeriods. The preset False is replaced by TranData's result.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim sSql As String
        TransferPeriod = False

        ' Each output expression is followed by AppendColName with a target field name (IntPeriod,
        ' StartPeriod, EndPeriod). The other transfers name their columns the same way.
        sSql = "SELECT DISTINCT GPS.PERIOD_NUM" & AppendColName("IntPeriod")
        sSql = sSql & vbNewLine & " , START_DATE" & AppendColName("StartPeriod")
        sSql = sSql & vbNewLine & " ,END_DATE" & AppendColName("EndPeriod")

        sSql = sSql & vbNewLine & " from " & GetTbName("GL_PERIOD_STATUSES GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " ," & GetTbName("FND_APPLICATION FA", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        sSql = sSql & vbNewLine & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"

        sSql = sSql & vbNewLine & " and GPS.SET_OF_BOOKS_ID =  " & CurrentRowItem.ExpPara("m_tBook").ID
        sSql = sSql & vbNewLine & " and GPS.CLOSING_STATUS in ('C','P','O') "  '已打开 O 已关闭C 已做帐P
        sSql = sSql & vbNewLine & " and GPS.PERIOD_YEAR = " & CurrentRowItem.Year

        sSql = sSql & vbNewLine & " order by 1"

        TransferPeriod = CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Sends the values of each segment of the book's chart other than the balancing and account
    ''' segments, one row per value. The segment number serves as the type code. Values must be
    ''' enabled and non-summary, and their descriptions must be in the m_SPRAS language.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSql As String

        sSql = ""
        sSql = " SELECT FIFS.SEGMENT_NUM" & AppendColName("ProjTypeCode")
        sSql = sSql & vbNewLine & " ,FFV.FLEX_VALUE" & AppendColName("ProjCode")
        sSql = sSql & vbNewLine & ",FFVT.DESCRIPTION" & AppendColName("ProjName")
        ' Parent code is always empty and level always 1, so projects go out as a flat list.
        ' Because summary values are filtered out below, the CASE gives ProjIsDetail = 1 on every
        ' row.
        sSql = sSql & vbNewLine & ",''" & AppendColName("ProjParentCode")
        sSql = sSql & vbNewLine & ",1" & AppendColName("ProjLevel")
        sSql = sSql & vbNewLine & " ,(CASE"
        sSql = sSql & vbNewLine & " WHEN FFV.SUMMARY_FLAG = 'N' THEN 1"
        sSql = sSql & vbNewLine & " Else 0 END) DETAIL_FLAG " & AppendColName("ProjIsDetail")
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_FLEX_VALUE_SETS  FFVS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_FLEX_VALUES_TL FFVT", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_FLEX_VALUES  FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_ID_FLEX_SEGMENTS FIFS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sSql = sSql & vbNewLine & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        ' The NOT IN subquery removes any column flagged 'Y' as GL_BALANCING or GL_ACCOUNT within
        ' the same structure. TransferProjectType, TransferAccount's segment count and pivot, and
        ' the view's p_code use the same exclusion, which keeps their segment sets aligned.
        sSql = sSql & vbNewLine & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sSql = sSql & vbNewLine & " (SELECT APPLICATION_COLUMN_NAME"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql = sSql & vbNewLine & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql = sSql & vbNewLine & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql = sSql & vbNewLine & " AND FFV.ENABLED_FLAG = 'Y'"
        sSql = sSql & vbNewLine & " AND FFV.SUMMARY_FLAG = 'N'"
        sSql = sSql & vbNewLine & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_NUM =" & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " ORDER BY 1, 2"

        TransferProject = CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row per remaining segment (same exclusion as TransferProject) with its value set
    ''' name. Rows are keyed by segment number, so the codes line up with ProjTypeCode from
    ''' TransferProject. Only enabled segments of application 101 in the book's chart are listed.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String
        sSql = ""
        sSql = " SELECT FIFS.SEGMENT_NUM" & AppendColName("ProjTypeCode")
        sSql = sSql & vbNewLine & ", FFVS.FLEX_VALUE_SET_NAME" & AppendColName("ProjTypeName")
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_FLEX_VALUE_SETS FFVS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_ID_FLEX_SEGMENTS FIFS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sSql = sSql & vbNewLine & " (SELECT APPLICATION_COLUMN_NAME"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql = sSql & vbNewLine & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql = sSql & vbNewLine & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql = sSql & vbNewLine & " AND FIFS.ENABLED_FLAG = 'Y'"
        sSql = sSql & vbNewLine & " AND FIFS.APPLICATION_ID = 101"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_NUM = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " ORDER BY 1"

        TransferProjectType = CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends the account-segment values of the book's chart, each with name, category, debit/credit
    ''' direction, the count and numbers of the other segments, a parent value and a level. Summary
    ''' values are included here and told apart by DETAIL_FLAG.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSql As String
        sSql = ""
        sSql = "SELECT FFV.FLEX_VALUE" & AppendColName("AcctCode")
        sSql = sSql & vbNewLine & " ,FFVT.DESCRIPTION" & AppendColName("AcctName")

        ' Category comes from the third character of COMPILED_VALUE_ATTRIBUTES after line feeds
        ' and spaces are removed (in Oracle, REPLACE with no replacement or with '' deletes the
        ' match). Example: Y, N and L separated by line feeds become 'YNL', whose third character
        ' L gives category 2. Any character other than A, L, O, E or R gives 6.
        sSql = sSql & vbNewLine & " ,(CASE SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10))"
        sSql = sSql & vbNewLine & " ,CHR(32)"
        sSql = sSql & vbNewLine & " ,'')"
        sSql = sSql & vbNewLine & " ,3"
        sSql = sSql & vbNewLine & " ,1)"
        sSql = sSql & vbNewLine & " WHEN 'A' THEN"
        sSql = sSql & vbNewLine & " 1"
        sSql = sSql & vbNewLine & " WHEN 'L' THEN"
        sSql = sSql & vbNewLine & " 2"
        sSql = sSql & vbNewLine & " WHEN 'O' THEN"
        sSql = sSql & vbNewLine & " 3"
        sSql = sSql & vbNewLine & " WHEN 'E' THEN"
        sSql = sSql & vbNewLine & " 4"
        sSql = sSql & vbNewLine & " WHEN 'R' THEN"
        sSql = sSql & vbNewLine & " 5"
        sSql = sSql & vbNewLine & " Else"
        sSql = sSql & vbNewLine & " 6"
        sSql = sSql & vbNewLine & " END) ACCOUNT_TYPE " & AppendColName("AcctCate")
        ' Direction reads the same character: A, D or E gives 1, anything else gives -1. 'D'
        ' therefore gets category 6 but direction 1. The view applies the same A/D/E rule to
        ' gcc.account_type for its drcr column.
        sSql = sSql & vbNewLine & " ,(CASE"
        sSql = sSql & vbNewLine & " WHEN SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10))"
        sSql = sSql & vbNewLine & " ,CHR(32)"
        sSql = sSql & vbNewLine & ", '')"
        sSql = sSql & vbNewLine & ", 3"
        sSql = sSql & vbNewLine & ", 1) IN ('A', 'D', 'E') THEN"
        sSql = sSql & vbNewLine & " 1"
        sSql = sSql & vbNewLine & " Else"
        sSql = sSql & vbNewLine & " -1"
        sSql = sSql & vbNewLine & " END) DRCR " & AppendColName("AcctDC")

        ' Counts the enabled segments of the outer FIFS row's structure that are neither balancing
        ' nor account segments. These are the same kind of segments that P pivots below.
        sSql = sSql & vbNewLine & ", (SELECT COUNT(FIFSC.SEGMENT_NUM)" & AppendColName("AcctProjCount")
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_ID_FLEX_SEGMENTS FIFSC", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sSql = sSql & vbNewLine & " (SELECT APPLICATION_COLUMN_NAME"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql = sSql & vbNewLine & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sSql = sSql & vbNewLine & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql = sSql & vbNewLine & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql = sSql & vbNewLine & " AND FIFSC.ENABLED_FLAG = 'Y'"
        sSql = sSql & vbNewLine & " AND FIFSC.APPLICATION_ID = FIFS.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_CODE = FIFS.ID_FLEX_CODE"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_NUM = FIFS.ID_FLEX_NUM) CNT,"

        ' Numbers of up to six such segments, lowest first, taken from the one-row P subquery;
        ' segments past the sixth are not listed. These columns, like PARENT_FLEX_VALUE, LEV and
        ' DETAIL_FLAG, carry no AppendColName.
        sSql = sSql & vbNewLine & " P.SEGMENT_NUM1,"
        sSql = sSql & vbNewLine & " P.SEGMENT_NUM2,"
        sSql = sSql & vbNewLine & " P.SEGMENT_NUM3,"
        sSql = sSql & vbNewLine & " P.SEGMENT_NUM4,"
        sSql = sSql & vbNewLine & " P.SEGMENT_NUM5,"
        sSql = sSql & vbNewLine & " P.SEGMENT_NUM6,"
        ' The parent is the greatest other value in the same set that is a string prefix of this
        ' value. Example: with 1001, 100101 and 10010101 in one set, 10010101 gets parent 100101,
        ' 100101 gets 1001, and 1001 gets NULL.
        sSql = sSql & vbNewLine & " (SELECT MAX(FFVP.FLEX_VALUE)"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_FLEX_VALUES FFVP", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%'"
        sSql = sSql & vbNewLine & " AND FFVP.FLEX_VALUE <> FFV.FLEX_VALUE) PARENT_FLEX_VALUE,"

        ' Level counts the values in the set that are prefixes of this one, itself included. In
        ' the same example, 1001 is level 1, 100101 is level 2 and 10010101 is level 3.
        sSql = sSql & vbNewLine & " (SELECT COUNT(*)"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_FLEX_VALUES FFVP", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%') LEV,"
        sSql = sSql & vbNewLine & " (CASE"
        sSql = sSql & vbNewLine & " WHEN FFV.SUMMARY_FLAG = 'N' THEN"
        sSql = sSql & vbNewLine & " 1"
        sSql = sSql & vbNewLine & " Else"
        sSql = sSql & vbNewLine & " 0"
        sSql = sSql & vbNewLine & " END) DETAIL_FLAG "
        ' P turns the segment rows into one row: ROW_NUMBER ranks segments by SEGMENT_NUM, and
        ' each MIN(DECODE(...)) picks the segment at one rank. Example: segments 3, 5 and 7 give
        ' SEGMENT_NUM1 = 3, SEGMENT_NUM2 = 5, SEGMENT_NUM3 = 7, and NULL for the rest. As an
        ' aggregate without GROUP BY, P always has exactly one row, so the cross join never
        ' multiplies account rows.
        sSql = sSql & vbNewLine & " FROM (SELECT MIN(DECODE(SEQ_NUM, 1, SEGMENT_NUM, NULL)) SEGMENT_NUM1,"
        sSql = sSql & vbNewLine & " MIN(DECODE(SEQ_NUM, 2, SEGMENT_NUM, NULL)) SEGMENT_NUM2,"
        sSql = sSql & vbNewLine & " MIN(DECODE(SEQ_NUM, 3, SEGMENT_NUM, NULL)) SEGMENT_NUM3,"
        sSql = sSql & vbNewLine & " MIN(DECODE(SEQ_NUM, 4, SEGMENT_NUM, NULL)) SEGMENT_NUM4,"
        sSql = sSql & vbNewLine & " MIN(DECODE(SEQ_NUM, 5, SEGMENT_NUM, NULL)) SEGMENT_NUM5,"
        sSql = sSql & vbNewLine & " MIN(DECODE(SEQ_NUM, 6, SEGMENT_NUM, NULL)) SEGMENT_NUM6"
        sSql = sSql & vbNewLine & " FROM (SELECT FIFSC.SEGMENT_NUM,"
        sSql = sSql & vbNewLine & " ROW_NUMBER() OVER(ORDER BY FIFSC.SEGMENT_NUM) AS SEQ_NUM"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_ID_FLEX_SEGMENTS FIFSC", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sSql = sSql & vbNewLine & " (SELECT APPLICATION_COLUMN_NAME"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql = sSql & vbNewLine & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sSql = sSql & vbNewLine & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql = sSql & vbNewLine & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql = sSql & vbNewLine & " AND FIFSC.ENABLED_FLAG = 'Y'"
        sSql = sSql & vbNewLine & " AND FIFSC.APPLICATION_ID = 101"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_CODE = 'GL#'"
        sSql = sSql & vbNewLine & " AND FIFSC.ID_FLEX_NUM = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ' The DUAL row has a NULL rank, so every DECODE returns NULL for it and the MINs stay
        ' unchanged.
        sSql = sSql & vbNewLine & " Union All"
        sSql = sSql & vbNewLine & " SELECT NULL SEGMENT_NUM, NULL SEQ_NUM"
        sSql = sSql & vbNewLine & " FROM DUAL"
        sSql = sSql & vbNewLine & " )) P "
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_FLEX_VALUE_SETS FFVS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_FLEX_VALUES_TL FFVT", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_FLEX_VALUES FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_ID_FLEX_SEGMENTS FIFS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)

        sSql = sSql & vbNewLine & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sSql = sSql & vbNewLine & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND FIFS.APPLICATION_COLUMN_NAME = FSAV.APPLICATION_COLUMN_NAME"
        sSql = sSql & vbNewLine & " AND FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        ' Only the column flagged GL_ACCOUNT = 'Y' is joined, so each row is a value of the
        ' account segment.
        sSql = sSql & vbNewLine & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE = 'GL_ACCOUNT'"
        sSql = sSql & vbNewLine & " AND FSAV.ATTRIBUTE_VALUE = 'Y'"
        sSql = sSql & vbNewLine & " AND FFV.ENABLED_FLAG = 'Y'"
        sSql = sSql & vbNewLine & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sSql = sSql & vbNewLine & " AND FIFS.ID_FLEX_NUM = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " ORDER BY 1 "

        TransferAccount = CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Sends opening balances for BegPeriod of the item's year. Only actual balances in the book's
    ''' currency count, on non-summary combinations of the book's chart carrying the item's
    ''' balancing value. Three UNION ALL branches give rows at three levels: roll-ups to prefix
    ''' values, totals per account code, and single combinations with their project codes.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSql As String
        sSql = ""
        sSql = " SELECT FFV.FLEX_VALUE" & AppendColName("AcctCode")
        sSql = sSql & vbNewLine & " ,NULL SEGMENT_CODE1" & AppendColName("ProjCode1")
        sSql = sSql & vbNewLine & " ,NULL SEGMENT_CODE2" & AppendColName("ProjCode2")
        sSql = sSql & vbNewLine & " ,NULL SEGMENT_CODE3" & AppendColName("ProjCode3")
        sSql = sSql & vbNewLine & ", NULL SEGMENT_CODE4" & AppendColName("ProjCode4")
        sSql = sSql & vbNewLine & " ,NULL SEGMENT_CODE5" & AppendColName("ProjCode5")
        sSql = sSql & vbNewLine & " ,NULL SEGMENT_CODE6" & AppendColName("ProjCode6")
        ' Balance is DR minus CR, times the view's drcr. Example: DR 500 and CR 200 give 300 for
        ' an account with drcr 1 and -300 for one with drcr -1. Quantity is always 0.
        sSql = sSql & vbNewLine & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE" & AppendColName("BegBal")
        sSql = sSql & vbNewLine & ", 0  QTY_BALANCE" & AppendColName("BegQty")
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_FLEX_VALUES FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & sBD_Accsubj & " GCC"
        sSql = sSql & vbNewLine & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
        sSql = sSql & vbNewLine & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ' A combination adds into each other value of the account set that is a prefix of its
        ' account code. Example: account 100101 feeds rows for 10 and 1001 if both exist as
        ' values, but never a row for 100101 itself. DRCR is grouped because it multiplies the
        ' sum, so a prefix whose descendants carry both signs yields one row per sign.
        sSql = sSql & vbNewLine & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
        sSql = sSql & vbNewLine & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
        sSql = sSql & vbNewLine & " AND GCC.SUMMARY_FLAG = 'N'"
        ' Column 3 of the vAcct row is the bare balancing value, matched here against the view's
        ' balance_code.
        sSql = sSql & vbNewLine & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql = sSql & vbNewLine & " AND GB.ACTUAL_FLAG = 'A'"
        ' m_Flg holds the Integer read in GetAccounts. VB treats nonzero as True, which selects
        ' SET_OF_BOOKS_ID, and zero as False, which selects LEDGER_ID. Every branch and every
        ' other transfer repeats the same switch.
        If CurrentRowItem.ExpPara("m_Flg") Then
            sSql = sSql & vbNewLine & " AND GB.SET_OF_BOOKS_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        Else
            sSql = sSql & vbNewLine & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        End If
        sSql = sSql & vbNewLine & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbNewLine & " AND GB.PERIOD_NUM = " & CurrentRowItem.BegPeriod
        sSql = sSql & vbNewLine & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year
        sSql = sSql & vbNewLine & " GROUP BY FFV.FLEX_VALUE,GCC.DRCR"

        ' Second branch: the total per account code across all its combinations, with the six
        ' project codes NULL.
        sSql = sSql & vbNewLine & " Union All"
        sSql = sSql & vbNewLine & " SELECT GCC.ACCOUNT_CODE,"
        sSql = sSql & vbNewLine & " NULL SEGMENT_CODE1,"
        sSql = sSql & vbNewLine & " NULL SEGMENT_CODE2,"
        sSql = sSql & vbNewLine & " NULL SEGMENT_CODE3,"
        sSql = sSql & vbNewLine & " NULL SEGMENT_CODE4,"
        sSql = sSql & vbNewLine & " NULL SEGMENT_CODE5,"
        sSql = sSql & vbNewLine & " NULL SEGMENT_CODE6,"
        sSql = sSql & vbNewLine & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
        sSql = sSql & vbNewLine & " 0 QTY_BALANCE"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & sBD_Accsubj & " GCC"

        sSql = sSql & vbNewLine & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"

        sSql = sSql & vbNewLine & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " AND GCC.SUMMARY_FLAG = 'N'"
        sSql = sSql & vbNewLine & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql = sSql & vbNewLine & " AND GB.ACTUAL_FLAG = 'A'"
        If CurrentRowItem.ExpPara("m_Flg") Then
            sSql = sSql & vbNewLine & " AND GB.SET_OF_BOOKS_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        Else
            sSql = sSql & vbNewLine & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        End If
        sSql = sSql & vbNewLine & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbNewLine & " AND GB.PERIOD_NUM = " & CurrentRowItem.BegPeriod
        sSql = sSql & vbNewLine & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year
        sSql = sSql & vbNewLine & " GROUP BY GCC.ACCOUNT_CODE ,GCC.DRCR"

        ' Third branch: one row per matching GL_BALANCES row, ungrouped, carrying the six segment
        ' values the view pivoted. Their order follows the segment numbers TransferAccount sends.
        sSql = sSql & vbNewLine & " Union All"
        sSql = sSql & vbNewLine & " SELECT GCC.ACCOUNT_CODE,"
        sSql = sSql & vbNewLine & " GCC.SEGMENT_CODE1,"
        sSql = sSql & vbNewLine & " GCC.SEGMENT_CODE2,"
        sSql = sSql & vbNewLine & " GCC.SEGMENT_CODE3,"
        sSql = sSql & vbNewLine & " GCC.SEGMENT_CODE4,"
        sSql = sSql & vbNewLine & " GCC.SEGMENT_CODE5,"
        sSql = sSql & vbNewLine & " GCC.SEGMENT_CODE6,"
        sSql = sSql & vbNewLine & " GCC.DRCR * (NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
        sSql = sSql & vbNewLine & " 0 QTY_BALANCE"

        sSql = sSql & vbNewLine & " FROM " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & sBD_Accsubj & " GCC"
        sSql = sSql & vbNewLine & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"

        sSql = sSql & vbNewLine & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " AND GCC.SUMMARY_FLAG = 'N'"
        sSql = sSql & vbNewLine & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql = sSql & vbNewLine & " AND GB.ACTUAL_FLAG = 'A'"
        If CurrentRowItem.ExpPara("m_Flg") Then
            sSql = sSql & vbNewLine & " AND GB.SET_OF_BOOKS_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        Else
            sSql = sSql & vbNewLine & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        End If
        sSql = sSql & vbNewLine & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbNewLine & " AND GB.PERIOD_NUM = " & CurrentRowItem.BegPeriod
        sSql = sSql & vbNewLine & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year
        ' Sorts by account code, then by the project codes. Oracle puts NULLs last in ascending
        ' order, so within one code the combination rows that have project codes precede the
        ' NULL-coded total. A prefix roll-up such as 1001 sorts ahead of its longer codes.
        sSql = sSql & vbNewLine & " ORDER BY 1, 2, 3, 4, 5, 6, 7"
        TransferBalance = CurrentTransfer.TranData(sSql)
    End Function


    ''' <summary>
    ''' Sends, for each period of the item's year, the opening balance and the period's net debits
    ''' and credits. Rows are grouped at two levels: prefix roll-ups and account-code totals. There
    ''' is no per-combination branch and no period filter; the other filters match TransferBalance.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSql As String
        sSql = ""
        sSql = " SELECT FFV.FLEX_VALUE" & AppendColName("Code")
        sSql = sSql & vbNewLine & " ,GB.PERIOD_NUM" & AppendColName("IntPeriod")
        sSql = sSql & vbNewLine & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE" & AppendColName("BegBal")
        sSql = sSql & vbNewLine & " ,0  QTY_BALANCE" & AppendColName("BegQty")

        ' Net debits and credits are summed as stored and, unlike BegBal, are not multiplied by
        ' drcr. Example: a drcr -1 account opening with DR 500 and CR 200, with 80 net debit in
        ' the period, gives BegBal -300 and DebitBal 80.
        sSql = sSql & vbNewLine & " ,sum(GB.period_net_dr)" & AppendColName("DebitBal")
        sSql = sSql & vbNewLine & " ,sum(GB.period_net_cr)" & AppendColName("CreditBal")
        sSql = sSql & vbNewLine & " ,0" & AppendColName("DebitQty")
        sSql = sSql & vbNewLine & " ,0" & AppendColName("CreditQty")
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_FLEX_VALUES FFV", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & sBD_Accsubj & " GCC"
        sSql = sSql & vbNewLine & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
        sSql = sSql & vbNewLine & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
        sSql = sSql & vbNewLine & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
        sSql = sSql & vbNewLine & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
        sSql = sSql & vbNewLine & " AND GCC.SUMMARY_FLAG = 'N'"
        sSql = sSql & vbNewLine & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql = sSql & vbNewLine & " AND GB.ACTUAL_FLAG = 'A'"
        If CurrentRowItem.ExpPara("m_Flg") Then
            sSql = sSql & vbNewLine & " AND GB.SET_OF_BOOKS_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        Else
            sSql = sSql & vbNewLine & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        End If
        sSql = sSql & vbNewLine & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbNewLine & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year
        sSql = sSql & vbNewLine & " GROUP BY FFV.FLEX_VALUE,GB.PERIOD_NUM,GCC.DRCR"

        ' Second branch: the same columns totalled per account code and period, without the prefix
        ' join to FND_FLEX_VALUES.
        sSql = sSql & vbNewLine & " Union All"
        sSql = sSql & vbNewLine & " SELECT GCC.ACCOUNT_CODE"
        sSql = sSql & vbNewLine & " ,GB.PERIOD_NUM"

        sSql = sSql & vbNewLine & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
        sSql = sSql & vbNewLine & " ,0  QTY_BALANCE"

        sSql = sSql & vbNewLine & " ,sum(GB.period_net_dr)"
        sSql = sSql & vbNewLine & " ,sum(GB.period_net_cr)"
        sSql = sSql & vbNewLine & " ,0"
        sSql = sSql & vbNewLine & " ,0"
        sSql = sSql & vbNewLine & " FROM " & GetTbName("GL_BALANCES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & sBD_Accsubj & " GCC"

        sSql = sSql & vbNewLine & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"

        sSql = sSql & vbNewLine & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " AND GCC.SUMMARY_FLAG = 'N'"
        sSql = sSql & vbNewLine & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"
        sSql = sSql & vbNewLine & " AND GB.ACTUAL_FLAG = 'A'"
        If CurrentRowItem.ExpPara("m_Flg") Then
            sSql = sSql & vbNewLine & " AND GB.SET_OF_BOOKS_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        Else
            sSql = sSql & vbNewLine & " AND GB.LEDGER_ID =" & CurrentRowItem.ExpPara("m_tBook").ID
        End If
        sSql = sSql & vbNewLine & " AND GB.CURRENCY_CODE = '" & CurrentRowItem.ExpPara("m_tBook").CURRENCY_CODE & "'"
        sSql = sSql & vbNewLine & " AND GB.PERIOD_YEAR = " & CurrentRowItem.Year
        sSql = sSql & vbNewLine & " GROUP BY GCC.ACCOUNT_CODE ,GB.PERIOD_NUM,GCC.DRCR"
        sSql = sSql & vbNewLine & " Order BY 1,2"
        TransferBalanceFull = CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends the lines of posted, actual journals of the book in periods BegPeriod through
    ''' EndPeriod of the year, one row per line. Each line carries its account and project codes
    ''' from the view and its accounted debit and credit. It also carries the header's category and
    ''' effective date and the creating user's name. Rows are ordered by period, header and line
    ''' number.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSql As String

        sSql = " SELECT GH.JE_HEADER_ID" & AppendColName("Flag")
        sSql = sSql & vbNewLine & " ,GH.DEFAULT_EFFECTIVE_DATE" & AppendColName("MakeDate")
        sSql = sSql & vbNewLine & " ,GPS.PERIOD_NUM" & AppendColName("IntPeriod")
        sSql = sSql & vbNewLine & " ,GH.JE_CATEGORY" & AppendColName("VchGroup")
        ' The header's document sequence value becomes the voucher number when present; otherwise
        ' the header ID is used. Oracle treats '' as NULL, so both DECODE tests catch the same
        ' case.
        sSql = sSql & vbNewLine & " ,decode(GH.DOC_SEQUENCE_VALUE,null,GH.JE_HEADER_ID,'',GH.JE_HEADER_ID,GH.DOC_SEQUENCE_VALUE)" & AppendColName("GroupNum")
        sSql = sSql & vbNewLine & " ,0" & AppendColName("AttachmentCount")
        sSql = sSql & vbNewLine & ", GCC.ACCOUNT_CODE" & AppendColName("AcctCode")
        sSql = sSql & vbNewLine & " ,GCC.SEGMENT_CODE1" & AppendColName("ProjCode1")
        sSql = sSql & vbNewLine & " ,GCC.SEGMENT_CODE2" & AppendColName("ProjCode2")
        sSql = sSql & vbNewLine & " ,GCC.SEGMENT_CODE3" & AppendColName("ProjCode3")
        sSql = sSql & vbNewLine & ", GCC.SEGMENT_CODE4" & AppendColName("ProjCode4")
        sSql = sSql & vbNewLine & " ,GCC.SEGMENT_CODE5" & AppendColName("ProjCode5")
        sSql = sSql & vbNewLine & " ,GCC.SEGMENT_CODE6" & AppendColName("ProjCode6")
        sSql = sSql & vbNewLine & " ,GL.DESCRIPTION" & AppendColName("Summary")
        sSql = sSql & vbNewLine & " ,NVL(GL.ACCOUNTED_DR, 0)" & AppendColName("DebitBal")
        sSql = sSql & vbNewLine & " ,NVL(GL.ACCOUNTED_CR, 0)" & AppendColName("CreditBal")
        sSql = sSql & vbNewLine & " ,0" & AppendColName("DebitQty")
        sSql = sSql & vbNewLine & " ,0" & AppendColName("CreditQty")
        sSql = sSql & vbNewLine & " ,FU.USER_NAME" & AppendColName("MakeUser")
        sSql = sSql & vbNewLine & " FROM " & GetTbName("FND_USER FU", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("GL_PERIOD_STATUSES  GPS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & sBD_Accsubj & " GCC"
        sSql = sSql & vbNewLine & " , " & GetTbName("GL_JE_LINES GL", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("GL_JE_HEADERS GH", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " , " & GetTbName("GL_JE_BATCHES GB", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where GB.JE_BATCH_ID = GH.JE_BATCH_ID"
        sSql = sSql & vbNewLine & " AND GH.JE_HEADER_ID = GL.JE_HEADER_ID"
        sSql = sSql & vbNewLine & " AND GCC.CODE_COMBINATION_ID = GL.CODE_COMBINATION_ID"
        sSql = sSql & vbNewLine & " AND FU.USER_ID = GH.CREATED_BY"
        ' Headers reach GL_PERIOD_STATUSES by period name and, through the column the flag
        ' selects, by book. The status rows are further narrowed to application 101 below.
        sSql = sSql & vbNewLine & " AND GH.PERIOD_NAME = GPS.PERIOD_NAME"
        If CurrentRowItem.ExpPara("m_Flg") Then
            sSql = sSql & vbNewLine & " AND GH.SET_OF_BOOKS_ID = GPS.SET_OF_BOOKS_ID"                           '多币种时是往帐簿的机构
        Else
            sSql = sSql & vbNewLine & " AND GH.LEDGER_ID = GPS.SET_OF_BOOKS_ID"                           '多币种时是往帐簿的机构
        End If
        sSql = sSql & vbNewLine & " AND GCC.CHART_OF_ACCOUNTS_ID = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " AND GCC.BALANCE_CODE = '" & CurrentRowItem.ExpPara("vAcct")(3) & "'"

        sSql = sSql & vbNewLine & " AND GPS.APPLICATION_ID = 101"
        sSql = sSql & vbNewLine & " AND GPS.PERIOD_YEAR = " & CurrentRowItem.Year
        ' BETWEEN is inclusive, so BegPeriod 3 with EndPeriod 5 collects periods 3, 4 and 5.
        sSql = sSql & vbNewLine & " AND GPS.PERIOD_NUM between " & CurrentRowItem.BegPeriod & " And " & CurrentRowItem.EndPeriod
        sSql = sSql & vbNewLine & " AND GH.STATUS = 'P'"
        sSql = sSql & vbNewLine & " AND GH.ACTUAL_FLAG = 'A'"

        If CurrentRowItem.ExpPara("m_Flg") Then
            sSql = sSql & vbNewLine & " AND GH.SET_OF_BOOKS_ID = " & CurrentRowItem.ExpPara("m_tBook").ID
        Else
            sSql = sSql & vbNewLine & " AND GH.LEDGER_ID = " & CurrentRowItem.ExpPara("m_tBook").ID
        End If

        sSql = sSql & vbNewLine & " ORDER BY GPS.PERIOD_NUM, GH.JE_HEADER_ID, GL.JE_LINE_NUM"
        ' As in the other transfers, the TranData result is the return value; the drop statement
        ' is executed either way.
        TransferVoucher = CurrentTransfer.TranData(sSql)

        ' Once the view is dropped here, running the balance transfers again needs a fresh
        ' TransferDefine. If TranData throws, this line is never reached and the view remains.
        sSql = "drop view " & sBD_Accsubj
        CurrentRowItem.ItemConn.CommandText = sSql
        CurrentRowItem.ItemConn.Execute()
    End Function

#End Region

#Region "IC采集"

    ''' <summary>
    ''' No inventory-category query is built. The empty statement goes straight to TranData and its
    ''' result is returned unchanged.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for inventory types.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for inventory items.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for stock locations.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for inventory business types.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for inventory balances.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for inventory lists.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for purchases.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Same empty-statement pattern, for sales.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function
#End Region

#Region "薪酬采集"
    ''' <summary>
    ''' Wage collection also sends an empty statement and returns whatever TranData reports.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function
#End Region

#Region "固定资产"
    ''' <summary>
    ''' Fixed-asset categories use the same empty-statement pattern.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Fixed-asset cards use the same empty-statement pattern.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean

        Dim sSql As String

        sSql = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Depreciation uses the same empty-statement pattern.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean

        Dim sSql As String

        sSql = ""


        Return CurrentTransfer.TranData(sSql)
    End Function
#End Region

#Region "私有函数"
    ''' <summary>
    ''' Creates a view over gl_code_combinations for the current item's chart and returns its name.
    ''' Each view row is one combination with its summary flag, account type and sign (drcr). It
    ''' also holds the balancing-segment value, the account segment's value set and value, and the
    ''' values of up to six other segments. Three one-row subqueries find which SEGMENTn column
    ''' plays each role, and CASE expressions read that column from the combination.
    ''' </summary>
    Private Function fn_create_gl_code() As String

        Dim sSql As String
        Dim sviewname As String
        fn_create_gl_code = ""

        ' The name is 'SS_mm_gl_code' plus a 17-digit timestamp to the millisecond, so 13 + 17 =
        ' 30 characters, Oracle's traditional identifier limit; a longer prefix would exceed it.
        ' Two calls within the same millisecond produce the same name.
        sviewname = "SS_mm_gl_code" & Format$(Now(), "yyyyMMddHHmmssfff")

        ' CREATE OR REPLACE means a repeated name overwrites the earlier view instead of failing.
        ' The view name has no owner prefix, while the tables inside it are qualified with the
        ' connection's database name.
        sSql = " create or replace view " & sviewname & " as"
        sSql = sSql & vbNewLine & " select gcc.code_combination_id,gcc.SUMMARY_FLAG ,gcc.chart_of_accounts_id,"
        sSql = sSql & vbNewLine & " gcc.account_type,"
        ' Sign: account types A, D and E give 1 and all others -1, the same rule TransferAccount
        ' uses for AcctDC. The balance queries multiply DR minus CR by it.
        sSql = sSql & vbNewLine & " (CASE"
        sSql = sSql & vbNewLine & " WHEN gcc.account_type IN ('A', 'D', 'E') THEN"
        sSql = sSql & vbNewLine & " 1"
        sSql = sSql & vbNewLine & " Else"
        sSql = sSql & vbNewLine & " -1"
        sSql = sSql & vbNewLine & " END) drcr,"
        ' balance_seg supplies the column name of the balancing segment, and this CASE returns
        ' that column's value for the combination. Only SEGMENT1 to SEGMENT30 are mapped; any
        ' other name yields NULL. Example: if balance_seg names SEGMENT1, balance_code is
        ' gcc.segment1.
        sSql = sSql & vbNewLine & " (case balance_seg.application_column_name"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) balance_code,"
        ' Value set of the account segment. The balance queries join FND_FLEX_VALUES on it to find
        ' prefix values.
        sSql = sSql & vbNewLine & " acc_seg.flex_value_set_id,"
        ' Same mapping for the account segment, giving the account code that the balance and
        ' voucher rows report.
        sSql = sSql & vbNewLine & " (case acc_seg.application_column_name"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) account_code,"
        ' p_code.segment_code1 to segment_code6 hold the column names of the other segments in
        ' segment-number order, and each CASE turns one name into the combination's value.
        ' Example: if the remaining segments use SEGMENT3 and SEGMENT5, segment_code1 is
        ' gcc.segment3, segment_code2 is gcc.segment5, and codes 3 to 6 are NULL.
        sSql = sSql & vbNewLine & " (case p_code.segment_code1"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) segment_code1, "
        ' Second position of the pivot, with the same column mapping.
        sSql = sSql & vbNewLine & " (case p_code.segment_code2"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) segment_code2,"
        ' Third position, with the same mapping.
        sSql = sSql & vbNewLine & " (case p_code.segment_code3"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) segment_code3,"
        ' Fourth position, with the same mapping.
        sSql = sSql & vbNewLine & " (case p_code.segment_code4"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) segment_code4,"
        ' Fifth position, with the same mapping.
        sSql = sSql & vbNewLine & " (case p_code.segment_code5"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) segment_code5,"
        ' Sixth and last position. A seventh or later segment has no column in the view.
        sSql = sSql & vbNewLine & " (case p_code.segment_code6"
        sSql = sSql & vbNewLine & " when 'SEGMENT1' then"
        sSql = sSql & vbNewLine & " gcc.segment1"
        sSql = sSql & vbNewLine & " when 'SEGMENT2' then"
        sSql = sSql & vbNewLine & " gcc.segment2"
        sSql = sSql & vbNewLine & " when 'SEGMENT3' then"
        sSql = sSql & vbNewLine & " gcc.segment3"
        sSql = sSql & vbNewLine & " when 'SEGMENT4' then"
        sSql = sSql & vbNewLine & " gcc.segment4"
        sSql = sSql & vbNewLine & " when 'SEGMENT5' then"
        sSql = sSql & vbNewLine & " gcc.segment5"
        sSql = sSql & vbNewLine & " when 'SEGMENT6' then"
        sSql = sSql & vbNewLine & " gcc.segment6"
        sSql = sSql & vbNewLine & " when 'SEGMENT7' then"
        sSql = sSql & vbNewLine & " gcc.segment7"
        sSql = sSql & vbNewLine & " when 'SEGMENT8' then"
        sSql = sSql & vbNewLine & " gcc.segment8"
        sSql = sSql & vbNewLine & " when 'SEGMENT9' then"
        sSql = sSql & vbNewLine & " gcc.segment9"
        sSql = sSql & vbNewLine & " when 'SEGMENT10' then"
        sSql = sSql & vbNewLine & " gcc.segment10"
        sSql = sSql & vbNewLine & " when 'SEGMENT11' then"
        sSql = sSql & vbNewLine & " gcc.segment11"
        sSql = sSql & vbNewLine & " when 'SEGMENT12' then"
        sSql = sSql & vbNewLine & " gcc.segment12"
        sSql = sSql & vbNewLine & " when 'SEGMENT13' then"
        sSql = sSql & vbNewLine & " gcc.segment13"
        sSql = sSql & vbNewLine & " when 'SEGMENT14' then"
        sSql = sSql & vbNewLine & " gcc.segment14"
        sSql = sSql & vbNewLine & " when 'SEGMENT15' then"
        sSql = sSql & vbNewLine & " gcc.segment15"
        sSql = sSql & vbNewLine & " when 'SEGMENT16' then"
        sSql = sSql & vbNewLine & " gcc.segment16"
        sSql = sSql & vbNewLine & " when 'SEGMENT17' then"
        sSql = sSql & vbNewLine & " gcc.segment17"
        sSql = sSql & vbNewLine & " when 'SEGMENT18' then"
        sSql = sSql & vbNewLine & " gcc.segment18"
        sSql = sSql & vbNewLine & " when 'SEGMENT19' then"
        sSql = sSql & vbNewLine & " gcc.segment19"
        sSql = sSql & vbNewLine & " when 'SEGMENT20' then"
        sSql = sSql & vbNewLine & " gcc.segment20"
        sSql = sSql & vbNewLine & " when 'SEGMENT21' then"
        sSql = sSql & vbNewLine & " gcc.segment21"
        sSql = sSql & vbNewLine & " when 'SEGMENT22' then"
        sSql = sSql & vbNewLine & " gcc.segment22"
        sSql = sSql & vbNewLine & " when 'SEGMENT23' then"
        sSql = sSql & vbNewLine & " gcc.segment23"
        sSql = sSql & vbNewLine & " when 'SEGMENT24' then"
        sSql = sSql & vbNewLine & " gcc.segment24"
        sSql = sSql & vbNewLine & " when 'SEGMENT25' then"
        sSql = sSql & vbNewLine & " gcc.segment25"
        sSql = sSql & vbNewLine & " when 'SEGMENT26' then"
        sSql = sSql & vbNewLine & " gcc.segment26"
        sSql = sSql & vbNewLine & " when 'SEGMENT27' then"
        sSql = sSql & vbNewLine & " gcc.segment27"
        sSql = sSql & vbNewLine & " when 'SEGMENT28' then"
        sSql = sSql & vbNewLine & " gcc.segment28"
        sSql = sSql & vbNewLine & " when 'SEGMENT29' then"
        sSql = sSql & vbNewLine & " gcc.segment29"
        sSql = sSql & vbNewLine & " when 'SEGMENT30' then"
        sSql = sSql & vbNewLine & " gcc.segment30"
        sSql = sSql & vbNewLine & " end) segment_code6"
        ' acc_seg gives the application column name and value set of the account segment of the
        ' book's chart. MIN collapses the matches to one row. If several columns carried the flag,
        ' the smallest name as a string would win, for example 'SEGMENT10' before 'SEGMENT2'.
        sSql = sSql & vbNewLine & " from (select min(fifsc.application_column_name) application_column_name,"
        sSql = sSql & vbNewLine & " min(flex_value_set_id) flex_value_set_id"
        sSql = sSql & vbNewLine & " from " & GetTbName("fnd_id_flex_segments fifsc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & "," & GetTbName("fnd_segment_attribute_values fsav", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where fifsc.application_column_name = fsav.application_column_name"
        sSql = sSql & vbNewLine & " and fifsc.application_id = fsav.application_id"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_code = fsav.id_flex_code"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_num = fsav.id_flex_num"
        sSql = sSql & vbNewLine & " and fsav.segment_attribute_type = 'GL_ACCOUNT'"
        sSql = sSql & vbNewLine & " and fsav.attribute_value = 'Y'"
        sSql = sSql & vbNewLine & " and fifsc.enabled_flag = 'Y'"
        sSql = sSql & vbNewLine & " and fifsc.application_id = 101"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_code = 'GL#'"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_num = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " ) acc_seg,"

        ' balance_seg is the same one-row lookup for the GL_BALANCING segment; only its column
        ' name is used.
        sSql = sSql & vbNewLine & "(select min(fifsc.application_column_name) application_column_name,"
        sSql = sSql & vbNewLine & " min(flex_value_set_id) flex_value_set_id"
        sSql = sSql & vbNewLine & " from " & GetTbName("fnd_id_flex_segments fifsc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase) & ", " & GetTbName("fnd_segment_attribute_values fsav", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where fifsc.application_column_name = fsav.application_column_name"
        sSql = sSql & vbNewLine & " and fifsc.application_id = fsav.application_id"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_code = fsav.id_flex_code"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_num = fsav.id_flex_num"
        sSql = sSql & vbNewLine & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        sSql = sSql & vbNewLine & " and fsav.attribute_value = 'Y'"
        sSql = sSql & vbNewLine & " and fifsc.enabled_flag = 'Y'"
        sSql = sSql & vbNewLine & " and fifsc.application_id = 101"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_code = 'GL#'"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_num = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        sSql = sSql & vbNewLine & " ) balance_seg,"
        ' p_code uses the same ROW_NUMBER and MIN(DECODE) pivot as TransferAccount's P, but over
        ' column names instead of segment numbers, with the same exclusion of balancing and
        ' account segments. Both rank by segment number, so segment_codeN here and SEGMENT_NUMN
        ' there describe the same segment.
        sSql = sSql & vbNewLine & " (select min(decode(seq_num, 1, segment_code, null)) segment_code1,"
        sSql = sSql & vbNewLine & " min(decode(seq_num, 2, segment_code, null)) segment_code2,"
        sSql = sSql & vbNewLine & " min(decode(seq_num, 3, segment_code, null)) segment_code3,"
        sSql = sSql & vbNewLine & " min(decode(seq_num, 4, segment_code, null)) segment_code4,"
        sSql = sSql & vbNewLine & " min(decode(seq_num, 5, segment_code, null)) segment_code5,"
        sSql = sSql & vbNewLine & " min(decode(seq_num, 6, segment_code, null)) segment_code6"
        sSql = sSql & vbNewLine & " from (select fifsc.application_column_name segment_code,"
        sSql = sSql & vbNewLine & " row_number() over(order by fifsc.segment_num) as seq_num"
        sSql = sSql & vbNewLine & " from " & GetTbName("fnd_id_flex_segments fifsc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " where fifsc.application_column_name not in"
        sSql = sSql & vbNewLine & " (select application_column_name"
        sSql = sSql & vbNewLine & " from " & GetTbName("fnd_segment_attribute_values fsav", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " Where fifsc.application_id = fsav.application_id"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_code = fsav.id_flex_code"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_num = fsav.id_flex_num"
        sSql = sSql & vbNewLine & " and fsav.segment_attribute_type in"
        sSql = sSql & vbNewLine & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql = sSql & vbNewLine & " and fsav.attribute_value = 'Y')"
        sSql = sSql & vbNewLine & " and fifsc.enabled_flag = 'Y'"
        sSql = sSql & vbNewLine & " and fifsc.application_id = 101"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_code = 'GL#'"
        sSql = sSql & vbNewLine & " and fifsc.id_flex_num = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID
        ' The NULL row from DUAL has no rank, so it leaves every MIN unchanged and p_code stays a
        ' single row.
        sSql = sSql & vbNewLine & " Union All"
        sSql = sSql & vbNewLine & " select null application_column_name, null seq_num"
        sSql = sSql & vbNewLine & " from dual"
        sSql = sSql & vbNewLine & " )) p_code,"
        ' Cross joining the three one-row subqueries with gl_code_combinations yields exactly one
        ' view row per combination of the chart.
        sSql = sSql & vbNewLine & GetTbName("gl_code_combinations gcc", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        sSql = sSql & vbNewLine & " where gcc.chart_of_accounts_id = " & CurrentRowItem.ExpPara("m_tBook").CHART_OF_ACCOUNTS_ID

        ' Runs the DDL on the item's connection. The view name is returned only after Execute
        ' comes back.
        CurrentRowItem.ItemConn.CommandText = sSql
        CurrentRowItem.ItemConn.Execute()

        fn_create_gl_code = sviewname

    End Function
#End Region

End Class
