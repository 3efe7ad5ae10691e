' Reads a bookkeeping export spread over one or more Excel workbooks and hands it to the transfer
' target as XML files. GetAccounts samples every balance sheet to build one account set per
' company name and year. For the set being processed, GetPeriods selects its project map, and
' CustomizeDataRow fills the set's ExpPara lists by reading accounts, balances, vouchers,
' foreign-currency balances and fixed assets, in that order. Each Transfer override then turns one
' list into a DataTable, writes it with schema to a temp file and passes the path to
' CurrentTransfer.TranData. Readers find columns by searching the top rows for header text.
Imports Core
Imports Core.Common
Imports Std
Imports Core.Enums
Imports System.IO

''' <summary>
''' Every list read from the workbooks lives in CurrentRowItem.ExpPara under the key constants
''' below, so each account set keeps its own data. The only fields this class adds are startP and
''' dichs, and GetPeriods swaps dichs for each set. GetOutAccount lookups and TotalAccountCode
''' checks tie the readers together, which is why CustomizeDataRow fixes their order.
''' </summary>
Public Class ZYD_Excel
    Inherits LibFinCollect

#Region "定义账套所用数据结构"

    ''' <summary>
    ''' Keys into each account set's ExpPara. GetAccounts puts an empty list under every key, so the
    ''' Read and Add methods can cast and append without checking for a missing entry. The Transfer
    ''' methods cast the same keys back.
    ''' </summary>
    Const VchList = "VchList"                                       '凭证列表

    Const BalList = "BalList"                                       '科目余额表

    Const FAList = "FAList"                                         '固定资产列表

    ''' <summary>
    ''' Holds every account code that already has a row in BalList. AddBalRow, AddVchRow and the
    ''' foreign-currency and quantity readers consult it to decide whether to append a new Balance
    ''' or, for the last two, to supplement the existing one. AddBalRow records the base code after
    ''' stripping project segments, so one entry can stand for several balance rows.
    ''' </summary>
    Const TotalAccountCode = "TotalAccountCode"                     '科目代码列表

    Const AccountList = "AccountList"                               '科目表列表

    Const ForeigncurrencyList = "ForeigncurrencyList"               '外币余额列表

    ''' <summary>
    ''' Filled by AddReadQtyBallRow with one QtyBal per sheet row; the balance-side effect of those
    ''' rows goes into BalList instead.
    ''' </summary>
    Const QtyBalList = "QtyBalList"                                 '数量余额列表

#End Region

    ''' <summary>
    ''' First period of the account set. GetAccounts also keeps it in each set's ExpPara, and
    ''' GetPeriods takes it from there for the set being processed.
    ''' </summary>
    Private startP As Integer = 1

    ''' <summary>
    ''' Maps a project type code to a map of project code to name. AddAccountRow, AddBalRow and
    ''' AddVchRow fill it, and TransferProject writes it out. The first name seen for a code is
    ''' kept. Each account set has its own in ExpPara, and GetPeriods points this field at the one
    ''' of the set being processed.
    ''' </summary>
    Private dichs As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Sets up connection defaults for file-based Excel sources: the provider type, blank
    ''' credentials and a file filter limited to .xls workbooks.
    ''' </summary>
    Protected Overrides Sub Initial()
        '设置默认的数据库类型和连接参数 
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Excel
        Me.CurrentMainConfig.ConnectParamter.User = ""
        Me.CurrentMainConfig.ConnectParamter.Password = ""
        '设置要搜索的数据库文件类型
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("数据文件", "*.xls", True))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False    '不能自动识别，返回False
    End Function

    ''' <summary>
    ''' No installation search results are offered, so the list is always empty.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return New List(Of Std.SearchParameter)
    End Function


    ''' <summary>
    ''' Builds the account-set list from balance sheets. In each workbook, a sheet qualifies when
    ''' its name contains 余额 and not 数量 or 外币, and at least five of its first ten rows exist. Its
    ''' top rows must also name a company after 编制单位 and yield a year. Every distinct company and
    ''' year pair gives one FinRowItem with empty data lists, and later sheets for the same pair are
    ''' ignored. Throws when no sheet qualifies.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        '获取账套列表, 在列表中需要设置账套名称、编码、年度、是否年结、数据库名称 
        Dim vchTB As DataTable
        Dim scs As List(Of FinRowItem) = New List(Of FinRowItem)
        Dim accscode As List(Of String) = New List(Of String)
        Dim sAcct As FinRowItem
        Dim sAcctName As String
        Dim stablename As String = ""
        GetAccounts = scs

        ' HDR=NO makes the driver return header lines as ordinary rows, which the header searches
        ' in every reader rely on. IMEX=1 asks it to read mixed-type columns as text. This first
        ' provider only serves as a template that the loop below re-points at each file.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")

        ' DataBase can carry several workbook paths joined by ";". Every reader in this class
        ' splits it the same way and visits the files in this order, so the first match wins
        ' wherever a reader stops early.
        Dim Names() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To Names.Length - 1
            ' MainConn itself is replaced on each pass, so after this method it refers to the last
            ' file. The readers only use it as a template for CreateProviderFrom.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Names(i))
            vchTB = SQLOperator.GetTables(CurrentMainConfig.MainConn, "")
            If Core.Common.CheckEmpty(vchTB) Then
                Continue For
            End If
            For j = 0 To vchTB.Rows.Count - 1
                stablename = vchTB.Rows(j)("TABLE_NAME")
                ' The empty Then branch turns this into an "if not" test: Like "*余额*" matches any
                ' name containing 余额. Quantity and foreign-currency balance sheets are dropped
                ' next because they have their own readers and layouts.
                If (stablename Like "*余额*") Then
                Else
                    Continue For
                End If
                If stablename.IndexOf("数量") > -1 OrElse stablename.IndexOf("外币") > -1 Then
                    Continue For
                End If
                '检查是否有余额数据
                CurrentMainConfig.MainConn.CommandText = "select Top 10 * from [" & stablename & "]"
                Dim bTb As DataTable = CurrentMainConfig.MainConn.GetDataTable
                If Core.Common.CheckEmpty(bTb) OrElse bTb.Rows.Count < 5 Then
                    Continue For
                End If
                '初始化账套信息
                sAcctName = ""
                Dim iY As Integer = 0
                Dim iP As Integer = 0
                ' Only rows 0 to 5 are scanned for title cells. The first cell containing 编制单位
                ' gives the company name, and only the full-width "编制单位：" prefix is stripped from
                ' it.
                For r = 0 To bTb.Rows.Count - 1
                    If r > 5 Then
                        Exit For
                    End If
                    For c = 0 To bTb.Columns.Count - 1
                        Dim sValue As String = Core.Common.FormatValue(bTb.Rows(r)(c), iDataFormat.iString)
                        '获取单位名称
                        If sAcctName = "" AndAlso sValue.IndexOf("编制单位") > -1 Then
                            sAcctName = sValue.Replace("编制单位：", "").Trim
                        End If
                        '获取年度期间
                        If iY = 0 AndAlso sValue.IndexOf("年") > -1 AndAlso sValue.IndexOf("期") > -1 Then
                            iY = CInt(Val(sValue.Substring(0, 4)))
                            If sValue.Substring(5, 2).Contains("期") Then
                                iP = CInt(Val(sValue.Substring(5, 1)))
                            Else
                                iP = CInt(Val(sValue.Substring(5, 2)))
                            End If
                        End If
                    Next
                Next
                ' A sheet without a company name never becomes an account set.
                If sAcctName = "" Then Continue For
                ' When no title cell gave a year, it is taken from the file name. In "科目余额表_2020",
                ' "余额表_" sits at index 2, the length test 10 >= 10 passes, and the four characters
                ' from index 6 give 2020. The period then stays 0, which GetPeriods turns into 1.
                If iY = 0 Then
                    Dim s As String = System.IO.Path.GetFileNameWithoutExtension(Names(i))
                    If s.IndexOf("余额表_") > -1 AndAlso s.Length >= s.IndexOf("余额表_") + 8 Then
                        iY = CInt(s.Substring(s.IndexOf("余额表_") + 4, 4))
                    End If
                End If
                If iY = 0 Then Continue For
                ' Sets are keyed by the company name directly followed by the year. Several
                ' monthly balance sheets of one company and year therefore collapse into one set,
                ' and the first sheet found supplies the start period.
                If accscode.Contains(sAcctName & iY) Then
                    Continue For
                Else
                    accscode.Add(sAcctName & iY)
                End If
                sAcct = New FinRowItem()
                ' StartPeriod and dichs are stored per set so GetPeriods can restore them for
                ' whichever set is processed. Every data list is created empty here, so later
                ' casts of ExpPara entries never meet a missing key.
                sAcct.ExpPara.Add("StartPeriod", iP)
                sAcct.ExpPara.Add("dichs", New Dictionary(Of String, Dictionary(Of String, String)))
                sAcct.Code = ""
                sAcct.Name = sAcctName
                sAcct.CompanyName = sAcctName

                sAcct.ExpPara.Add(VchList, New List(Of Vch))
                sAcct.ExpPara.Add(BalList, New List(Of Balance))
                sAcct.ExpPara.Add(FAList, New List(Of FA))
                sAcct.ExpPara.Add(TotalAccountCode, New List(Of String))
                sAcct.ExpPara.Add(AccountList, New List(Of Account))
                sAcct.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
                sAcct.ExpPara.Add(QtyBalList, New List(Of QtyBal))
                ' YearEnd is 1 here; CustomizeDataRow resets it to 0 when the set is processed.
                sAcct.YearEnd = 1
                sAcct.Year = iY
                scs.Add(sAcct)
            Next
        Next
        ' Reaching this point with no sets means no workbook held a usable balance sheet, so the
        ' read is refused rather than continuing with an empty list.
        If scs.Count = 0 Then Throw New Exception("读取账套信息失败，选择文件中未发现科目余额表或格式有误！")
        Return scs
    End Function

    ''' <summary>
    ''' Returns an empty name; each account set carries instead the company name taken from its
    ''' balance sheet.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Each account set covers exactly one year, the one found in GetAccounts.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        GetYears = New List(Of Integer)
        GetYears.Add(CurrentRowItem.Year)
    End Function

    ''' <summary>
    ''' Returns the periods from the set's start period through 12: StartPeriod 3 gives 3 to 12, and
    ''' StartPeriod 0 gives 1 to 12. It also points dichs at the selected set's project map. The
    ''' project codes collected by the readers in CustomizeDataRow land in that set's map only if
    ''' this has run for the set first.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        GetPeriods = New List(Of Integer)
        Me.startP = CType(CurrentRowItem.ExpPara("StartPeriod"), Integer)
        dichs = CurrentRowItem.ExpPara("dichs")
        If Me.startP = 0 Then Me.startP = 1
        For i = Me.startP To 12
            GetPeriods.Add(i)
        Next
    End Function

    ''' <summary>
    ''' Fills the selected set's lists. ReadAccount must come first, because balance, voucher and
    ''' foreign-currency rows look up their accounts through GetOutAccount, and several of them drop
    ''' rows whose account is unknown. ReadBal must precede ReadVch and ReadForeigncurrency, because
    ''' those consult TotalAccountCode to decide between adding a balance row and supplementing the
    ''' one from the balance sheet.
    ''' </summary>
    Protected Overrides Sub CustomizeDataRow(ByRef r As Std.FinRowItem)
        MyBase.CustomizeDataRow(r)
        r.YearEnd = 0
        ' The current month starts at 1, and AddVchRow raises it to the latest voucher month it
        ' reads.
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = r.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = r.Year
        '读取科目表
        Call Me.ReadAccount()
        Call Me.ReadBal()
        Call Me.ReadVch()
        Call Me.ReadForeigncurrency()
        Call Me.ReadFA()
        ' This check runs after all readers, so an empty account list still lets the other readers
        ' run before the set is rejected.
        If CType(Me.CurrentRowItem.ExpPara(AccountList), List(Of Account)).Count = 0 Then Throw New Exception("选择文件中未发现科目表或格式有误！")
    End Sub

    ''' <summary>
    ''' Loads the balance sheet of the selected company and year. A sheet must pass name and title
    ''' tests like those in GetAccounts and must match CurrentRowItem's company and year. The first
    ''' such sheet is read, and then the method returns. If that sheet lacks any required header,
    ''' the method also returns without trying further sheets.
    ''' </summary>
    Private Sub ReadBal()
        Dim Provider As DataProvider
        Dim tableList As System.Data.DataTable
        Dim dc As Dictionary(Of String, Integer)
        Dim gListDone As List(Of String) = New List(Of String)
        Dim scyName As String = ""
        Dim stablename As String = ""

        Dim Names() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To Names.Length - 1
            Provider = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Names(i))

            tableList = SQLOperator.GetTables(Provider, "")
            If Core.Common.CheckEmpty(tableList) Then Continue For

            '依次讀取科目數據
            For j = 0 To tableList.Rows.Count - 1
                stablename = tableList.Rows(j)("TABLE_NAME")
                If stablename Like "*余额*" Then
                Else
                    Continue For
                End If
                If stablename.IndexOf("数量") > -1 OrElse stablename.IndexOf("外币") > -1 Then
                    Continue For
                End If
                ' Unlike the sample in GetAccounts, all rows are fetched here, because the data
                ' rows follow the headers.
                Provider.CommandText = "select * from [" & stablename & "]"
                Dim bTb As DataTable = Provider.GetDataTable
                If Core.Common.CheckEmpty(bTb) OrElse bTb.Rows.Count < 4 Then
                    Continue For
                End If
                scyName = ""
                Dim iEndY As Integer = 0
                Dim iEndP As Integer = 0
                For r = 0 To bTb.Rows.Count - 1
                    If r > 5 Then
                        Exit For
                    End If
                    For c = 0 To bTb.Columns.Count - 1
                        Dim sValue As String = Core.Common.FormatValue(bTb.Rows(r)(c), iDataFormat.iString)
                        '获取单位名称
                        If scyName = "" AndAlso sValue.IndexOf("编制单位") > -1 Then
                            scyName = sValue.Replace("编制单位：", "").Trim
                        End If
                        '获取年度期间
                        If iEndY = 0 AndAlso sValue.IndexOf("年") > -1 AndAlso sValue.IndexOf("期") > -1 Then
                            iEndY = CInt(Val(sValue.Substring(0, 4)))
                            If sValue.Substring(5, 2).Contains("期") Then
                                iEndP = CInt(Val(sValue.Substring(5, 1)))
                            Else
                                iEndP = CInt(Val(sValue.Substring(5, 2)))
                            End If
                        End If
                    Next
                Next
                If scyName = "" Then Continue For
                If iEndY = 0 Then
                    Dim s As String = System.IO.Path.GetFileNameWithoutExtension(Names(i))
                    If s.IndexOf("余额表_") > -1 AndAlso s.Length >= s.IndexOf("余额表_") + 8 Then
                        ' Fallback year: the four characters after "余额表_" in the file name, as in
                        ' GetAccounts, so "余额表_2019年" gives 2019. CInt throws if those
                        ' characters are not digits.
                        iEndY = CInt(s.Substring(s.IndexOf("余额表_") + 4, 4))
                    End If
                End If
                If iEndY = 0 Then Continue For
                ' Only a sheet whose company and year equal the selected set's is used, and the
                ' period found on it tags every balance row.
                If scyName = Me.CurrentRowItem.CompanyName AndAlso iEndY = Me.CurrentRowItem.Year Then
                    '匹配到账期
                Else
                    Continue For
                End If
                '如果已经处理过的账期，跳过
                If gListDone.Contains(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & iEndP) Then
                    Continue For
                Else
                    gListDone.Add(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & iEndP)
                End If
                ' Column positions start at -1, meaning not found. The header search below fills
                ' them, and every key must be found before any row is loaded.
                dc = New Dictionary(Of String, Integer)
                '初始化科目列表中字段列的索引位置
                dc.Add("AcctCode", -1)
                dc.Add("AcctName", -1)
                dc.Add("QCSL", -1)
                dc.Add("B_D", -1)
                dc.Add("B_C", -1)
                dc.Add("D", -1)
                dc.Add("C", -1)
                dc.Add("E_D", -1)
                dc.Add("E_C", -1)
                dc.Add("Y_D", -1)       '本年累计借
                dc.Add("Y_C", -1)       '本年累计贷

                '在前10行中寻找属性名称
                For r = 2 To bTb.Rows.Count - 1
                    If r > 10 OrElse dc("E_C") <> -1 Then
                        '已查到列
                        Exit For
                    End If
                    For c = 0 To bTb.Columns.Count - 1
                        Dim sColName As String = Core.Common.FormatValue(bTb.Rows(r)(c), iDataFormat.iString).ToString.Trim
                        If sColName = "科目编码" AndAlso dc("AcctCode") = -1 Then dc("AcctCode") = c
                        If sColName = "科目名称" AndAlso dc("AcctName") = -1 Then dc("AcctName") = c
                        ' 期初余额 heads a block whose own column is read as the opening quantity,
                        ' with the debit and credit balances two and three columns to the right.
                        ' With 期初余额 in column 2, the quantity comes from column 2, debit from 4
                        ' and credit from 5. Activity blocks read debit at +1 and credit at +3;
                        ' the closing block reads +2 and +3.
                        If sColName = "期初余额" AndAlso dc("B_D") = -1 Then
                            dc("QCSL") = c
                            dc("B_D") = c + 2
                            dc("B_C") = c + 3
                        End If
                        If sColName = "本期发生额" AndAlso dc("D") = -1 Then
                            dc("D") = c + 1
                            dc("C") = c + 3
                        End If
                        If sColName = "期末余额" AndAlso dc("E_D") = -1 Then
                            dc("E_D") = c + 2
                            dc("E_C") = c + 3
                        End If
                        If sColName = "本年累计发生额" AndAlso dc("Y_D") = -1 Then
                            dc("Y_D") = c + 1
                            dc("Y_C") = c + 3
                        End If
                    Next
                Next
                ' Each group of columns is set together, yet every index is checked. A missing
                ' header ends the whole read, not just this sheet.
                If dc("AcctCode") = -1 Then Exit Sub
                If dc("AcctName") = -1 Then Exit Sub
                If dc("QCSL") = -1 Then Exit Sub
                If dc("B_D") = -1 Then Exit Sub
                If dc("B_C") = -1 Then Exit Sub
                If dc("D") = -1 Then Exit Sub
                If dc("C") = -1 Then Exit Sub
                If dc("E_D") = -1 Then Exit Sub
                If dc("E_C") = -1 Then Exit Sub
                If dc("Y_D") = -1 Then Exit Sub
                If dc("Y_C") = -1 Then Exit Sub

                ' Rows from index 2 are handed over, header rows included. AddBalRow drops those
                ' because their code cell is empty or reads 科目编码.
                For Index = 2 To bTb.Rows.Count - 1
                    AddBalRow(dc, iEndP, bTb.Rows(Index))
                Next
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' 添加科目余额
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Private Sub AddBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        ' Turns one balance-sheet row into a Balance and appends it to BalList. Codes joined by
        ' "_" carry project breakdowns. Take account 1122 named "Receivables" and a row coded
        ' "1122_C01_D02" named "Receivables_North_Sales": the row becomes code 1122, with slot 1
        ' holding C01/North under the account's first item type and slot 2 holding D02/Sales under
        ' its second. Each pair is registered in dichs.
        Dim vchA As Balance = New Balance
        ' Blank code or name cells and the repeated 科目编码 header row produce no balance.
        If Core.Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString) = "" Then
            Exit Sub
        ElseIf Core.Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString) = "科目编码" Then
            Exit Sub
        End If

        vchA.IntPeriod = iPeriod
        vchA.AcctCode = Core.Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString)
        vchA.AcctName = Core.Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString)
        vchA.B_D = Core.Common.FormatValue(dr(dictIndex("B_D")), iDataFormat.iDecimal)
        vchA.B_C = Core.Common.FormatValue(dr(dictIndex("B_C")), iDataFormat.iDecimal)
        vchA.D = Core.Common.FormatValue(dr(dictIndex("D")), iDataFormat.iDecimal)
        vchA.C = Core.Common.FormatValue(dr(dictIndex("C")), iDataFormat.iDecimal)
        vchA.E_D = Core.Common.FormatValue(dr(dictIndex("E_D")), iDataFormat.iDecimal)
        vchA.E_C = Core.Common.FormatValue(dr(dictIndex("E_C")), iDataFormat.iDecimal)

        ' This method treats the year-to-date columns as optional, so an unset index leaves Y_D or
        ' Y_C at 0.
        If dictIndex("Y_D") <> -1 Then
            vchA.Y_D = Core.Common.FormatValue(dr(dictIndex("Y_D")), iDataFormat.iDecimal)
        End If
        If dictIndex("Y_C") <> -1 Then
            vchA.Y_C = Core.Common.FormatValue(dr(dictIndex("Y_C")), iDataFormat.iDecimal)
        End If
        ' The opening-quantity column is read for every row. The quantity flags below stay off
        ' unless the account list marks the account as quantity-tracked.
        vchA.B_Num = Core.Common.FormatValue(dr(dictIndex("QCSL")), iDataFormat.iDecimal)

        vchA.FX_Acct_SFSLHS = 0                     '是否数量核算 0:否 1：是
        vchA.FX_Acct_SLHSDW = ""             '数量核算单位
        vchA.FX_BAL_SLLJDF = 0
        vchA.FX_BAL_SLLJJF = 0
        ' A project row needs its base account, the part before the first "_", in the account
        ' list; otherwise the row is dropped. Item names are whatever follows the account name
        ' plus "_" in the row name, split again on "_". So names(n-1) pairs with ids(n) only when
        ' neither the item names nor the codes contain an extra "_".
        If vchA.AcctCode.IndexOf("_") > -1 Then
            Dim Ac As Account = Me.GetOutAccount(vchA.AcctCode.Substring(0, vchA.AcctCode.IndexOf("_")))
            If Ac.AcctCode Is Nothing Then Exit Sub
            Dim stmp As String() = Strings.Split(vchA.AcctName, Ac.AcctName & "_")
            Dim sName As String = stmp(stmp.Length - 1)
            Dim names As String() = sName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            Dim ids As String() = vchA.AcctCode.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            ' Slot n takes its type from listcode(n-1), its code from ids(n) and its name from
            ' names(n-1). A code with more segments than the account has flagged types, or than
            ' the name has parts, makes the index throw.
            If ids.Length > 1 Then
                '添加项目列表，添加两个科目数据，一个母科目，一个子科目末级
                vchA.ProjTypeCode1 = Ac.listcode(0)
                vchA.ProjCode1 = ids(1)
                vchA.ProjName1 = names(0)
                If Not dichs.ContainsKey(Ac.listcode(0)) Then
                    dichs.Add(Ac.listcode(0), New Dictionary(Of String, String))
                End If
                If Not dichs(Ac.listcode(0)).ContainsKey(ids(1)) Then
                    dichs(Ac.listcode(0)).Add(ids(1), names(0))
                End If
            End If
            If ids.Length > 2 Then
                vchA.ProjTypeCode2 = Ac.listcode(1)
                vchA.ProjCode2 = ids(2)
                vchA.ProjName2 = names(1)
                If Not dichs.ContainsKey(Ac.listcode(1)) Then
                    dichs.Add(Ac.listcode(1), New Dictionary(Of String, String))
                End If
                If Not dichs(Ac.listcode(1)).ContainsKey(ids(2)) Then
                    dichs(Ac.listcode(1)).Add(ids(2), names(1))
                End If
            End If
            If ids.Length > 3 Then
                vchA.ProjTypeCode3 = Ac.listcode(2)
                vchA.ProjCode3 = ids(3)
                vchA.ProjName3 = names(2)
                If Not dichs.ContainsKey(Ac.listcode(2)) Then
                    dichs.Add(Ac.listcode(2), New Dictionary(Of String, String))
                End If
                If Not dichs(Ac.listcode(2)).ContainsKey(ids(3)) Then
                    dichs(Ac.listcode(2)).Add(ids(3), names(2))
                End If
            End If
            If ids.Length > 4 Then
                vchA.ProjTypeCode4 = Ac.listcode(3)
                vchA.ProjCode4 = ids(4)
                vchA.ProjName4 = names(3)
                If Not dichs.ContainsKey(Ac.listcode(3)) Then
                    dichs.Add(Ac.listcode(3), New Dictionary(Of String, String))
                End If
                If Not dichs(Ac.listcode(3)).ContainsKey(ids(4)) Then
                    dichs(Ac.listcode(3)).Add(ids(4), names(3))
                End If
            End If
            If ids.Length > 5 Then
                vchA.ProjTypeCode5 = Ac.listcode(4)
                vchA.ProjCode5 = ids(5)
                vchA.ProjName5 = names(4)
                If Not dichs.ContainsKey(Ac.listcode(4)) Then
                    dichs.Add(Ac.listcode(4), New Dictionary(Of String, String))
                End If
                If Not dichs(Ac.listcode(4)).ContainsKey(ids(5)) Then
                    dichs(Ac.listcode(4)).Add(ids(5), names(4))
                End If
            End If
            If ids.Length > 6 Then
                vchA.ProjTypeCode6 = Ac.listcode(5)
                vchA.ProjCode6 = ids(6)
                vchA.ProjName6 = names(5)
                If Not dichs.ContainsKey(Ac.listcode(5)) Then
                    dichs.Add(Ac.listcode(5), New Dictionary(Of String, String))
                End If
                If Not dichs(Ac.listcode(5)).ContainsKey(ids(6)) Then
                    dichs(Ac.listcode(5)).Add(ids(6), names(5))
                End If
            End If
            ' After the slots are filled, the row is stored under the base code with an empty
            ' name. GetOutBalance skips unnamed rows, so it never returns a project row.
            vchA.AcctCode = ids(0)
            vchA.AcctName = ""
            If Ac.isslhs Then
                vchA.B_Num = Core.Common.FormatValue(dr(dictIndex("QCSL")), iDataFormat.iDecimal)
                vchA.FX_Acct_SFSLHS = 1
                vchA.FX_Acct_SLHSDW = Ac.sldw
            End If
        Else
            ' Plain rows always take the account's quantity unit, even when the account is not
            ' quantity-tracked. A name containing "_" is replaced by the account-list name. An
            ' unknown code yields an empty Account, and the row is still kept.
            Dim Ac As Account = Me.GetOutAccount(vchA.AcctCode)
            vchA.FX_Acct_SLHSDW = Ac.sldw
            If vchA.AcctName.Contains("_") Then vchA.AcctName = Ac.AcctName
            If Ac.isslhs Then
                vchA.B_Num = Core.Common.FormatValue(dr(dictIndex("QCSL")), iDataFormat.iDecimal)
                vchA.FX_Acct_SFSLHS = 1
                vchA.FX_BAL_SLLJDF = 0
                vchA.FX_BAL_SLLJJF = 0
            End If
        End If
        vchA.FX_Acct_WBBZ = ""
        ' The sheet's year-to-date totals include this period, so the activity before it is the
        ' difference. Y_D 1200 with D 200 gives FX_BAL_LJJF 1000, and the credit side works the
        ' same way.
        If dictIndex("Y_D") <> -1 Then
            vchA.FX_BAL_LJJF = vchA.Y_D - vchA.D
        Else
            vchA.FX_BAL_LJJF = 0
        End If
        If dictIndex("Y_C") <> -1 Then
            vchA.FX_BAL_LJDF = vchA.Y_C - vchA.C
        Else
            vchA.FX_BAL_LJDF = 0
        End If

        vchA.FX_BAL_YBQC = 0
        vchA.FX_BAL_WBLJJF = 0
        vchA.FX_BAL_WBLJDF = 0
        ' Only the base code is recorded, and only once, so a later voucher or foreign-currency
        ' row for this account finds it and does not create a second balance row.
        If Not CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(vchA.AcctCode) Then
            CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(vchA.AcctCode)
        End If

        CType(Me.CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(vchA)

    End Sub
#Region "读取科目"
    ''' <summary>
    ''' Loads the selected company's account list from the first qualifying sheet. A sheet qualifies
    ''' when its name contains 科目列表, it has at least four rows, the cell above its 科目编码 header
    ''' carries the company name, and all required headers are present. Unlike ReadBal, a sheet
    ''' failing the header or company test only moves the search on to the next sheet.
    ''' </summary>
    Private Sub ReadAccount()
        Dim Provider As DataProvider
        Dim dc As New Dictionary(Of String, Integer)
        Dim tableList As System.Data.DataTable
        Dim sName As String
        Dim ptCode As String = ""

        Dim Names() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To Names.Length - 1
            Provider = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Names(i))

            tableList = SQLOperator.GetTables(Provider, "")
            If Core.Common.CheckEmpty(tableList) Then Continue For

            '依次讀取科目數據
            For j = 0 To tableList.Rows.Count - 1
                sName = tableList.Rows(j)("TABLE_NAME")
                If sName Like "*科目列表*" Then
                Else
                    Continue For
                End If
                Provider.CommandText = "select * from [" & sName & "]"
                Dim aTab As DataTable = Provider.GetDataTable
                If Core.Common.CheckEmpty(aTab) OrElse aTab.Rows.Count < 4 Then
                    Continue For
                End If
                dc = New Dictionary(Of String, Integer)

                '初始化科目列表中字段列的索引位置
                dc.Add("AcctCode", -1)
                dc.Add("AcctName", -1)
                dc.Add("AcctDC", -1)
                dc.Add("AcctLB", -1)
                dc.Add("isslhs", -1)
                dc.Add("KH", -1)
                dc.Add("GYS", -1)
                dc.Add("ZY", -1)
                dc.Add("BM", -1)
                dc.Add("XM", -1)
                dc.Add("CH", -1)
                dc.Add("ZDY", -1)
                dc.Add("WB", -1)
                dc.Add("SLDW", -1)

                '在前10行中寻找属性名称
                For Index = 0 To aTab.Rows.Count - 1
                    If Index > 10 OrElse dc("AcctDC") <> -1 Then
                        Exit For
                    End If

                    For c = 0 To aTab.Columns.Count - 1
                        Dim sColName As String = Core.Common.FormatValue(aTab.Rows(Index)(c), iDataFormat.iString).ToString.Trim
                        ' The cell directly above the 科目编码 header is kept as ptCode. It must
                        ' contain CurrentRowItem.CompanyName for the sheet to count as this
                        ' company's account list.
                        If sColName = "科目编码" AndAlso dc("AcctCode") = -1 Then
                            If Index > 0 Then
                                ptCode = Core.Common.FormatValue(aTab.Rows(Index - 1)(c), iDataFormat.iString).ToString.Trim
                            End If
                            dc("AcctCode") = c
                        End If
                        If sColName = "科目名称" AndAlso dc("AcctName") = -1 Then dc("AcctName") = c
                        If sColName = "科目方向" AndAlso dc("AcctDC") = -1 Then dc("AcctDC") = c
                        If sColName = "科目类型" AndAlso dc("AcctLB") = -1 Then dc("AcctLB") = c
                        If sColName = "客户核算" AndAlso dc("KH") = -1 Then dc("KH") = c
                        If sColName = "供应商核算" AndAlso dc("GYS") = -1 Then dc("GYS") = c
                        If sColName = "职员核算" AndAlso dc("ZY") = -1 Then dc("ZY") = c
                        If sColName = "部门核算" AndAlso dc("BM") = -1 Then dc("BM") = c
                        If sColName = "项目核算" AndAlso dc("XM") = -1 Then dc("XM") = c
                        If sColName = "存货核算" AndAlso dc("CH") = -1 Then dc("CH") = c
                        If sColName = "自定义类型名称" AndAlso dc("ZDY") = -1 Then dc("ZDY") = c

                        If sColName = "外币币种" AndAlso dc("WB") = -1 Then dc("WB") = c
                        If sColName = "计量单位" AndAlso dc("SLDW") = -1 Then dc("SLDW") = c
                        If sColName = "是否数量核算" AndAlso dc("isslhs") = -1 Then dc("isslhs") = c

                    Next
                Next

                If Not ptCode.Contains(CurrentRowItem.CompanyName) Then
                    '該表格數據不是本單位數據
                    Continue For
                End If

                ' Code, name, direction, category, the quantity flag and the unit columns are
                ' required. The currency and customer-flag columns are optional and checked in
                ' AddAccountRow.
                If dc("AcctCode") = -1 Then Continue For
                If dc("AcctName") = -1 Then Continue For
                If dc("AcctDC") = -1 Then Continue For
                If dc("AcctLB") = -1 Then Continue For
                If dc("isslhs") = -1 Then Continue For
                If dc("SLDW") = -1 Then Continue For
                ' Every row from index 0 is passed on, so title and header rows are filtered out
                ' in AddAccountRow.
                For Index = 0 To aTab.Rows.Count - 1
                    AddAccountRow(dc, aTab.Rows(Index))
                Next
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' 添加科目
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Private Sub AddAccountRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow)
        ' Turns one account-list row into an Account and appends it to AccountList. It registers
        ' an empty dichs map for each item type the row flags, so that type exists even before any
        ' project code for it is found.
        Dim accA As Account = New Account
        ' Any code cell containing 编码 is treated as a header row, and blank code or name cells
        ' skip the row.
        If Core.Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString) = "" Then
            Exit Sub
        ElseIf Core.Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString).ToString.IndexOf("编码") > -1 Then
            Exit Sub
        End If

        accA.AcctCode = Core.Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString)        '科目编码
        accA.AcctName = Core.Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString)        '科目名称
        accA.AcctDC = Core.Common.FormatValue(dr(dictIndex("AcctDC")), iDataFormat.iString)      '科目方向
        accA.AcctLB = Core.Common.FormatValue(dr(dictIndex("AcctLB")), iDataFormat.iString)        '科目类别
        If dictIndex("WB") <> -1 Then accA.wb = Core.Common.FormatValue(dr(dictIndex("WB")), iDataFormat.iString) Else accA.wb = ""
        accA.sldw = Core.Common.FormatValue(dr(dictIndex("SLDW")), iDataFormat.iString)
        ' Only the exact text 是 marks the account as quantity-tracked. Anything else, blank
        ' included, counts as no.
        If Core.Common.FormatValue(dr(dictIndex("isslhs")), iDataFormat.iString) = "是" Then
            accA.isslhs = True
        Else
            accA.isslhs = False
        End If
        accA.listcode = New List(Of String)
        ' The seven item flag columns must be contiguous and start at the 客户核算 column, in the
        ' order KH, GYS, ZY, BM, XM, CH, ZDY. The separately found indexes for GYS to ZDY are not
        ' used here. listcode keeps the flagged types in that order, and project slot n in
        ' AddBalRow and AddVchRow maps to listcode(n-1), so this order decides which type each
        ' slot belongs to. A sheet without 客户核算 gives the account no types.
        For Index = 0 To 6 Step 1
            If dictIndex("KH") = -1 Then Exit For
            If Core.Common.FormatValue(dr(dictIndex("KH") + Index), iDataFormat.iString) = "是" Then
                Select Case Index
                    Case 0
                        If Not accA.listcode.Contains("KH") Then
                            accA.listcode.Add("KH")
                            If Not dichs.ContainsKey("KH") Then dichs.Add("KH", New Dictionary(Of String, String))
                        End If
                    Case 1
                        If Not accA.listcode.Contains("GYS") Then
                            accA.listcode.Add("GYS")
                            If Not dichs.ContainsKey("GYS") Then dichs.Add("GYS", New Dictionary(Of String, String))
                        End If
                    Case 2
                        If Not accA.listcode.Contains("ZY") Then
                            accA.listcode.Add("ZY")
                            If Not dichs.ContainsKey("ZY") Then dichs.Add("ZY", New Dictionary(Of String, String))
                        End If
                    Case 3
                        If Not accA.listcode.Contains("BM") Then
                            accA.listcode.Add("BM")
                            If Not dichs.ContainsKey("BM") Then dichs.Add("BM", New Dictionary(Of String, String))
                        End If
                    Case 4
                        If Not accA.listcode.Contains("XM") Then
                            accA.listcode.Add("XM")
                            If Not dichs.ContainsKey("XM") Then dichs.Add("XM", New Dictionary(Of String, String))
                        End If
                    Case 5
                        If Not accA.listcode.Contains("CH") Then
                            accA.listcode.Add("CH")
                            If Not dichs.ContainsKey("CH") Then dichs.Add("CH", New Dictionary(Of String, String))
                        End If
                    Case 6
                        If Not accA.listcode.Contains("ZDY") Then
                            accA.listcode.Add("ZDY")
                            If Not dichs.ContainsKey("ZDY") Then dichs.Add("ZDY", New Dictionary(Of String, String))
                        End If
                End Select
            End If
        Next
        '赋值到账户列表结构中
        CType(Me.CurrentRowItem.ExpPara(AccountList), List(Of Account)).Add(accA)
    End Sub
#End Region

#Region "读取外币和汇率"

    ''' <summary>
    ''' Loads foreign-currency balances for the selected company and year. Only files whose name
    ''' contains 外币余额表 are opened, but every sheet in them is tried. Like ReadBal, it reads the
    ''' first sheet matching the company and year and then returns, and it also returns when that
    ''' sheet lacks a required header. Running after ReadBal lets rows for already balanced accounts
    ''' supplement those rows instead of duplicating them.
    ''' </summary>
    Private Sub ReadForeigncurrency()
        Dim Provider As DataProvider
        Dim dc As Dictionary(Of String, Integer)
        Dim tableList As System.Data.DataTable
        Dim gListDone As List(Of String) = New List(Of String)
        Dim scyName As String = ""
        Dim stablename As String = ""

        Dim Names() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To Names.Length - 1
            Dim name As String = System.IO.Path.GetFileNameWithoutExtension(Names(i))
            If name.IndexOf("外币余额表") = -1 Then
                Continue For
            End If
            Provider = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Names(i))

            tableList = SQLOperator.GetTables(Provider, "")
            If Core.Common.CheckEmpty(tableList) Then Continue For

            '依次讀取科目數據
            For j = 0 To tableList.Rows.Count - 1
                stablename = tableList.Rows(j)("TABLE_NAME")
                Provider.CommandText = "select * from [" & stablename & "]"
                Dim vchTB As DataTable = Provider.GetDataTable
                If Core.Common.CheckEmpty(vchTB) OrElse vchTB.Rows.Count < 4 Then
                    Continue For
                End If
                scyName = ""
                Dim iEndY As Integer = 0
                Dim iEndP As Integer = 0
                For r = 0 To vchTB.Rows.Count - 1
                    If r > 5 Then
                        Exit For
                    End If
                    For c = 0 To vchTB.Columns.Count - 1
                        Dim sValue As String = Core.Common.FormatValue(vchTB.Rows(r)(c), iDataFormat.iString)
                        '获取单位名称
                        If scyName = "" AndAlso sValue.IndexOf("编制单位") > -1 Then
                            scyName = sValue.Replace("编制单位：", "").Trim
                        End If
                        '获取年度期间
                        If iEndY = 0 AndAlso sValue.IndexOf("年") > -1 AndAlso sValue.IndexOf("月") > -1 Then
                            iEndY = CInt(Val(sValue.Substring(0, 4)))
                            iEndP = CInt(Val(sValue.Substring(5, 2)))
                        End If
                    Next
                Next
                If scyName = "" Then Continue For
                ' File-name fallback: the year is the four characters after "外币余额表_", so
                ' "外币余额表_2021" gives 2021. The length test guarantees those four characters exist.
                If iEndY = 0 Then
                    Dim s As String = System.IO.Path.GetFileNameWithoutExtension(Names(i))
                    If s.IndexOf("外币余额表_") > -1 AndAlso s.Length >= s.IndexOf("外币余额表_") + 10 Then
                        iEndY = CInt(s.Substring(s.IndexOf("外币余额表_") + 6, 4))
                    End If
                End If
                If iEndY = 0 Then Continue For
                If scyName = Me.CurrentRowItem.CompanyName AndAlso iEndY = Me.CurrentRowItem.Year Then
                    '匹配到账期
                Else
                    Continue For
                End If
                '如果已经处理过的账期，跳过
                If gListDone.Contains(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & iEndP) Then
                    Continue For
                Else
                    gListDone.Add(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & iEndP)
                End If
                dc = New Dictionary(Of String, Integer)
                '初始化科目列表中字段列的索引位置
                dc.Add("KMDM", -1)
                dc.Add("KMMC", -1)
                dc.Add("BZ", -1)
                dc.Add("QCJFYB", -1)
                dc.Add("BQJFYB", -1)        '本期发生额
                dc.Add("BNJFYBLJ", -1)       '本年累计发生额
                dc.Add("QMJFYB", -1)
                '在前10行中寻找属性名称
                For r = 2 To vchTB.Rows.Count - 1
                    If r > 10 OrElse dc("QMJFYB") <> -1 Then
                        '已查到列
                        Exit For
                    End If
                    For c = 0 To vchTB.Columns.Count - 1
                        Dim sColName As String = Core.Common.FormatValue(vchTB.Rows(r)(c), iDataFormat.iString).ToString.Trim
                        If sColName = "科目编号" AndAlso dc("KMDM") = -1 Then dc("KMDM") = c
                        If sColName = "科目名称" AndAlso dc("KMMC") = -1 Then dc("KMMC") = c
                        If sColName = "币种" AndAlso dc("BZ") = -1 Then dc("BZ") = c
                        If sColName = "期初余额" AndAlso dc("QCJFYB") = -1 Then dc("QCJFYB") = c
                        If sColName = "本期发生额" AndAlso dc("BQJFYB") = -1 Then dc("BQJFYB") = c
                        If sColName = "期末余额" AndAlso dc("QMJFYB") = -1 Then dc("QMJFYB") = c
                        If sColName = "本年累计发生额" AndAlso dc("BNJFYBLJ") = -1 Then
                            dc("BNJFYBLJ") = c
                        End If
                    Next
                Next
                ' All seven headers are required, 本年累计发生额 included, and a missing one ends the
                ' method without trying other sheets.
                If dc("KMDM") = -1 Then Exit Sub
                If dc("KMMC") = -1 Then Exit Sub
                If dc("BZ") = -1 Then Exit Sub
                If dc("QCJFYB") = -1 Then Exit Sub
                If dc("BQJFYB") = -1 Then Exit Sub
                If dc("BNJFYBLJ") = -1 Then Exit Sub
                If dc("QMJFYB") = -1 Then Exit Sub
                For Index = 2 To vchTB.Rows.Count - 1
                    AddReadForeigncurrencyRow(dc, iEndP, vchTB.Rows(Index))
                Next
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' 添加外币数据
    ''' </summary>
    ''' <param name="iPeriod"></param>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Private Sub AddReadForeigncurrencyRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        ' Turns one foreign-currency row into a Foreigncurrency and appends it to
        ' ForeigncurrencyList. It then either creates a balance row for the account or adds the
        ' foreign fields to the existing one. A row whose account is unknown, or has no currency
        ' in the account list, is dropped before either happens.
        Dim item As Foreigncurrency = New Foreigncurrency '初始化一个外币结构变量
        Dim balA As Balance = New Balance
        If Core.Common.FormatValue(dr(dictIndex("KMDM")), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr(dictIndex("KMMC")), iDataFormat.iString) = "" Then
            Exit Sub
        ElseIf Core.Common.FormatValue(dr(dictIndex("KMDM")), iDataFormat.iString) = "科目编码" Then
            Exit Sub
        End If

        item.IntPeriod = iPeriod
        item.KMDM = Core.Common.FormatValue(dr(dictIndex("KMDM")), iDataFormat.iString)
        ' An unknown code gives an empty Account whose wb is Nothing. VB's = treats Nothing as
        ' equal to "", so unknown accounts are dropped here as well.
        Dim ac As Account = GetOutAccount(item.KMDM)
        If ac.wb = "" Then
            Exit Sub
        End If
        item.KMMC = Core.Common.FormatValue(dr(dictIndex("KMMC")), iDataFormat.iString)
        item.BZ = Core.Common.FormatValue(dr(dictIndex("BZ")), iDataFormat.iString)
        ' Opening and closing blocks read original debit at +2, local debit at +3, original credit
        ' at +4 and local credit at +5 from their header column. Activity and year-to-date blocks
        ' use +1, +2, +4 and +5. With 期初余额 in column 3, the opening values come from columns 5 to
        ' 8.
        item.QCJFYB = Core.Common.FormatValue(dr(dictIndex("QCJFYB") + 2), iDataFormat.iDecimal)
        item.QCJFBWB = Core.Common.FormatValue(dr(dictIndex("QCJFYB") + 3), iDataFormat.iDecimal)
        item.QCDFYB = Core.Common.FormatValue(dr(dictIndex("QCJFYB") + 4), iDataFormat.iDecimal)
        item.QCDFBWB = Core.Common.FormatValue(dr(dictIndex("QCJFYB") + 5), iDataFormat.iDecimal)
        item.BQJFYB = Core.Common.FormatValue(dr(dictIndex("BQJFYB") + 1), iDataFormat.iDecimal)
        item.BQJFBWB = Core.Common.FormatValue(dr(dictIndex("BQJFYB") + 2), iDataFormat.iDecimal)
        item.BQDFYB = Core.Common.FormatValue(dr(dictIndex("BQJFYB") + 4), iDataFormat.iDecimal)
        item.BQDFBWB = Core.Common.FormatValue(dr(dictIndex("BQJFYB") + 5), iDataFormat.iDecimal)
        If Not dictIndex("BNJFYBLJ") = -1 Then
            item.BNJFYBLJ = Core.Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 1), iDataFormat.iDecimal)
            item.BNJFBWBLJ = Core.Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 2), iDataFormat.iDecimal)
            item.BNDFYBLJ = Core.Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 4), iDataFormat.iDecimal)
            item.BNDFBNWLJ = Core.Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 5), iDataFormat.iDecimal)
        End If
        item.QMJFYB = Core.Common.FormatValue(dr(dictIndex("QMJFYB") + 2), iDataFormat.iDecimal)
        item.QMJFBWB = Core.Common.FormatValue(dr(dictIndex("QMJFYB") + 3), iDataFormat.iDecimal)
        item.QMDFYB = Core.Common.FormatValue(dr(dictIndex("QMJFYB") + 4), iDataFormat.iDecimal)
        item.QMDFBWB = Core.Common.FormatValue(dr(dictIndex("QMJFYB") + 5), iDataFormat.iDecimal)
        ' An account with no balance-sheet row gets a new Balance marked iWB, with period 0. Its
        ' opening local amounts come from the 本位币 columns and its opening foreign amounts from the
        ' 原币 columns, while its closing and period amounts stay 0.
        If Not CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(item.KMDM) Then
            'add new account
            balA = New Balance(AcctFrom.iWB)
            balA.IntPeriod = 0
            balA.AcctCode = item.KMDM
            balA.AcctName = item.KMMC
            balA.B_D = item.QCJFBWB
            balA.B_C = item.QCDFBWB
            balA.D = 0
            balA.C = 0
            balA.E_D = 0 '期末余额借方（本币）
            balA.E_C = 0
            balA.B_Num = 0
            balA.B_WB_D = item.QCJFYB
            balA.B_WB_C = item.QCDFYB
            balA.FX_Acct_SFQMTH = 0
            balA.FX_Acct_SFSLHS = 0
            balA.FX_Acct_SLHSDW = ""
            balA.FX_Acct_WBBZ = item.BZ
            If Not dictIndex("BNJFYBLJ") = -1 Then
                ' Year-to-date before this period is the year total minus this period's activity.
                ' A local debit year total of 5000 with a period debit of 800 gives 4200.
                balA.FX_BAL_LJJF = item.BNJFBWBLJ - item.BQJFBWB
                balA.FX_BAL_LJDF = item.BNDFBNWLJ - item.BQDFBWB
                balA.FX_BAL_WBLJJF = item.BNJFYBLJ - item.BQJFYB
                balA.FX_BAL_WBLJDF = item.BNDFYBLJ - item.BQDFYB
            Else
                balA.FX_BAL_LJJF = 0
                balA.FX_BAL_LJDF = 0
                balA.FX_BAL_WBLJJF = 0
                balA.FX_BAL_WBLJDF = 0
            End If
            ' The foreign opening amount is the credit figure when it is positive, and the debit
            ' figure otherwise.
            balA.FX_BAL_YBQC = IIf(item.QCDFYB > 0, item.QCDFYB, item.QCJFYB)


            balA.FX_BAL_SLLJDF = 0
            balA.FX_BAL_SLLJJF = 0

            balA.ProjCode1 = ""
            balA.ProjName1 = ""
            balA.ProjCode2 = ""
            balA.ProjName2 = ""
            balA.ProjCode3 = ""
            balA.ProjName3 = ""
            balA.ProjCode4 = ""
            balA.ProjName4 = ""
            balA.ProjCode5 = ""
            balA.ProjName5 = ""
            balA.ProjCode6 = ""
            balA.ProjName6 = ""
            CType(Me.CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(balA)
            CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(balA.AcctCode)
        Else
            ' Otherwise the first balance row carrying this code is found. balA starts as an empty
            ' Balance whose code is Nothing, which compares equal to "", so nothing changes when
            ' no row matches.
            Dim ls As List(Of Balance) = CType(Me.CurrentRowItem.ExpPara(BalList), List(Of Balance))
            Dim index As Integer
            For index = 0 To ls.Count - 1
                Dim ba As Balance = ls(index)
                If ba.AcctCode = item.KMDM Then
                    balA = ls(index)
                    Exit For
                End If
            Next
            '存在则此处为补充科目的外币属性
            If Not balA.AcctCode = "" Then
                balA.B_WB_D = item.QCJFYB
                balA.B_WB_C = item.QCDFYB
                balA.FX_Acct_WBBZ = item.BZ
                If Not dictIndex("BNJFYBLJ") = -1 Then
                    balA.FX_BAL_WBLJJF = item.BNJFYBLJ - item.BQJFYB
                    balA.FX_BAL_WBLJDF = item.BNDFYBLJ - item.BQDFYB
                Else
                    balA.FX_BAL_WBLJJF = 0
                    balA.FX_BAL_WBLJDF = 0
                End If
                ' Balance is a structure, so balA is a copy, and writing it back into the list is
                ' what makes the changes stick. Only the foreign-currency fields of that first row
                ' change; the local amounts from the balance sheet remain.
                ls(index) = balA
                Me.CurrentRowItem.ExpPara(BalList) = ls
            End If
        End If
        ' Every row that passed the account check is recorded here, whichever branch handled its
        ' balance.
        CType(Me.CurrentRowItem.ExpPara(ForeigncurrencyList), List(Of Foreigncurrency)).Add(item)
    End Sub


#End Region

#Region "读取数量余额"
    ''' <summary>
    ''' Loads quantity balances for the selected company and year from files whose name contains
    ''' 数量金额总账. It follows the same company, year and first-sheet rules as ReadForeigncurrency.
    ''' Headers are searched from row 1, only the year-to-date columns are optional, and rows from
    ''' index 3 are loaded.
    ''' </summary>
    Private Sub ReadQtyBall()
        Dim Provider As DataProvider
        Dim dc As Dictionary(Of String, Integer)
        Dim tableList As System.Data.DataTable
        Dim gListDone As List(Of String) = New List(Of String)
        Dim scyName As String = ""
        Dim stablename As String = ""

        Dim Names() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To Names.Length - 1
            Dim name As String = System.IO.Path.GetFileNameWithoutExtension(Names(i))
            If name.IndexOf("数量金额总账") = -1 Then
                Continue For
            End If
            Provider = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Names(i))

            tableList = SQLOperator.GetTables(Provider, "")
            If Core.Common.CheckEmpty(tableList) Then Continue For

            '依次讀取科目數據
            For j = 0 To tableList.Rows.Count - 1
                stablename = tableList.Rows(j)("TABLE_NAME")
                Provider.CommandText = "select * from [" & stablename & "]"
                Dim vchTB As DataTable = Provider.GetDataTable
                If Core.Common.CheckEmpty(vchTB) OrElse vchTB.Rows.Count < 4 Then
                    Continue For
                End If
                scyName = ""
                Dim iEndY As Integer = 0
                Dim iEndP As Integer = 0
                For r = 0 To vchTB.Rows.Count - 1
                    If r > 5 Then
                        Exit For
                    End If
                    For c = 0 To vchTB.Columns.Count - 1
                        Dim sValue As String = Core.Common.FormatValue(vchTB.Rows(r)(c), iDataFormat.iString)
                        '获取单位名称
                        If scyName = "" AndAlso sValue.IndexOf("编制单位") > -1 Then
                            scyName = sValue.Replace("编制单位：", "").Trim
                        End If
                        '获取年度期间
                        If iEndY = 0 AndAlso sValue.IndexOf("年") > -1 AndAlso sValue.IndexOf("月") > -1 Then
                            iEndY = CInt(Val(sValue.Substring(0, 4)))
                            iEndP = CInt(Val(sValue.Substring(5, 2)))
                        End If
                    Next
                Next
                If scyName = "" Then Continue For
                ' File-name fallback: the year must be the first four characters of the file name,
                ' as in a name starting with 2022. The name must also contain 数量金额总账_ and be
                ' longer than 13 characters.
                If iEndY = 0 Then
                    Dim s As String = System.IO.Path.GetFileNameWithoutExtension(Names(i))
                    If s.IndexOf("数量金额总账_") > -1 AndAlso s.Length > 13 Then
                        iEndY = CInt(s.Substring(0, 4))
                    End If
                End If
                If iEndY = 0 Then Continue For
                If scyName = Me.CurrentRowItem.CompanyName AndAlso iEndY = Me.CurrentRowItem.Year Then
                    '匹配到账期
                Else
                    Continue For
                End If
                '如果已经处理过的账期，跳过
                If gListDone.Contains(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & iEndP) Then
                    Continue For
                Else
                    gListDone.Add(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & iEndP)
                End If
                dc = New Dictionary(Of String, Integer)
                '初始化科目列表中字段列的索引位置
                dc.Add("KMDM", -1)
                dc.Add("KMMC", -1)
                dc.Add("JLDW", -1)
                dc.Add("QCSL", -1)
                dc.Add("BQJF", -1)
                dc.Add("BQDF", -1)
                dc.Add("QMSL", -1)
                dc.Add("BNLJJF", -1)        '本年累计借
                dc.Add("BNLJDF", -1)       '本年累计贷
                '在前10行中寻找属性名称
                For r = 1 To vchTB.Rows.Count - 1
                    If r > 10 OrElse dc("QMSL") <> -1 Then
                        '已查到列
                        Exit For
                    End If
                    For c = 0 To vchTB.Columns.Count - 1
                        Dim sColName As String = Core.Common.FormatValue(vchTB.Rows(r)(c), iDataFormat.iString).ToString.Trim
                        If sColName = "科目编号" AndAlso dc("KMDM") = -1 Then dc("KMDM") = c
                        If sColName = "科目名称" AndAlso dc("KMMC") = -1 Then dc("KMMC") = c
                        If sColName = "单位" AndAlso dc("JLDW") = -1 Then dc("JLDW") = c
                        If sColName = "期初余额" AndAlso dc("QCSL") = -1 Then dc("QCSL") = c
                        If sColName = "本期借方" AndAlso dc("BQJF") = -1 Then dc("BQJF") = c
                        If sColName = "本期贷方" AndAlso dc("BQDF") = -1 Then dc("BQDF") = c
                        If sColName = "期末余额" AndAlso dc("QMSL") = -1 Then dc("QMSL") = c
                        If sColName.IndexOf("本年累计借方") > -1 AndAlso dc("BNLJJF") = -1 Then
                            dc("BNLJJF") = c
                        End If
                        If sColName.IndexOf("本年累计贷方") > -1 AndAlso dc("BNLJDF") = -1 Then
                            dc("BNLJDF") = c
                        End If
                    Next
                Next
                If dc("KMDM") = -1 Then Exit Sub
                If dc("KMMC") = -1 Then Exit Sub
                If dc("JLDW") = -1 Then Exit Sub
                If dc("QCSL") = -1 Then Exit Sub
                If dc("BQJF") = -1 Then Exit Sub
                If dc("BQDF") = -1 Then Exit Sub
                If dc("QMSL") = -1 Then Exit Sub
                For Index = 3 To vchTB.Rows.Count - 1
                    AddReadQtyBallRow(dc, iEndP, vchTB.Rows(Index))
                Next
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' 添加数量余额数据
    ''' </summary>
    ''' <param name="iPeriod"></param>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Private Sub AddReadQtyBallRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        ' Turns one quantity row into a QtyBal, then either creates a quantity-tracked balance row
        ' or adds quantity fields to the existing one. Rows whose code contains "_" are skipped,
        ' so project breakdown rows contribute nothing here.
        Dim item As QtyBal = New QtyBal '初始化一个数量余额结构变量
        Dim balA As Balance = New Balance
        If Core.Common.FormatValue(dr(dictIndex("KMDM")), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr(dictIndex("KMMC")), iDataFormat.iString) = "" Then
            Exit Sub
        ElseIf Core.Common.FormatValue(dr(dictIndex("KMDM")), iDataFormat.iString) = "科目编号" Then
            Exit Sub
        End If
        If Core.Common.FormatValue(dr(dictIndex("KMDM")), iDataFormat.iString).ToString.Contains("_") Then
            Exit Sub
        End If

        item.IntPeriod = iPeriod
        item.KMDM = Core.Common.FormatValue(dr(dictIndex("KMDM")), iDataFormat.iString)
        item.KMMC = Core.Common.FormatValue(dr(dictIndex("KMMC")), iDataFormat.iString)
        item.JLDW = Core.Common.FormatValue(dr(dictIndex("JLDW")), iDataFormat.iString)

        ' The opening block is four columns wide: the header column holds the direction text (平, 借
        ' or 贷), followed by quantity, unit price and amount. The amount goes to the debit side
        ' for 借 and the credit side for 贷, and to neither side for 平 or any other text.
        item.QCSL = Core.Common.FormatValue(dr(dictIndex("QCSL") + 1), iDataFormat.iDecimal)
        item.QCDJ = Core.Common.FormatValue(dr(dictIndex("QCSL") + 2), iDataFormat.iDecimal)
        item.QCJF = 0
        item.QCDF = 0
        Dim sQCSL As Object = Core.Common.FormatValue(dr(dictIndex("QCSL")), iDataFormat.iString)
        If sQCSL = "平" Then
        ElseIf sQCSL = "借" Then
            item.QCJF = Core.Common.FormatValue(dr(dictIndex("QCSL") + 3), iDataFormat.iDecimal)
            item.QCDF = 0
        ElseIf sQCSL = "贷" Then
            item.QCJF = 0
            item.QCDF = Core.Common.FormatValue(dr(dictIndex("QCSL") + 3), iDataFormat.iDecimal)
        End If

        ' Period and year-to-date blocks read the quantity in the header column itself and the
        ' amount two columns to the right.
        item.BQRKSL = Core.Common.FormatValue(dr(dictIndex("BQJF")), iDataFormat.iDecimal)
        item.BQRKJE = Core.Common.FormatValue(dr(dictIndex("BQJF") + 2), iDataFormat.iDecimal)
        item.BQCKSL = Core.Common.FormatValue(dr(dictIndex("BQDF")), iDataFormat.iDecimal)
        item.BQCKJE = Core.Common.FormatValue(dr(dictIndex("BQDF") + 2), iDataFormat.iDecimal)

        If Not dictIndex("BNLJJF") = -1 Then
            item.BNRKSL = Core.Common.FormatValue(dr(dictIndex("BNLJJF")), iDataFormat.iDecimal)
            item.BNRKJE = Core.Common.FormatValue(dr(dictIndex("BNLJJF") + 2), iDataFormat.iDecimal)
        End If
        If Not dictIndex("BNLJDF") = -1 Then
            item.BNCKSL = Core.Common.FormatValue(dr(dictIndex("BNLJDF")), iDataFormat.iDecimal)
            item.BNCKJE = Core.Common.FormatValue(dr(dictIndex("BNLJDF") + 2), iDataFormat.iDecimal)
        End If

        item.QMSL = Core.Common.FormatValue(dr(dictIndex("QMSL") + 1), iDataFormat.iDecimal)
        item.QMDJ = Core.Common.FormatValue(dr(dictIndex("QMSL") + 2), iDataFormat.iDecimal)
        item.QMJF = 0
        item.QMDF = 0
        Dim sQMSL As Object = Core.Common.FormatValue(dr(dictIndex("QMSL")), iDataFormat.iString)
        If sQMSL = "平" Then
        ElseIf sQMSL = "借" Then
            item.QMJF = Core.Common.FormatValue(dr(dictIndex("QMSL") + 3), iDataFormat.iDecimal)
            item.QMDF = 0
        ElseIf sQMSL = "贷" Then
            item.QMJF = 0
            item.QMDF = Core.Common.FormatValue(dr(dictIndex("QMSL") + 3), iDataFormat.iDecimal)
        End If

        ' A new balance row, marked iQty, takes its opening amounts from the direction-split
        ' amount, its opening quantity from this row and its unit from the sheet.
        If Not CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(item.KMDM) Then
            'add new account
            balA = New Balance(AcctFrom.iQty)
            balA.IntPeriod = 0
            balA.AcctCode = item.KMDM
            balA.AcctName = item.KMMC
            balA.B_D = item.QCJF
            balA.B_C = item.QCDF
            balA.D = 0
            balA.C = 0
            balA.E_D = 0
            balA.E_C = 0
            balA.B_WB_D = 0
            balA.B_WB_C = 0
            balA.B_Num = item.QCSL
            balA.FX_Acct_SFQMTH = 0
            balA.FX_Acct_SFSLHS = 1
            balA.FX_Acct_SLHSDW = item.JLDW
            balA.FX_Acct_WBBZ = ""

            If Not dictIndex("BNLJJF") = -1 Or Not dictIndex("BNLJDF") = -1 Then
                ' Year-to-date before the period is the year total minus this period. 50 units
                ' received this year and 8 this period give FX_BAL_SLLJJF 42.
                balA.FX_BAL_LJJF = item.BNRKJE - item.BQRKJE
                balA.FX_BAL_LJDF = item.BNCKJE - item.BQCKJE
                balA.FX_BAL_SLLJJF = item.BNRKSL - item.BQRKSL
                balA.FX_BAL_SLLJDF = item.BNCKSL - item.BQCKSL
            Else
                balA.FX_BAL_LJJF = 0
                balA.FX_BAL_LJDF = 0
                balA.FX_BAL_SLLJJF = 0
                balA.FX_BAL_SLLJDF = 0
            End If
            balA.FX_BAL_YBQC = 0
            balA.FX_BAL_WBLJJF = 0
            balA.FX_BAL_WBLJDF = 0
            balA.ProjCode1 = ""
            balA.ProjName1 = ""
            balA.ProjCode2 = ""
            balA.ProjName2 = ""
            balA.ProjCode3 = ""
            balA.ProjName3 = ""
            balA.ProjCode4 = ""
            balA.ProjName4 = ""
            balA.ProjCode5 = ""
            balA.ProjName5 = ""
            balA.ProjCode6 = ""
            balA.ProjName6 = ""
            CType(Me.CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(balA)
            CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(balA.AcctCode)
        Else
            Dim ls As List(Of Balance) = CType(Me.CurrentRowItem.ExpPara(BalList), List(Of Balance))
            Dim index As Integer
            For index = 0 To ls.Count - 1
                Dim ba As Balance = ls(index)
                If ba.AcctCode = item.KMDM Then
                    balA = ls(index)
                    Exit For
                End If
            Next
            '科目已在余额中，且在数量金额总账中找到，则补充科目的数量属性
            If Not balA.AcctCode = "" Then
                ' Supplementing an existing row sets the opening quantity and the quantity flag,
                ' but takes the unit from the account list rather than the sheet. As with foreign
                ' currency, the structure copy is written back so the change sticks.
                Dim ac As Account = GetOutAccount(balA.AcctCode)
                balA.B_Num = item.QCSL
                balA.FX_Acct_SFSLHS = 1
                balA.FX_Acct_SLHSDW = ac.sldw
                If Not dictIndex("BNLJJF") = -1 Or Not dictIndex("BNLJDF") = -1 Then
                    balA.FX_BAL_SLLJJF = item.BNRKSL - item.BQRKSL
                    balA.FX_BAL_SLLJDF = item.BNCKSL - item.BQCKSL
                Else
                    balA.FX_BAL_SLLJJF = 0
                    balA.FX_BAL_SLLJDF = 0
                End If
                ls(index) = balA
                Me.CurrentRowItem.ExpPara(BalList) = ls
            End If
        End If
        CType(Me.CurrentRowItem.ExpPara(QtyBalList), List(Of QtyBal)).Add(item)
    End Sub


#End Region

#Region "读取凭证"

    ''' <summary>
    ''' Loads voucher lines from every sheet whose name contains 凭证, and from every sheet of a file
    ''' whose path contains 凭证. Each sheet needs at least three rows and all thirty headers. Unlike
    ''' the balance readers, it checks neither company nor year and keeps going after a sheet is
    ''' loaded, so every qualifying sheet in every file adds its lines.
    ''' </summary>
    Private Sub ReadVch()
        Dim Provider As DataProvider
        Dim tableList As System.Data.DataTable
        Dim stablename As String = ""
        Dim dicts As List(Of String) = New List(Of String)
        '循环文件
        Dim Names() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To Names.Length - 1
            Provider = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Names(i))
            tableList = SQLOperator.GetTables(Provider, "")
            If Core.Common.CheckEmpty(tableList) Then Continue For
            '依次循环表名
            For j = 0 To tableList.Rows.Count - 1
                stablename = tableList.Rows(j)("TABLE_NAME")
                If stablename Like "*凭证*" OrElse Names(i).IndexOf("凭证") > -1 Then
                Else
                    Continue For
                End If

                Provider.CommandText = "select * from [" & stablename & "]"
                Dim vchTB As DataTable = Provider.GetDataTable
                If Core.Common.CheckEmpty(vchTB) OrElse vchTB.Rows.Count < 3 Then
                    Continue For
                End If
                dicts.Add(stablename)
                Dim dc As Dictionary(Of String, Integer)
                Dim scolvalue As String = ""

                '初始化字段列位置
                dc = New Dictionary(Of String, Integer)
                dc.Add("pzh", -1)       '凭证号
                dc.Add("pzrq", -1)       '凭证日期
                dc.Add("fdjs", -1)       '附单据数
                dc.Add("zy", -1)       '摘要
                dc.Add("kmbm", -1)       '科目编码
                dc.Add("kmmc", -1)       '科目名称
                dc.Add("bzbm", -1)       '币种编码
                dc.Add("bzmc", -1)       '币种名称
                dc.Add("hl", -1)       '汇率
                dc.Add("dj", -1)       '单价
                dc.Add("jfsl", -1)       '科目借方数量
                dc.Add("jfje", -1)       '科目借方金额
                dc.Add("dfsl", -1)       '科目贷方数量
                dc.Add("dfje", -1)       '科目贷方金额
                dc.Add("ybjfje", -1)       '原币借方金额
                dc.Add("ybdfje", -1)       '原币贷方金额
                dc.Add("khbm", -1)       '客户编码
                dc.Add("khmc", -1)       '客户名称
                dc.Add("gysbm", -1)       '供应商编码
                dc.Add("gysmc", -1)       '供应商名称
                dc.Add("zybm", -1)       '职员编码
                dc.Add("zymc", -1)       '职员名称
                dc.Add("bmbm", -1)       '部门编码
                dc.Add("bmmc", -1)       '部门名称
                dc.Add("xmbm", -1)       '项目编码
                dc.Add("xmmc", -1)       '项目名称
                dc.Add("chbm", -1)       '存货编码
                dc.Add("chmc", -1)       '存货名称
                dc.Add("zdybm", -1)       '自定义项编码
                dc.Add("zdymc", -1)       '自定义项名称
                '在前10行中寻找属性名称
                For Index = 0 To vchTB.Rows.Count - 1
                    If Index > 10 OrElse dc("zdymc") <> -1 Then
                        Exit For
                    End If
                    For c = 0 To vchTB.Columns.Count - 1
                        scolvalue = Core.Common.FormatValue(vchTB.Rows(Index)(c), iDataFormat.iString).ToString.Trim
                        If scolvalue = "凭证号" AndAlso dc("pzh") = -1 Then dc("pzh") = c
                        If scolvalue = "凭证日期" AndAlso dc("pzrq") = -1 Then dc("pzrq") = c
                        If scolvalue = "附单据数" AndAlso dc("fdjs") = -1 Then dc("fdjs") = c
                        If scolvalue = "摘要" AndAlso dc("zy") = -1 Then dc("zy") = c
                        If scolvalue = "科目编码" AndAlso dc("kmbm") = -1 Then dc("kmbm") = c
                        If scolvalue = "科目名称" AndAlso dc("kmmc") = -1 Then dc("kmmc") = c
                        If scolvalue = "币种编码" AndAlso dc("bzbm") = -1 Then dc("bzbm") = c
                        If scolvalue = "币种名称" AndAlso dc("bzmc") = -1 Then dc("bzmc") = c
                        If scolvalue = "汇率" AndAlso dc("hl") = -1 Then dc("hl") = c
                        If scolvalue = "单价" AndAlso dc("dj") = -1 Then dc("dj") = c
                        If scolvalue = "借方数量" AndAlso dc("jfsl") = -1 Then dc("jfsl") = c
                        If scolvalue = "本币借方金额" AndAlso dc("jfje") = -1 Then dc("jfje") = c
                        If scolvalue = "贷方数量" AndAlso dc("dfsl") = -1 Then dc("dfsl") = c
                        If scolvalue = "本币贷方金额" AndAlso dc("dfje") = -1 Then dc("dfje") = c
                        If scolvalue = "原币借方金额" AndAlso dc("ybjfje") = -1 Then dc("ybjfje") = c
                        If scolvalue = "原币贷方金额" AndAlso dc("ybdfje") = -1 Then dc("ybdfje") = c
                        If scolvalue = "客户编码" AndAlso dc("khbm") = -1 Then dc("khbm") = c
                        If scolvalue = "客户名称" AndAlso dc("khmc") = -1 Then dc("khmc") = c
                        If scolvalue = "供应商编码" AndAlso dc("gysbm") = -1 Then dc("gysbm") = c
                        If scolvalue = "供应商名称" AndAlso dc("gysmc") = -1 Then dc("gysmc") = c
                        If scolvalue = "职员编码" AndAlso dc("zybm") = -1 Then dc("zybm") = c
                        If scolvalue = "职员名称" AndAlso dc("zymc") = -1 Then dc("zymc") = c
                        If scolvalue = "部门编码" AndAlso dc("bmbm") = -1 Then dc("bmbm") = c
                        If scolvalue = "部门名称" AndAlso dc("bmmc") = -1 Then dc("bmmc") = c
                        If scolvalue = "项目编码" AndAlso dc("xmbm") = -1 Then dc("xmbm") = c
                        If scolvalue = "项目名称" AndAlso dc("xmmc") = -1 Then dc("xmmc") = c
                        If scolvalue = "存货编码" AndAlso dc("chbm") = -1 Then dc("chbm") = c
                        If scolvalue = "存货名称" AndAlso dc("chmc") = -1 Then dc("chmc") = c
                        If scolvalue = "自定义项编码" AndAlso dc("zdybm") = -1 Then dc("zdybm") = c
                        If scolvalue = "自定义项名称" AndAlso dc("zdymc") = -1 Then dc("zdymc") = c
                    Next
                Next
                ' Every header is required, including the seven item code and name pairs, because
                ' AddVchRow walks those pairs by position.
                If dc("pzh") = -1 Then Continue For
                If dc("pzrq") = -1 Then Continue For
                If dc("fdjs") = -1 Then Continue For
                If dc("zy") = -1 Then Continue For
                If dc("kmbm") = -1 Then Continue For
                If dc("kmmc") = -1 Then Continue For
                If dc("bzbm") = -1 Then Continue For
                If dc("bzmc") = -1 Then Continue For
                If dc("hl") = -1 Then Continue For
                If dc("jfsl") = -1 Then Continue For
                If dc("jfje") = -1 Then Continue For
                If dc("dfsl") = -1 Then Continue For
                If dc("dfje") = -1 Then Continue For
                If dc("ybjfje") = -1 Then Continue For
                If dc("ybdfje") = -1 Then Continue For
                If dc("khbm") = -1 Then Continue For
                If dc("khmc") = -1 Then Continue For
                If dc("gysbm") = -1 Then Continue For
                If dc("gysmc") = -1 Then Continue For
                If dc("zybm") = -1 Then Continue For
                If dc("zymc") = -1 Then Continue For
                If dc("bmbm") = -1 Then Continue For
                If dc("bmmc") = -1 Then Continue For
                If dc("xmbm") = -1 Then Continue For
                If dc("xmmc") = -1 Then Continue For
                If dc("chbm") = -1 Then Continue For
                If dc("chmc") = -1 Then Continue For
                If dc("zdybm") = -1 Then Continue For
                If dc("zdymc") = -1 Then Continue For
                ' Rows from index 1 are passed on. AddVchRow filters out header rows by their
                ' empty date or their 科目编码 text.
                For Index = 1 To vchTB.Rows.Count - 1
                    AddVchRow(vchTB.Rows(Index), dc)
                Next

            Next
        Next
    End Sub

    ''' <summary>
    ''' Turns one voucher row into a Vch and appends it to VchList. If the account has no balance
    ''' row yet, the line also creates one from its own amounts.
    ''' </summary>
    Private Sub AddVchRow(ByVal dr As DataRow, ByVal dictIndex As Dictionary(Of String, Integer))
        Dim v As Vch = New Vch            '初始化一个凭证结构变量，凭证结构变量在头部定义
        If Core.Common.FormatValue(dr(dictIndex("pzrq")), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr(dictIndex("kmbm")), iDataFormat.iString) = "" Then
            Exit Sub
        ElseIf Core.Common.FormatValue(dr(dictIndex("kmbm")), iDataFormat.iString) = "科目编码" Then
            Exit Sub
        End If

        v.VchNO = Core.Common.FormatValue(dr(dictIndex("pzh")), iDataFormat.iString)
        v.VchDate = Core.Common.FormatValue(dr(dictIndex("pzrq")), iDataFormat.iString)
        v.AttachCount = Core.Common.FormatValue(dr(dictIndex("fdjs")), iDataFormat.iInteger)
        v.Summary = Core.Common.FormatValue(dr(dictIndex("zy")), iDataFormat.iString)
        ' The month is characters 5 to 6 of the date text, so "2019-03-15" gives 3, and the set's
        ' current month becomes the largest month seen. This happens before the account check, so
        ' lines later dropped for an unknown account still count. A date shorter than seven
        ' characters makes Substring throw.
        Dim iMonth As Integer = Core.Common.FormatValue(v.VchDate.Substring(5, 2), iDataFormat.iInteger)
        Me.CurrentRowItem.AcctInfo_CurrentMonth = IIf(iMonth > Me.CurrentRowItem.AcctInfo_CurrentMonth, iMonth, Me.CurrentRowItem.AcctInfo_CurrentMonth)
        v.AcctCode = Core.Common.FormatValue(dr(dictIndex("kmbm")), iDataFormat.iString)
        Dim outA As Account = GetOutAccount(v.AcctCode)
        ' A code missing from the account list drops the line.
        If outA.AcctCode Is Nothing Then
            Exit Sub
        End If
        v.AcctName = Core.Common.FormatValue(dr(dictIndex("kmmc")), iDataFormat.iString)
        v.Debit = Core.Common.FormatValue(dr(dictIndex("jfje")), iDataFormat.iDecimal)
        v.Credit = Core.Common.FormatValue(dr(dictIndex("dfje")), iDataFormat.iDecimal)

        v.ProjName1 = ""
        v.ProjCode1 = ""
        v.ProjName2 = ""
        v.ProjCode2 = ""
        v.ProjName3 = ""
        v.ProjCode3 = ""
        v.ProjName4 = ""
        v.ProjCode4 = ""
        v.ProjName5 = ""
        v.ProjCode5 = ""
        v.ProjName6 = ""
        v.ProjCode6 = ""
        Dim prc As Integer = 1       '项目个数计数器

        ' The item columns are walked two at a time from 客户编码 to 自定义项编码, so each code column must
        ' be directly followed by its name column. Each non-empty code fills the next free slot,
        ' and slot n takes its type from listcode(n-1). For an account flagged KH and BM, customer
        ' C01 and department D02 fill slot 1 under KH and slot 2 under BM. More filled codes than
        ' the account has types makes listcode throw.
        For Index = dictIndex("khbm") To dictIndex("zdybm") Step 2
            If Core.Common.FormatValue(dr(Index), iDataFormat.iString) = "" Then
            Else
                Select Case prc
                    Case 1
                        v.ProjName1 = Core.Common.FormatValue(dr(Index + 1), iDataFormat.iString)
                        v.ProjCode1 = Core.Common.FormatValue(dr(Index), iDataFormat.iString)
                        If Not dichs.ContainsKey(outA.listcode(0)) Then
                            dichs.Add(outA.listcode(0), New Dictionary(Of String, String))
                        End If
                        If Not dichs(outA.listcode(0)).ContainsKey(v.ProjCode1) Then
                            dichs(outA.listcode(0)).Add(v.ProjCode1, v.ProjName1)
                        End If
                    Case 2
                        v.ProjName2 = Core.Common.FormatValue(dr(Index + 1), iDataFormat.iString)
                        v.ProjCode2 = Core.Common.FormatValue(dr(Index), iDataFormat.iString)
                        If Not dichs.ContainsKey(outA.listcode(1)) Then
                            dichs.Add(outA.listcode(1), New Dictionary(Of String, String))
                        End If
                        If Not dichs(outA.listcode(1)).ContainsKey(v.ProjCode2) Then
                            dichs(outA.listcode(1)).Add(v.ProjCode2, v.ProjName2)
                        End If
                    Case 3
                        v.ProjName3 = Core.Common.FormatValue(dr(Index + 1), iDataFormat.iString)
                        v.ProjCode3 = Core.Common.FormatValue(dr(Index), iDataFormat.iString)
                        If Not dichs.ContainsKey(outA.listcode(2)) Then
                            dichs.Add(outA.listcode(2), New Dictionary(Of String, String))
                        End If
                        If Not dichs(outA.listcode(2)).ContainsKey(v.ProjCode3) Then
                            dichs(outA.listcode(2)).Add(v.ProjCode3, v.ProjName3)
                        End If
                    Case 4
                        v.ProjName4 = Core.Common.FormatValue(dr(Index + 1), iDataFormat.iString)
                        v.ProjCode4 = Core.Common.FormatValue(dr(Index), iDataFormat.iString)
                        If Not dichs.ContainsKey(outA.listcode(3)) Then
                            dichs.Add(outA.listcode(3), New Dictionary(Of String, String))
                        End If
                        If Not dichs(outA.listcode(3)).ContainsKey(v.ProjCode4) Then
                            dichs(outA.listcode(3)).Add(v.ProjCode4, v.ProjName4)
                        End If
                    Case 5
                        v.ProjName5 = Core.Common.FormatValue(dr(Index + 1), iDataFormat.iString)
                        v.ProjCode5 = Core.Common.FormatValue(dr(Index), iDataFormat.iString)
                        If Not dichs.ContainsKey(outA.listcode(4)) Then
                            dichs.Add(outA.listcode(4), New Dictionary(Of String, String))
                        End If
                        If Not dichs(outA.listcode(4)).ContainsKey(v.ProjCode5) Then
                            dichs(outA.listcode(4)).Add(v.ProjCode5, v.ProjName5)
                        End If
                    Case 6
                        v.ProjName6 = Core.Common.FormatValue(dr(Index + 1), iDataFormat.iString)
                        v.ProjCode6 = Core.Common.FormatValue(dr(Index), iDataFormat.iString)
                        If Not dichs.ContainsKey(outA.listcode(5)) Then
                            dichs.Add(outA.listcode(5), New Dictionary(Of String, String))
                        End If
                        If Not dichs(outA.listcode(5)).ContainsKey(v.ProjCode6) Then
                            dichs(outA.listcode(5)).Add(v.ProjCode6, v.ProjName6)
                        End If
                    Case Else
                        Continue For
                End Select
                prc += 1
            End If
        Next

        If outA.AcctCode Is Nothing OrElse outA.AcctCode = "" Then
            Exit Sub
        Else
            ' Quantity is debit quantity minus credit quantity, negated for credit-direction (贷)
            ' accounts. A credit account with 0 in and 5 out gives (0 - 5) * -1 = 5.
            v.Num = (Core.Common.FormatValue(dr(dictIndex("jfsl")), iDataFormat.iDecimal) - Core.Common.FormatValue(dr(dictIndex("dfsl")), iDataFormat.iDecimal)) * IIf(outA.AcctDC = "贷", -1, 1)
            v.Unit = outA.sldw        '科目数量单位

            ' The 单价 cell is used when its column index is above 0. Otherwise the price is derived
            ' from whichever quantity is non-zero: an amount of 300 on a debit quantity of 4 gives
            ' 75. With both quantities 0, the price stays 0.
            If dictIndex("dj") > 0 Then
                v.Price = Core.Common.FormatValue(dr(dictIndex("dj")), iDataFormat.iDecimal)        '科目核算单价
            Else
                If Core.Common.FormatValue(dr(dictIndex("jfsl")), iDataFormat.iDecimal) <> 0 Then
                    v.Price = Core.Common.FormatValue(dr(dictIndex("jfje")), iDataFormat.iDecimal) / Core.Common.FormatValue(dr(dictIndex("jfsl")), iDataFormat.iDecimal)
                ElseIf Core.Common.FormatValue(dr(dictIndex("dfsl")), iDataFormat.iDecimal) <> 0 Then
                    v.Price = Core.Common.FormatValue(dr(dictIndex("dfje")), iDataFormat.iDecimal) / Core.Common.FormatValue(dr(dictIndex("dfsl")), iDataFormat.iDecimal)
                End If
            End If
        End If
        ' The foreign amount follows the same debit-minus-credit rule and sign as the quantity.
        v.ForAmount = (Core.Common.FormatValue(dr(dictIndex("ybjfje")), iDataFormat.iDecimal) - Core.Common.FormatValue(dr(dictIndex("ybdfje")), iDataFormat.iDecimal)) * IIf(outA.AcctDC = "贷", -1, 1)      '外币发生额
        v.ForCode = Core.Common.FormatValue(dr(dictIndex("bzbm")), iDataFormat.iString)        '外币编码（可能为中文）
        v.Exchange = Core.Common.FormatValue(dr(dictIndex("hl")), iDataFormat.iDecimal)       '外币汇率
        v.Person1 = ""     '制单人
        v.Person2 = ""     '审批人


        '凭证生成（或者更新）科目余额（本月新发生的科目）
        If Not CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(v.AcctCode) Then
            Dim vchA As Balance = New Balance(AcctFrom.iVch)      '初始化一个科目结构变量，科目结构变量在头部定义
            vchA.IntPeriod = 0
            vchA.AcctCode = v.AcctCode      '科目编码
            vchA.AcctName = v.AcctName      '科目名称
            vchA.B_D = 0                    '期初借方余额（凭证中不该有期初数量）
            vchA.B_C = 0                    '期初贷方余额
            vchA.D = v.Debit                   '本期发生额借
            vchA.C = v.Credit                   '本期发生额贷
            vchA.E_D = 0                    '期末余额借方（本币）
            vchA.E_C = 0                    '期末余额贷方（本币）
            vchA.ProjCode1 = v.ProjCode1       '科目核算项目
            vchA.ProjName1 = v.ProjName1
            vchA.ProjCode2 = v.ProjCode2      '科目核算项目
            vchA.ProjName2 = v.ProjName2
            vchA.ProjCode3 = v.ProjCode3      '科目核算项目
            vchA.ProjName3 = v.ProjName3
            vchA.ProjCode4 = v.ProjCode4      '科目核算项目
            vchA.ProjName4 = v.ProjName4
            vchA.ProjCode5 = v.ProjCode5      '科目核算项目
            vchA.ProjName5 = v.ProjName5
            vchA.ProjCode6 = v.ProjCode6      '科目核算项目
            vchA.ProjName6 = v.ProjName6
            If Not v.Num = 0 Then
                vchA.FX_Acct_SFSLHS = 1        '是否数量核算 0:否 1：是
                vchA.FX_Acct_SLHSDW = v.Unit     '数量核算单位
            End If

            CType(Me.CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(vchA)
            CType(Me.CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(vchA.AcctCode)
        End If

        CType(Me.CurrentRowItem.ExpPara(VchList), List(Of Vch)).Add(v)
    End Sub


#End Region

#Region "读取固定资产"

    ''' <summary>
    ''' Loads fixed assets for the selected company and year from sheets with 固定资产 in the name and
    ''' at least four rows. Year and period come from the sheet name only. Unlike ReadBal, every
    ''' matching sheet is read, with each period loaded at most once.
    ''' </summary>
    Private Sub ReadFA()
        Dim sCompanyName As String = ""
        Dim Provider As DataProvider
        Dim tableList As System.Data.DataTable
        Dim stablename As String = ""

        Dim gListDone As List(Of String) = New List(Of String)


        Dim bFACodeIsExists As Boolean = False
        Dim Names() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To Names.Length - 1
            Provider = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Names(i))
            tableList = SQLOperator.GetTables(Provider, "")
            If Core.Common.CheckEmpty(tableList) Then Continue For

            '依次讀取固定資產數據
            For j = 0 To tableList.Rows.Count - 1
                stablename = tableList.Rows(j)("TABLE_NAME")
                If stablename Like "*固定资产*" Then
                Else
                    Continue For
                End If
                Provider.CommandText = "select * from [" & stablename & "]"
                Dim vchTB As DataTable = Provider.GetDataTable
                If Core.Common.CheckEmpty(vchTB) OrElse vchTB.Rows.Count < 4 Then
                    Continue For
                End If
                sCompanyName = ""
                Dim iEndY As Integer = 0
                Dim iEndP As Integer = 0
                bFACodeIsExists = False
                For r = 0 To vchTB.Rows.Count - 1
                    If r > 5 Then
                        Exit For
                    End If
                    For c = 0 To vchTB.Columns.Count - 1
                        Dim sValue As String = Core.Common.FormatValue(vchTB.Rows(r)(c), iDataFormat.iString)
                        '获取单位名称
                        If sCompanyName = "" AndAlso sValue.IndexOf("编制单位") > -1 Then
                            sCompanyName = sValue.Replace("编制单位：", "").Trim
                        End If
                        If sValue = "资产编码" Then
                            bFACodeIsExists = True
                        End If
                    Next
                Next
                If sCompanyName = "" Then Continue For
                ' A sheet with a 编制单位 title but no cell reading exactly 资产编码 in rows 0 to 5 stops
                ' the whole read with an error, since AddFA takes the asset code from column 0.
                If Not bFACodeIsExists Then
                    Throw New Exception("固定资产文件格式有误，需要在[资产名称]列前添加[资产编码]列")
                End If
                ' The name must hold "固定资产_" followed by the year and a two-digit period, so
                ' "固定资产_201903" gives year 2019 and period 3. CInt throws when those characters
                ' are not digits.
                If stablename.IndexOf("固定资产_") > -1 AndAlso stablename.Length > 10 Then
                    iEndY = CInt(stablename.Substring(stablename.IndexOf("固定资产_") + 5, 4))
                    iEndP = CInt(stablename.Substring(stablename.IndexOf("固定资产_") + 9, 2))
                End If
                If iEndY = 0 Then Continue For
                If sCompanyName = CurrentRowItem.CompanyName AndAlso iEndY = CurrentRowItem.Year Then
                    '匹配到账期
                Else
                    Continue For
                End If
                '如果已经处理过的账期，跳过
                If gListDone.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iEndP) Then
                    Continue For
                Else
                    gListDone.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iEndP)
                End If

                ' Rows from index 2 are passed on, and AddFA drops blank rows and the 资产编码 header
                ' row.
                For Index = 2 To vchTB.Rows.Count - 1
                    AddFA(iEndP, vchTB.Rows(Index))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads a fixed column layout rather than located headers: 0 code, 1 name, 2 start date, 3
    ''' original value, 4 life in years, 5 depreciation method, 7 rate, 8 opening accumulated
    ''' depreciation, 10 net value, 11 this month's depreciation, 12 closing accumulated
    ''' depreciation, 13 and 14 the two account cells, 15 a date. Columns 6 and 9 are not read.
    ''' </summary>
    Private Sub AddFA(ByVal iPeriod As Integer, ByVal dr As DataRow)
        Dim fa As FA = New FA            '初始化一个固定资产结构变量，固定资产结构变量在头部定义
        If Core.Common.FormatValue(dr(0), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr(1), iDataFormat.iString) = "" Then
            Exit Sub
        ElseIf Core.Common.FormatValue(dr(0), iDataFormat.iString) = "资产编码" Then
            Exit Sub
        End If
        fa.IntPeriod = iPeriod
        fa.FACode = Core.Common.FormatValue(dr(0), iDataFormat.iString)
        fa.FAName = Core.Common.FormatValue(dr(1), iDataFormat.iString)
        fa.FADate = Core.Common.FormatValue(dr(2), iDataFormat.iString)
        fa.FAOrgValue = Core.Common.FormatValue(dr(3), iDataFormat.iDecimal)
        fa.FAYear = Core.Common.FormatValue(dr(4), iDataFormat.iDecimal)
        fa.FADeprMethod = Core.Common.FormatValue(dr(5), iDataFormat.iString)
        fa.FARate = Core.Common.FormatValue(dr(7), iDataFormat.iDecimal)
        fa.QCLJZJ = Core.Common.FormatValue(dr(8), iDataFormat.iDecimal)
        fa.JZ = Core.Common.FormatValue(dr(10), iDataFormat.iDecimal)
        fa.MonthZJ = Core.Common.FormatValue(dr(11), iDataFormat.iDecimal)
        fa.QMLJZJ = Core.Common.FormatValue(dr(12), iDataFormat.iDecimal)
        fa.FYKM = Core.Common.FormatValue(dr(13), iDataFormat.iString)
        fa.ZJKM = Core.Common.FormatValue(dr(14), iDataFormat.iString)
        fa.RLDate = Core.Common.FormatValue(dr(15), iDataFormat.iString)
        CType(Me.CurrentRowItem.ExpPara(FAList), List(Of FA)).Add(fa)
    End Sub
#End Region

#Region "组件私有函数"
    ''' <summary>
    ''' 根据科目代码获取科目结构
    ''' </summary>
    ''' <param name="sAcctCode"></param>
    ''' <returns>获取到返回科目结构,获取不到返回空结构。通过结构的科目编码判断不是空则是正确数据</returns>
    ''' <remarks></remarks>
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account
        ' Searches the selected set's AccountList linearly for an exact code match, and the first
        ' match wins. On a miss it returns a default Account whose strings and listcode are
        ' Nothing. Callers test that with Is Nothing or by comparing with "", which VB treats as
        ' equal to Nothing.
        Dim ls As List(Of Account) = CType(Me.CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For i As Integer = 0 To ls.Count - 1
            Dim ac As Account = ls(i)
            If ac.AcctCode = sAcctCode Then
                Return ls(i)
            End If
        Next
        Return New Account
    End Function

    ''' <summary>
    ''' 根据科目代码获取科目余额结构
    ''' </summary>
    ''' <param name="sAcctCode"></param>
    ''' <returns>获取到返回科目余额结构,获取不到返回空结构。通过结构的科目编码判断不是空则是正确数据</returns>
    ''' <remarks></remarks>
    Private Function GetOutBalance(ByVal sAcctCode As String) As Balance
        ' Returns a copy of the first balance row with this code and a non-empty name, or a
        ' default Balance otherwise. Rows that AddBalRow builds for project breakdowns have an
        ' empty name, so they are never returned.
        Dim ls As List(Of Balance) = CType(Me.CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For i As Integer = 0 To ls.Count - 1
            If ls(i).AcctCode = sAcctCode And Not ls(i).AcctName = "" Then
                Return ls(i)
            End If
        Next
        Return New Balance
    End Function


#End Region

#Region "执行数据导出"

    ''' <summary>
    ''' 账套数据转换，
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function TransferDefine() As Boolean
        ' Definition data comes straight from the base class; this class adds nothing to it.
        Return Me.CurrentTransfer.TranData(MyBase.GetDefineData())
    End Function

    ''' <summary>
    ''' 转换期初数据到目标账套中
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>此函数中，可以在处理凭证后，用凭证生成科目余额（如果科目余额不能直接提取出来的话）</remarks>
    Protected Overrides Function TransferPeriod() As Boolean
        ' Opening-period data is likewise taken from the base class, for the start period type.
        Return Me.CurrentTransfer.TranData(MyBase.GetPeriodSQL(Core.Enums.ePeriodType.Start, 0))
    End Function

    ''' <summary>
    ''' 转换核算项目数据到目标账套中
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function TransferProject() As Boolean
        ' Writes one row per item code in dichs, under its type code, as a flat list: every item
        ' is level 1, detail, with no parent. dichs is the map of the set selected last in
        ' GetPeriods. The result of TranData is not checked, and the method returns True.
        Dim dr As DataRow
        Dim dtPro As DataTable
        Dim sql As String = ""

        dtPro = New DataTable("Project")
        dtPro.Columns.Add("ProjTypeCode", GetType(String)) '增加并设置类别
        dtPro.Columns.Add("ProjCode", GetType(String)) '增加并设置类别
        dtPro.Columns.Add("ProjName", GetType(String)) '增加并设置类别
        dtPro.Columns.Add("ProjParentCode", GetType(String)) '增加并设置类别
        dtPro.Columns.Add("ProjLevel", GetType(String)) '增加并设置类别
        dtPro.Columns.Add("ProjIsDetail", GetType(String)) '增加并设置类别

        For Each pType As String In dichs.Keys
            For Each pCode As String In dichs(pType).Keys
                dr = dtPro.NewRow
                dr("ProjTypeCode") = pType
                dr("ProjCode") = pCode
                dr("ProjName") = dichs(pType)(pCode)
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dtPro.Rows.Add(dr)
            Next
        Next
        ' The table is written with its schema to a fresh temp file, and TranData receives that
        ' file's path. Every Transfer method here that builds a table follows the same pattern.
        sql = System.IO.Path.GetTempFileName
        dtPro.WriteXml(sql, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sql)
        dtPro.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Writes a fixed list of seven item types. Their codes are the ones AddAccountRow puts into
    ''' listcode and dichs, so every type used by an account or an item has a row here.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean

        Dim drPro As DataRow
        Dim dtProType As DataTable
        Dim sql As String = ""

        dtProType = New DataTable("ProjectType")
        dtProType.Columns.Add("ProjTypeCode", GetType(String)) '增加并设置类别
        dtProType.Columns.Add("ProjTypeName", GetType(String)) '增加并设置类别

        drPro = dtProType.NewRow
        drPro(0) = "ZY"
        drPro(1) = "职员"
        dtProType.Rows.Add(drPro)

        drPro = dtProType.NewRow
        drPro(0) = "KH"
        drPro(1) = "客户"
        dtProType.Rows.Add(drPro)

        drPro = dtProType.NewRow
        drPro(0) = "GYS"
        drPro(1) = "供应商"
        dtProType.Rows.Add(drPro)

        drPro = dtProType.NewRow
        drPro(0) = "CH"
        drPro(1) = "存货"
        dtProType.Rows.Add(drPro)

        drPro = dtProType.NewRow
        drPro(0) = "XM"
        drPro(1) = "项目"
        dtProType.Rows.Add(drPro)

        drPro = dtProType.NewRow
        drPro(0) = "BM"
        drPro(1) = "部门"
        dtProType.Rows.Add(drPro)

        drPro = dtProType.NewRow
        drPro(0) = "ZDY"
        drPro(1) = "自定义"
        dtProType.Rows.Add(drPro)

        sql = System.IO.Path.GetTempFileName
        dtProType.WriteXml(sql, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sql)
        dtProType.Clear()
        Return True
    End Function

    ''' <summary>
    ''' 转换科目表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function TransferAccount() As Boolean
        ' Writes the account list as flat, level-1 detail accounts. The category text must be one
        ' of the six listed below, or the whole transfer throws with the account's code in the
        ' message. Direction 贷 becomes "-1" and anything else "1". Item types fill
        ' AcctProjTypeCode1 to 6 in listcode order, the same slot order balances and vouchers use.
        Dim acs As List(Of Account)
        Dim dr As DataRow
        Dim dtAccount As DataTable
        Dim sql As String = ""

        dtAccount = New DataTable("Account")
        dtAccount.Columns.Add("AcctCode", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctName", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctCate", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctDC", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctProjCount", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctProjTypeCode1", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctProjTypeCode2", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctProjTypeCode3", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctProjTypeCode4", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctProjTypeCode5", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctProjTypeCode6", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctIsDetail", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctLevel", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("AcctParent", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("FX_SFSLHS", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("FX_SLHSUnit", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("FX_SFQMTH", GetType(String)) '增加并设置类别
        dtAccount.Columns.Add("FX_WBBZ", GetType(String)) '增加并设置类别

        acs = CType(CurrentRowItem.ExpPara(Me.AccountList), List(Of Account))
        For i As Integer = 0 To acs.Count - 1
            dr = dtAccount.NewRow
            dr("AcctCode") = acs.Item(i).AcctCode
            Select Case acs.Item(i).AcctLB
                Case "资产"
                    dr("AcctCate") = 1
                Case "负债"
                    dr("AcctCate") = 2
                Case "权益"
                    dr("AcctCate") = 3
                Case "成本"
                    dr("AcctCate") = 4
                Case "损益"
                    dr("AcctCate") = 5
                Case "共同"
                    dr("AcctCate") = 6
                Case Else
                    Throw New Exception(acs.Item(i).AcctCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
            End Select
            dr("AcctName") = acs.Item(i).AcctName                '数据要做替换  “凭证配置文件” 里 map到 "AcctName"
            dr("AcctDC") = IIf(acs.Item(i).AcctDC = "贷", "-1", "1")            '科目方向
            dr("AcctProjCount") = acs.Item(i).listcode.Count                            '科目核算项目个数
            If acs.Item(i).listcode.Count > 0 Then
                dr("AcctProjTypeCode1") = acs.Item(i).listcode(0)                       '科目核算项目类别代码1
            End If
            If acs.Item(i).listcode.Count > 1 Then
                dr("AcctProjTypeCode2") = acs.Item(i).listcode(1)                       '科目核算项目类别代码2
            End If
            If acs.Item(i).listcode.Count > 2 Then
                dr("AcctProjTypeCode3") = acs.Item(i).listcode(2)                       '科目核算项目类别代码3
            End If
            If acs.Item(i).listcode.Count > 3 Then
                dr("AcctProjTypeCode4") = acs.Item(i).listcode(3)                       '科目核算项目类别代码4
            End If
            If acs.Item(i).listcode.Count > 4 Then
                dr("AcctProjTypeCode5") = acs.Item(i).listcode(4)                       '科目核算项目类别代码5
            End If
            If acs.Item(i).listcode.Count > 5 Then
                dr("AcctProjTypeCode6") = acs.Item(i).listcode(5)                       '科目核算项目类别代码6
            End If
            dr("AcctParent") = ""            '科目上级科目，只有凭证中抽取出来的不是末级科目，并没有上级科目
            dr("AcctLevel") = "1"            '科目级次，如果上级科目不确定，那么只能按照末级科目对待
            dr("AcctIsDetail") = "1"            '是否末级科目，如果没有上级科目，那么凭证中只能是末级科目
            ' Quantity tracking here follows whether a unit is present, not the 是否数量核算 flag. An
            ' account with a unit but no flag is therefore exported as quantity-tracked.
            dr("FX_SFSLHS") = IIf(acs.Item(i).sldw.Trim = "", 0, 1)         '是否数量核算，0--否、1--是
            dr("FX_SLHSUnit") = acs.Item(i).sldw.Trim          '数量核算单位
            dr("FX_SFQMTH") = 0         '是否期末调汇，0--否、1--是
            dr("FX_WBBZ") = acs.Item(i).wb
            dtAccount.Rows.Add(dr)                          '将该行加入到表中
        Next
        sql = System.IO.Path.GetTempFileName
        dtAccount.WriteXml(sql, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sql)
        dtAccount.Clear()
        Return True

    End Function

    ''' <summary>
    ''' Derives a parent code from per-level code lengths. With {4, 6, 8}, the code "112201" has
    ''' length 6, the second entry, so its parent is the first 4 characters, "1122". A code matching
    ''' the first level or no level, an empty code, or an empty list returns "".
    ''' </summary>
    Private Function GetParentCode(ByVal lenList As List(Of Integer), ByVal sAcctCode As String) As String
        GetParentCode = ""
        If sAcctCode = "" Then Exit Function
        If lenList Is Nothing OrElse lenList.Count < 1 Then Exit Function
        For i = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(i) Then
                GetParentCode = sAcctCode.Substring(0, lenList(i - 1))
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' 转换科目余额
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function TransferBalance() As Boolean
        ' Writes one row per BalList entry. Every balance must have its code in the account list,
        ' or the transfer throws. The account's direction decides the sign of the single opening
        ' amount.
        Dim Acct As Account        '科目结构
        Dim Bals As List(Of Balance)
        Dim dr As DataRow         '科目余额表数据行（构建后插入该数据行）
        Dim dtBalance As DataTable     '科目余额表（构建数据后写入文件）
        Dim sql As String = ""            '临时文件名
        dtBalance = New DataTable("Balance")              '创建科目余额表
        dtBalance.Columns.Add("AcctCode", GetType(String))         '设置列结构
        dtBalance.Columns.Add("ProjCode1", GetType(String))         '设置列结构
        dtBalance.Columns.Add("ProjCode2", GetType(String))         '设置列结构
        dtBalance.Columns.Add("ProjCode3", GetType(String))         '设置列结构
        dtBalance.Columns.Add("ProjCode4", GetType(String))         '设置列结构
        dtBalance.Columns.Add("ProjCode5", GetType(String))         '设置列结构
        dtBalance.Columns.Add("ProjCode6", GetType(String))         '设置列结构
        dtBalance.Columns.Add("BegBal", GetType(String))
        dtBalance.Columns.Add("BegQty", GetType(String))
        dtBalance.Columns.Add("FX_CurNO", GetType(String))
        dtBalance.Columns.Add("FX_CurName", GetType(String))
        dtBalance.Columns.Add("FX_BAmount_s", GetType(String))
        dtBalance.Columns.Add("FX_LJ_JF", GetType(String))
        dtBalance.Columns.Add("FX_LJ_DF", GetType(String))
        dtBalance.Columns.Add("FX_LJ_JF_WB", GetType(String))
        dtBalance.Columns.Add("FX_LJ_DF_WB", GetType(String))
        dtBalance.Columns.Add("FX_LJ_JF_SL", GetType(String))
        dtBalance.Columns.Add("FX_LJ_DF_SL", GetType(String))

        Bals = CType(CurrentRowItem.ExpPara(Me.BalList), List(Of Balance))
        For i As Integer = 0 To Bals.Count - 1
            dr = dtBalance.NewRow
            dr("AcctCode") = Bals.Item(i).AcctCode            '科目代码
            dr("ProjCode1") = Bals.Item(i).ProjCode1
            dr("ProjCode2") = Bals.Item(i).ProjCode2
            dr("ProjCode3") = Bals.Item(i).ProjCode3
            dr("ProjCode4") = Bals.Item(i).ProjCode4
            dr("ProjCode5") = Bals.Item(i).ProjCode5
            dr("ProjCode6") = Bals.Item(i).ProjCode6
            Acct = GetOutAccount(Bals.Item(i).AcctCode)
            If Acct.AcctCode = "" Then
                Throw New Exception("在科目表中未找到科目[" & Bals.Item(i).AcctCode & "],无法初始化科目方向！")
            End If
            ' A non-zero credit opening takes precedence, so when both sides are set the debit
            ' side is ignored. The amount is positive on the account's own side and negative on
            ' the other, and any direction but 借 counts as credit. A 借 account with B_C 500 gives
            ' -500; a 贷 account with B_D 200 gives -200.
            If Not Bals.Item(i).B_C = 0 Then
                If Acct.AcctDC = "借" Then
                    dr("BegBal") = Bals.Item(i).B_C * -1
                Else
                    dr("BegBal") = Bals.Item(i).B_C
                End If
            Else
                If Acct.AcctDC = "借" Then
                    dr("BegBal") = Bals.Item(i).B_D
                Else
                    dr("BegBal") = Bals.Item(i).B_D * -1
                End If
            End If
            dr("BegQty") = Bals.Item(i).B_Num            '科目期初数量余额
            ' The currency text fills both the currency number and the currency name.
            dr("FX_CurNO") = Bals.Item(i).FX_Acct_WBBZ
            dr("FX_CurName") = Bals.Item(i).FX_Acct_WBBZ

            ' The foreign opening amount is signed by the same rule.
            If Not Bals.Item(i).B_WB_C = 0 Then
                If Acct.AcctDC = "借" Then
                    dr("FX_BAmount_s") = Bals.Item(i).B_WB_C * -1
                Else
                    dr("FX_BAmount_s") = Bals.Item(i).B_WB_C
                End If
            Else
                If Acct.AcctDC = "借" Then
                    dr("FX_BAmount_s") = Bals.Item(i).B_WB_D
                Else
                    dr("FX_BAmount_s") = Bals.Item(i).B_WB_D * -1
                End If
            End If

            dr("FX_LJ_JF") = Bals.Item(i).FX_BAL_LJJF
            dr("FX_LJ_DF") = Bals.Item(i).FX_BAL_LJDF
            dr("FX_LJ_JF_WB") = Bals.Item(i).FX_BAL_WBLJJF
            dr("FX_LJ_DF_WB") = Bals.Item(i).FX_BAL_WBLJDF
            dr("FX_LJ_JF_SL") = Bals.Item(i).FX_BAL_SLLJJF
            dr("FX_LJ_DF_SL") = Bals.Item(i).FX_BAL_SLLJDF
            dtBalance.Rows.Add(dr)                                          '将该行加入到表中
        Next
        sql = System.IO.Path.GetTempFileName
        dtBalance.WriteXml(sql, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sql)
        dtBalance.Clear()
        Return True
    End Function

    ''' <summary>
    ''' 转换科目余额
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function TransferBalanceFull() As Boolean

        ' Passes an empty string to TranData, so no full-balance data is built from the workbooks.
        Dim dtBalance As String = ""
        Return Me.CurrentTransfer.TranData(dtBalance)

    End Function

    ''' <summary>
    ''' 转换凭证到目标账套中
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function TransferVoucher() As Boolean

        ' Writes one row per voucher line, with the period taken from characters 5 to 6 of the
        ' date, so "2019-03-15" gives "03". The group and the flag are left empty, and the number
        ' comes straight from the sheet.
        Dim vchs As List(Of Vch)
        Dim dr As DataRow
        Dim dtVch As DataTable
        Dim sql As String = ""

        dtVch = New DataTable("Voucher")
        dtVch.Columns.Add("Flag", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("MakeDate", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("IntPeriod", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("VchGroup", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("GroupNum", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("AttachmentCount", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("AcctCode", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("ProjCode1", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("ProjCode2", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("ProjCode3", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("ProjCode4", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("ProjCode5", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("ProjCode6", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("Summary", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("DebitBal", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("CreditBal", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("DebitQty", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("CreditQty", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("MakeUser", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("FX_CurNO", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("FX_CurName", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("FX_Price", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("FX_Rate", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("FX_UnitID", GetType(String)) '增加并设置类别
        dtVch.Columns.Add("FX_Amount_s", GetType(String)) '增加并设置类别

        vchs = CType(CurrentRowItem.ExpPara(Me.VchList), List(Of Vch))
        For i As Integer = 0 To vchs.Count - 1
            dr = dtVch.NewRow
            dr("Flag") = ""                            '制单 "1"  记账 "2"
            dr("MakeDate") = vchs(i).VchDate
            dr("IntPeriod") = vchs(i).VchDate.Substring(5, 2)
            dr("VchGroup") = ""                            '凭证字
            dr("GroupNum") = vchs(i).VchNO           '数据要做替换  “凭证配置文件” 里 map到 "GroupNum" ,通常为凭证号排序
            dr("AttachmentCount") = vchs(i).AttachCount
            dr("AcctCode") = vchs(i).AcctCode         '科目编码
            dr("Summary") = vchs(i).Summary
            dr("DebitBal") = vchs(i).Debit '借方金额
            dr("CreditBal") = vchs(i).Credit '贷方金额
            ' The signed quantity goes to the debit column when the line has no credit amount, and
            ' to the credit column otherwise. A line carrying both amounts therefore puts its
            ' quantity on the credit side.
            dr("DebitQty") = IIf(vchs(i).Credit = 0, vchs(i).Num, 0)
            dr("CreditQty") = IIf(vchs(i).Credit = 0, 0, vchs(i).Num)
            dr("MakeUser") = vchs(i).Person1 '数据要做替换  “凭证配置文件” 里 map到 "MakeUser" ：制单人
            dr("ProjCode1") = vchs(i).ProjCode1 '科目核算
            dr("ProjCode2") = vchs(i).ProjCode2 '科目核算
            dr("ProjCode3") = vchs(i).ProjCode3 '科目核算
            dr("ProjCode4") = vchs(i).ProjCode4 '科目核算
            dr("ProjCode5") = vchs(i).ProjCode5 '科目核算
            dr("ProjCode6") = vchs(i).ProjCode6 '科目核算
            dr("FX_CurNO") = vchs(i).ForCode    '币种
            dr("FX_CurName") = vchs(i).ForCode    '币种
            dr("FX_Price") = vchs(i).Price    '单价
            dr("FX_Rate") = vchs(i).Exchange    '外币汇率
            dr("FX_UnitID") = vchs(i).Unit    '数量单位
            dr("FX_Amount_s") = vchs(i).ForAmount  '外币发生额
            dtVch.Rows.Add(dr)
        Next
        sql = System.IO.Path.GetTempFileName
        dtVch.WriteXml(sql, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sql)
        dtVch.Clear()
        Return True

    End Function

#End Region

#Region "分割线"

    ''' <summary>
    ''' These workbooks are not read for inventory or wage data, so this override and the ones below
    ''' pass an empty string to TranData.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean

        Return Me.CurrentTransfer.TranData("")
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sql As String = ""
        sql = ""

        Return Me.CurrentTransfer.TranData(sql)

    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Return Me.CurrentTransfer.TranData("")

    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Return Me.CurrentTransfer.TranData("")
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Return Me.CurrentTransfer.TranData("")
    End Function

    Protected Overrides Function TransferICBal() As Boolean

        Return Me.CurrentTransfer.TranData("")

    End Function

    Protected Overrides Function TransferICList() As Boolean
        Return Me.CurrentTransfer.TranData("")
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Return Me.CurrentTransfer.TranData("")
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Return Me.CurrentTransfer.TranData("")
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Return Me.CurrentTransfer.TranData("")
    End Function

#End Region

#Region "分割线"

    ''' <summary>
    ''' No asset category data is read, so an empty string is passed.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Return Me.CurrentTransfer.TranData("")

    End Function

    ''' <summary>
    ''' Writes one card per fixed-asset row read. The asset code fills both the card number and the
    ''' code, closing accumulated depreciation becomes the summed depreciation, and quantity and
    ''' impairment are fixed at 0. An asset that appears in sheets for several periods is written
    ''' once for each.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean

        Dim dr As DataRow
        Dim dtFA As DataTable
        Dim fas As List(Of FA)
        Dim sql As String = ""
        dtFA = New DataTable("FACard") '创建一个表，可以设置表名称，这里目的只是为了创建一个符合要求的DataTable表
        dtFA.Columns.Add("FACate", GetType(String))
        dtFA.Columns.Add("FACardNO", GetType(String))
        dtFA.Columns.Add("FACode", GetType(String))
        dtFA.Columns.Add("FAName", GetType(String))
        dtFA.Columns.Add("FAModel", GetType(String))
        dtFA.Columns.Add("FAUnit", GetType(String))
        dtFA.Columns.Add("FAQty", GetType(String))
        dtFA.Columns.Add("FADate", GetType(String))
        dtFA.Columns.Add("FADeprMethod", GetType(String))
        dtFA.Columns.Add("FAYear", GetType(String))
        dtFA.Columns.Add("FAOrgValue", GetType(String))
        dtFA.Columns.Add("FASumDepr", GetType(String))
        dtFA.Columns.Add("FARate", GetType(String))
        dtFA.Columns.Add("FX_WUseMonths", GetType(String))
        dtFA.Columns.Add("FX_DeprMonths", GetType(String))
        dtFA.Columns.Add("FX_AssetValue", GetType(String))
        dtFA.Columns.Add("FX_AssetDecPreValueT", GetType(String))
        dtFA.Columns.Add("FX_AssetCheckAcct", GetType(String))
        dtFA.Columns.Add("FX_DeprSumCheckAcctv", GetType(String))
        dtFA.Columns.Add("FX_AMiuValueRead", GetType(String))

        fas = CType(CurrentRowItem.ExpPara(Me.FAList), List(Of FA))
        For i As Integer = 0 To fas.Count - 1
            dr = dtFA.NewRow
            dr("FACate") = ""
            dr("FACardNO") = fas.Item(i).FACode   '数据要做替换  “凭证配置文件” 里 map到 "FACardNO"
            dr("FACode") = fas.Item(i).FACode   '数据要做替换  “凭证配置文件” 里 map到 "FACode"
            dr("FAName") = fas.Item(i).FAName   '数据要做替换  “凭证配置文件” 里 map到 "FAName"
            dr("FAModel") = "" '数据要做替换  “凭证配置文件” 里 map到 "FAModel" 可赋予默认值 = "" 资产型号
            dr("FAUnit") = "" '数据要做替换  “凭证配置文件” 里 map到 "FAUnit" 可赋予默认值 = "" 数量单位
            dr("FAQty") = "0"  '数据要做替换  “凭证配置文件” 里 map到 "FAQty" 可赋予默认值 = "" 数量
            dr("FADate") = fas.Item(i).FADate '数据要做替换  “凭证配置文件” 里 map到 "FADate"使用日期
            dr("FADeprMethod") = fas.Item(i).FADeprMethod '数据要做替换  “凭证配置文件” 里 map到 "FADeprMethod" 折旧方式
            dr("FAYear") = fas.Item(i).FAYear '数据要做替换  “凭证配置文件” 里 map到 "FAYear" 使用年限
            dr("FAOrgValue") = fas.Item(i).FAOrgValue '数据要做替换  “凭证配置文件” 里 map到 "FAOrgValue" 资产原值
            dr("FASumDepr") = fas.Item(i).QMLJZJ '数据要做替换  “凭证配置文件” 里 map到 "FASumDepr" 累计折旧
            dr("FARate") = fas.Item(i).FARate '数据要做替换  “凭证配置文件” 里 map到 "FARate" 净残余率
            dr("FX_WUseMonths") = fas.Item(i).FADeprMethod '数据要做替换  “凭证配置文件” 里 map到 "FX_WUseMonths"
            dr("FX_DeprMonths") = "0" '已使用月份
            dr("FX_AssetValue") = fas.Item(i).JZ '资产净值
            dr("FX_AssetDecPreValueT") = "0" '数据要做替换  “凭证配置文件” 里 map到 "FX_AssetDecPreValueT" 减值准备
            ' Account cells may hold a code followed by a space and a name. Only the text before
            ' the first space is kept, so "1601 Equipment" gives "1601".
            If fas.Item(i).FYKM.IndexOf(" ") > -1 Then
                dr("FX_AssetCheckAcct") = Strings.Split(fas.Item(i).FYKM, " ")(0)  '数据要做替换  “凭证配置文件” 里 map到 "FX_AssetCheckAcct" 对应资产科目
            Else
                dr("FX_AssetCheckAcct") = fas.Item(i).FYKM
            End If

            If fas.Item(i).ZJKM.IndexOf(" ") > -1 Then
                dr("FX_DeprSumCheckAcctv") = Strings.Split(fas.Item(i).ZJKM, " ")(0) '数据要做替换  “凭证配置文件” 里 map到 "FX_DeprSumCheckAcctv" 对应累计折旧科目
            Else
                dr("FX_DeprSumCheckAcctv") = fas.Item(i).ZJKM '数据要做替换  “凭证配置文件” 里 map到 "FX_DeprSumCheckAcctv" 对应累计折旧科目
            End If
            dr("FX_AMiuValueRead") = ""                      '备注
            dtFA.Rows.Add(dr) '将数据行加入到表中
        Next
        sql = System.IO.Path.GetTempFileName
        dtFA.WriteXml(sql, XmlWriteMode.WriteSchema) '将表以xml形式写入一个临时文件
        Me.CurrentTransfer.TranData(sql) '执行文件的导出 
        dtFA.Clear()
        Return True


    End Function

    ''' <summary>
    ''' Writes one depreciation row per fixed-asset row, carrying the period from the sheet name,
    ''' the original value, the rate and that month's depreciation.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim dr As DataRow
        Dim dtFADep As DataTable
        Dim fas As List(Of FA)
        Dim sql As String = ""
        dtFADep = New DataTable("FADepreciation") '创建一个表，可以设置表名称，这里目的只是为了创建一个符合要求的DataTable表
        dtFADep.Columns.Add("FAPeriod", GetType(String))
        dtFADep.Columns.Add("FADate", GetType(String))
        dtFADep.Columns.Add("FACardNo", GetType(String))
        dtFADep.Columns.Add("FABegOrgValue", GetType(String))
        dtFADep.Columns.Add("FACurRate", GetType(String))
        dtFADep.Columns.Add("FACurDepr", GetType(String))
        dtFADep.Columns.Add("FAGroup", GetType(String))
        dtFADep.Columns.Add("FAGroupNum", GetType(String))

        fas = CType(CurrentRowItem.ExpPara(Me.FAList), List(Of FA))
        For i As Integer = 0 To fas.Count - 1
            dr = dtFADep.NewRow
            dr("FAPeriod") = fas.Item(i).IntPeriod
            dr("FADate") = fas.Item(i).FADate
            dr("FACardNo") = fas.Item(i).FACode
            dr("FABegOrgValue") = fas.Item(i).FAOrgValue
            dr("FACurRate") = fas.Item(i).FARate
            dr("FACurDepr") = fas.Item(i).MonthZJ
            dr("FAGroup") = ""
            dr("FAGroupNum") = ""
            dtFADep.Rows.Add(dr) '将数据行加入到表中
        Next
        sql = System.IO.Path.GetTempFileName
        dtFADep.WriteXml(sql, XmlWriteMode.WriteSchema) '将表以xml形式写入一个临时文件
        Me.CurrentTransfer.TranData(sql) '执行文件的导出 
        dtFADep.Clear()
        Return True
    End Function
#End Region

#Region "接收主体数据结构"
    ''' <summary>
    ''' One balance row, from any source. Because it is a structure, reading it from a list yields a
    ''' copy, and changes must be written back, as the foreign-currency and quantity readers do.
    ''' Rows built with the parameterless constructor, as in AddBalRow, keep the default source
    ''' value iBal.
    ''' </summary>
    Public Structure Balance

        Public IntPeriod As Integer        '期间
        Public AcctCode As String        '科目代码
        Public AcctName As String        '科目名称
        Public ProjTypeCode1 As String   '核算项目类别
        Public ProjCode1 As String        '项目代码
        Public ProjName1 As String        '项目名称
        Public ProjTypeCode2 As String   '核算项目类别
        Public ProjCode2 As String        '项目代码
        Public ProjName2 As String        '项目名称
        Public ProjTypeCode3 As String   '核算项目类别
        Public ProjCode3 As String        '项目代码
        Public ProjName3 As String        '项目名称
        Public ProjTypeCode4 As String   '核算项目类别
        Public ProjCode4 As String        '项目代码
        Public ProjName4 As String        '项目名称
        Public ProjTypeCode5 As String   '核算项目类别
        Public ProjCode5 As String        '项目代码
        Public ProjName5 As String        '项目名称
        Public ProjTypeCode6 As String   '核算项目类别
        Public ProjCode6 As String        '项目代码
        Public ProjName6 As String        '项目名称
        Public B_D As Double        '期初借方余额（本币）
        Public B_C As Double        '期初贷方余额
        Public D As Double        '本期发生额借
        Public C As Double        '本期发生额贷
        Public E_D As Double        '期末余额借方（本币）
        Public E_C As Double        '期末余额贷方（本币）
        Public Y_D As Double        '本年累计发生额借
        Public Y_C As Double        '本年累计发生额贷
        Public B_WB_D As Double        '外币期初借方余额（外币）
        Public B_WB_C As Double        '外币期初贷方余额
        Public B_Num As Double        '期初数量余额
        Public FX_Acct_SFSLHS As Integer        '是否数量核算 0:否 1：是
        Public FX_Acct_SLHSDW As String        '数量核算单位
        Public FX_Acct_SFQMTH As Integer        '是否期末调汇

        Public FX_Acct_WBBZ As String        '外币币种
        Public FX_BAL_YBQC As Double        '外币期初余额
        Public FX_BAL_LJJF As Double        '本年累计借方（本位币）
        Public FX_BAL_LJDF As Double        '本年累计贷方（本币）
        Public FX_BAL_WBLJJF As Double        '本年累计借方（外币）
        Public FX_BAL_WBLJDF As Double        '本年累计贷方（外币）
        Public FX_BAL_SLLJJF As Double        '数量本年累计借方
        Public FX_BAL_SLLJDF As Double        '数量本年累计贷方


        ''' <summary>
        ''' The only way to set the source, since AcctFrom has no setter.
        ''' </summary>
        Public Sub New(ByVal _v As AcctFrom)
            _AcctFrom = _v
        End Sub

        Private _AcctFrom As AcctFrom
        Public ReadOnly Property AcctFrom As AcctFrom
            Get
                Return _AcctFrom
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' 定义账号结构，用于接收数据
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure Account
        ''' <summary>
        ''' Fields of one account-list row, with listcode holding the item types in slot order. A
        ''' default Account, as GetOutAccount returns on a miss, has every string and listcode set
        ''' to Nothing.
        ''' </summary>
        Dim AcctCode As String '科目编码
        Dim AcctName As String '科目名称
        Dim AcctDC As String '科目方向
        Dim AcctLB As String '科目类别
        Dim fzhs As String '辅助核算
        Dim wb As String      '外币币种
        Dim sldw As String      '默认数量单位
        Dim isslhs As Boolean      '是否数量核算
        Dim listcode As List(Of String)      '核算项目
    End Structure

    ''' <summary>
    ''' Source tags for Balance rows: 0 for the balance sheet, then vouchers, quantity sheets and
    ''' foreign-currency sheets.
    ''' </summary>
    Public Enum AcctFrom As Integer
        iBal = 0
        iVch = 1
        iQty = 2
        iWB = 3
    End Enum

    ''' <summary>
    ''' 定义凭证结构，用于接收数据
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure Vch
        ''' <summary>
        ''' One voucher line. AddVchRow stores Num and ForAmount already signed by the account's
        ''' direction. VchDate stays raw text, and its characters 5 to 6 are read as the month.
        ''' </summary>
        Dim VchNO As String '凭证号 
        Dim VchDate As String '凭证日期 
        Dim AttachCount As Integer '附单据数 
        Dim Summary As String '数据要做替换  “凭证配置文件” 里 map到 "Summary"  摘要 
        Dim AcctCode As String '科目编码 
        Dim AcctName As String '科目名称 
        Dim Debit As Double '借方发生额 
        Dim Credit As Double '贷方发生额 

        Dim ProjName1 As String '科目核算项目
        Dim ProjCode1 As String '科目核算项目
        Dim ProjName2 As String '科目核算项目
        Dim ProjCode2 As String '科目核算项目
        Dim ProjName3 As String '科目核算项目
        Dim ProjCode3 As String '科目核算项目
        Dim ProjName4 As String '科目核算项目 
        Dim ProjCode4 As String '科目核算项目 
        Dim ProjName5 As String '科目核算项目 
        Dim ProjCode5 As String '科目核算项目 
        Dim ProjName6 As String '科目核算项目 
        Dim ProjCode6 As String '科目核算项目 
        Dim Num As Double '数量 
        Dim Unit As String '数量单位 
        Dim Price As Double '单价 
        Dim ForCode As String '数据要做替换  “凭证配置文件” 里 map到 "ForCode" 外币编码（可能为中文） 
        Dim ForAmount As Double '数据要做替换  “凭证配置文件” 里 map到 "ForAmount"   外币发生额 
        Dim Exchange As Double '数据要做替换  “凭证配置文件” 里 map到 "Exchange"  外币汇率 
        Dim Person1 As String '制单人 
        Dim Person2 As String '审批人 
    End Structure

    ''' <summary>
    ''' 定义固定资产结构，用于接收数据
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure FA
        ''' <summary>
        ''' One fixed-asset row as AddFA reads it, tagged with the period from its sheet name.
        ''' </summary>
        Dim IntPeriod As Integer '数据要做替换  “凭证配置文件” 里 map到 "FACard.FAPeriod"
        Dim FACode As String '数据要做替换  “凭证配置文件” 里 map到 "FACard.FACode" 资产编码 
        Dim FAName As String '数据要做替换  “凭证配置文件” 里 map到 "FACard.FAName" 资产名称 
        Dim FADate As String '数据要做替换  “凭证配置文件” 里 map到 "FACard.FADate" 使用日期 
        Dim FAOrgValue As Double '数据要做替换  “凭证配置文件” 里 map到 "FACard.FAOrgValue" 资产原值 
        Dim FAYear As Integer '数据要做替换  “凭证配置文件” 里 map到 "FACard.FAYear" 使用年限 
        Dim FADeprMethod As String '数据要做替换  “凭证配置文件” 里 map到 "FACard.FADeprMethod" 折旧方式 
        Dim FARate As Double '数据要做替换  “凭证配置文件” 里 map到 "FACard.FARate" 净残余率，如果是数值，要带一个符号 
        Dim QCLJZJ As Double '期初累计折旧 
        Dim JZ As Double '净值 
        Dim MonthZJ As Double '本月折旧 
        Dim QMLJZJ As Double '数据要做替换  “凭证配置文件” 里 map到 "FACard.FASumDepr" 期末累计折旧 
        Dim FYKM As String '数据要做替换  “凭证配置文件” 里 map到 "FACard.FACheckAcct" 对应资产科目
        Dim ZJKM As String '数据要做替换  “凭证配置文件” 里 map到 "FACard.FADeprSumCheckAcct" 对应累计折旧科目 
        Dim RLDate As String '日期
    End Structure

    ''' <summary>
    ''' One foreign-currency row: the 原币 fields hold original-currency amounts and the 本位币 fields
    ''' local amounts. The year-to-date fields stay 0 when no 本年累计发生额 header is found.
    ''' </summary>
    Public Structure Foreigncurrency

        Dim IntPeriod As Integer '期间段 
        Dim KMDM As String  '科目编码
        Dim KMMC As String  '科目名称
        Dim BZ As String '币种
        Dim QCJFYB As Double '期初借方余额（原币）
        Dim QCJFBWB As Double '期初借方余额（本位币）
        Dim QCDFYB As Double '期初贷方余额（原币）
        Dim QCDFBWB As Double  '期初贷方余额（本位币）
        Dim BQJFYB As Double '本期借方发生额（原币）
        Dim BQJFBWB As Double '本期借方发生额（本位币）
        Dim BQDFYB As Double '本期贷方发生额（原币）
        Dim BQDFBWB As Double  '本期贷方发生额（本位币）
        Dim BNJFYBLJ As Double '本年累计借方发生额（原币）
        Dim BNJFBWBLJ As Double '本年累计借方发生额（本位币）
        Dim BNDFYBLJ As Double '本年累计贷方发生额（原币）
        Dim BNDFBNWLJ As Double '本年累计贷方发生额合计（本位币）
        Dim QMJFYB As Double '期末借方余额（原币）
        Dim QMJFBWB As Double '期末借方余额（本位币）
        Dim QMDFYB As Double '期末贷方余额（原币）
        Dim QMDFBWB As Double '期末贷方余额（本位币）

    End Structure

    ''' <summary>
    ''' One quantity row. Opening and closing amounts are split into debit and credit by the
    ''' direction text, and the receipt and issue fields hold the debit and credit activity.
    ''' </summary>
    Public Structure QtyBal
        Dim IntPeriod As Integer '期间段 
        Dim KMDM As String '科目编码 
        Dim KMMC As String  '科目名称
        Dim JLDW As String  '计量单位
        Dim QCSL As Double   '期初数量
        Dim QCDJ As Double  '期初单价
        Dim QCJF As Double  '期初借方
        Dim QCDF As Double  '期初贷方
        Dim BQRKSL As Double  '本期入库数量
        Dim BQRKJE As Double  '本期入库金额
        Dim BQCKSL As Double  '本期出库数量
        Dim BQCKJE As Double  '本期出库金额
        Dim BNRKSL As Double  '本年入库数量
        Dim BNRKJE As Double  '本年入库金额
        Dim BNCKSL As Double  '本年出库数量
        Dim BNCKJE As Double  '本年出库金额
        Dim QMSL As Double  '期末数量
        Dim QMDJ As Double  '期末单价
        Dim QMJF As Double  '期末借方
        Dim QMDF As Double  '期末贷方
    End Structure
#End Region

End Class
