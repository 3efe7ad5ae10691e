' Reads accounting data held in Excel .xls workbooks (balance sheets, account tables,
' foreign-currency and quantity ledgers, vouchers and fixed-asset lists) and passes it on as
' XML-serialised DataTables through the LibFinCollect framework. GetAccounts scans the selected
' files for balance sheets and creates one FinRowItem per company and year, each carrying empty
' typed lists in its ExpPara under the key constants. CustomizeDataRow then fills those lists for
' the current item. It reads the account table first, because the later readers look accounts up
' in it and merge into rows already in the balance list. The Transfer methods that build tables
' read the filled lists back, write each DataTable with its schema to a temporary file and hand
' the path to CurrentTransfer.TranData.
Imports System.IO

Imports Core
Imports Std


''' <summary>
''' Plugs into LibFinCollect by overriding its identification, period and transfer hooks. The hooks
''' share state through CurrentRowItem.ExpPara and CurrentMainConfig.MainConn. Apart from startP,
''' the class keeps no state in fields of its own.
''' </summary>
Public Class DZF_Excel
    Inherits LibFinCollect

#Region "存放变量"

    ''' <summary>
    ''' Start month last computed by GetPeriods. It defaults to 1 and is overwritten unconditionally
    ''' on every GetPeriods call, so it reflects whichever company-year was processed last.
    ''' </summary>
    Dim startP As Integer = 1

    ''' <summary>
    ''' Keys of the per-item lists in FinRowItem.ExpPara. GetAccounts adds an empty list under each
    ''' key, the Read and Add methods append to them for CurrentRowItem, and the Transfer methods
    ''' read them back. Any new list needs a matching Add in GetAccounts before a reader fetches it
    ''' with CType on ExpPara.Item.
    ''' </summary>
    Const VchList As String = "VchList"
    Const BalList As String = "BalList"
    Const FAList As String = "FAList"


    ''' <summary>
    ''' TotalAccountCode lists every account code that already has a row in the balance list. The
    ''' voucher reader uses it to decide whether to add a row, and the foreign-currency reader uses
    ''' it to decide between adding and updating one.
    ''' </summary>
    Const TotalAccountCode As String = "TotalAccountCode"
    Const AccountList As String = "AccountList"
    Const ForeigncurrencyList As String = "ForeigncurrencyList"
    Const QtyBalList As String = "QtyBalList"


#End Region

#Region "识别与账表数据"
    ''' <summary>
    ''' Sets the main data source to Excel with blank credentials and offers an .xls file filter.
    ''' Later code treats ConnectParamter.DataBase as a ';'-separated list of selected file paths.
    ''' </summary>
    Protected Overrides Sub Initial()
        '说明：选自定义数据源
        With CurrentMainConfig
            .DataBaseType = Core.DataProvider.DbCate.iEXCEL
            .ConnectParamter.User = ""
            .ConnectParamter.Password = ""
            ' Only .xls is offered, which matches the Excel 8.0 extended properties GetAccounts
            ' uses to open the files.
            .ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "*.xls", True))
        End With
    End Sub

    '自动获取账表
    Protected Overrides Function AutoGet() As Boolean
        ' Returns False in every case, so nothing here locates workbooks by itself.
        Return False
    End Function

    '定义安装参数
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        ' No installation search parameters are defined, so the empty list is returned as is.
        Dim result As New List(Of SearchParameter)
        Return result
    End Function

    '获取单位信息
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        ' Builds the list of company-years to collect. For every selected file it lists the sheets
        ' and keeps balance sheets whose name contains 发生额及余额表 but neither 数量 nor 外币. It reads
        ' their first ten rows to find the company (a cell containing 公司：) and the year and month
        ' (a cell containing 期间：). Each distinct company and year yields one FinRowItem, and a
        ' call that finds none throws.
        Dim TArray As DataTable
        Dim result As New List(Of FinRowItem)
        Dim hasReadYearList As New List(Of String)

        Dim TArray2 As DataTable
        Dim dr As FinRowItem
        Dim compName As String
        Dim tempStr As String = ""

        GetAccounts = result
        ' HDR=NO makes the first sheet row data rather than column names, which is why every
        ' reader finds headers by scanning cell text. IMEX=1 asks the Excel driver to read
        ' mixed-type columns as text. The readers later derive per-file providers from this
        ' MainConn.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")

        ' ConnectParamter.DataBase holds the selected paths separated by ';'. Every reader in this
        ' class splits it the same way and tests each path on its own.
        Dim arr() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To arr.Length - 1

            ' MainConn is reassigned to a provider derived from it for the path arr(i), and the
            ' sheet list below comes from that provider.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.iTableChanged, arr(i))
            TArray = SQLOperator.GetTables(CurrentMainConfig.MainConn, "")
            If Common.CheckEmpty(TArray) Then Continue For

            For Each row As DataRow In TArray.Rows
                Dim tableName As String = row("TABLE_NAME")
                ' Like with '*…*' matches the text anywhere in the sheet name. The quantity and
                ' foreign-currency variants are excluded next because ReadQtyBall and
                ' ReadForeigncurrency handle those sheets.
                If Not tableName Like "*发生额及余额表*" Then
                    Continue For
                End If
                '排除数量外币余额表
                If tableName.IndexOf("数量") > -1 OrElse tableName.IndexOf("外币") > -1 Then
                    Continue For
                End If
                ' Only ten rows are fetched, which is enough for the title block. Any ']' in the
                ' name is doubled so the sheet name stays inside the bracketed identifier.
                CurrentMainConfig.MainConn.CommandText = "select Top 10 * from [" & tableName.Replace("]", "]]") & "]"
                TArray2 = CurrentMainConfig.MainConn.GetDataTable

                ' A sheet with fewer than five rows is not considered a balance sheet and is
                ' skipped.
                If Not Common.CheckEmpty(TArray2) AndAlso TArray2.Rows.Count >= 5 Then
                Else
                    Continue For
                End If

                tempStr = ""
                Dim miPeriod As Integer = 0
                Dim miMonth As Integer = 0
                '20170308 增加前5行必有以下数据，不然则表格式错误
                For iRow As Integer = 0 To TArray2.Rows.Count - 1
                    ' Rows 0 through 5 are scanned (the check fires at row 6), so the company and
                    ' period cells must sit in the first six rows. The first match of each kind
                    ' wins.
                    If iRow > 5 Then Exit For
                    '查找账套名称
                    For iCol As Integer = 0 To TArray2.Columns.Count - 1
                        compName = CStr(Common.FormatValue(TArray2.Rows(iRow).Item(iCol)))
                        If tempStr = "" AndAlso compName.IndexOf("公司：") > -1 Then
                            tempStr = compName.Replace("公司：", "").Trim
                        End If
                        '判断是第一不要判断年月，请表在年月第二行的情况。
                        If miPeriod = 0 AndAlso compName.IndexOf("期间：") > -1 Then
                            ' The year is the four characters after a leading 期间： and the month is
                            ' the two characters starting at index 9. The label must therefore
                            ' begin the cell, and the text must reach index 10. For a cell
                            ' 期间：2021年第03期 this gives 2021 and 3. Val stops at the first non-digit
                            ' and yields 0 on text, and then later cells keep being tried.
                            miPeriod = Val(compName.Substring(3, 4))
                            miMonth = Val(compName.Substring(9, 2))
                        End If
                    Next
                Next

                ' Without a company name the sheet cannot be assigned to an item, so it is
                ' ignored.
                If tempStr = "" Then
                    Continue For
                End If
                ' Fallback when no period cell was found: the year is read from the file name,
                ' four characters after 余额表_. For 发生额及余额表_2021.xls the name is 12 characters, 余额表_
                ' starts at index 4, 12 ≥ 4 + 8 holds, and Substring(8, 4) gives 2021. The month
                ' stays 0, which GetPeriods turns into 1. Non-digits in those positions make CType
                ' throw.
                If miPeriod = 0 Then
                    Dim sheetName As String = IO.Path.GetFileNameWithoutExtension(arr(i))
                    If sheetName.IndexOf("余额表_") > -1 AndAlso sheetName.Length >= sheetName.IndexOf("余额表_") + 8 Then
                        miPeriod = CType(sheetName.Substring(sheetName.IndexOf("余额表_") + 4, 4), Integer)
                    End If
                End If
                If miPeriod = 0 Then
                    Continue For
                End If
                ' Company and year are joined without a separator as the dedupe key, so several
                ' monthly sheets of one company-year yield one item. Its StartPeriod is the month
                ' of the first such sheet met in file and sheet order.
                If hasReadYearList.Contains(tempStr & miPeriod) Then
                    Continue For
                Else
                    hasReadYearList.Add(tempStr & miPeriod)
                End If

                ' The month is kept in the item's ExpPara, so GetPeriods uses the month of the
                ' company-year being processed.

                dr = New FinRowItem
                dr.ExpPara.Add("StartPeriod", miMonth)
                dr.Code = ""
                dr.Name = tempStr
                dr.CompanyName = tempStr

                '凭证
                dr.ExpPara.Add(VchList, New List(Of Vch))
                '科目余额
                dr.ExpPara.Add(BalList, New List(Of Balance))
                '固定资产
                dr.ExpPara.Add(FAList, New List(Of FA))

                ' These lists are created here too because the readers fetch them with CType on
                ' ExpPara.Item and append to them without checking that they exist.
                dr.ExpPara.Add(TotalAccountCode, New List(Of String))
                dr.ExpPara.Add(AccountList, New List(Of Account))
                dr.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
                dr.ExpPara.Add(QtyBalList, New List(Of QtyBal))

                ' The listed item carries YearEnd 1, and CustomizeDataRow resets it to 0. Year
                ' takes the four-digit value parsed into miPeriod.
                dr.YearEnd = 1
                dr.Year = miPeriod
                result.Add(dr)

            Next
        Next

        ' No usable balance sheet in any selected file is reported as an exception rather than
        ' returned as an empty list.
        If result.Count = 0 Then
            Throw New Exception("读取账套信息失败，选择文件中未发现科目余额表或格式有误！")
        End If

        GetAccounts = result
    End Function

    '获取单位名称
    Protected Overrides Function GetCompanyName() As String
        ' Returns an empty name; each FinRowItem built by GetAccounts carries its own company name
        ' instead.
        Return ""
    End Function

    '获取会计年度
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        ' The only year offered is the single year GetAccounts parsed for the current item.
        GetYears = New List(Of Integer)
        GetYears.Add(CurrentRowItem.Year)

    End Function

    '获取会计期间
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        ' Periods run from the stored start month to 12. A StartPeriod of 4 gives 4 to 12, nine
        ' periods. A stored 0 (month not parsed) becomes 1 and gives all twelve. A value above 12
        ' leaves the list empty.
        GetPeriods = New List(Of Integer)
        startP = CType(CurrentRowItem.ExpPara("StartPeriod"), Integer)
        If startP = 0 Then startP = 1
        For i As Integer = startP To 12
            GetPeriods.Add(i)
        Next

    End Function

    Protected Overrides Sub CustomizeDataRow(ByRef r As Std.FinRowItem)
        ' Base defaults are applied first and then overridden. AcctInfo_CurrentMonth starts at 1
        ' here, and AddVchRow raises it to the highest voucher month read.
        MyBase.CustomizeDataRow(r)
        r.YearEnd = 0
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = r.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = r.Year

        '客户的科目余额表只用于查看，但是需要知道科目的类型，需要用到科目表
        '只要有科目表即可，有余额最好，没有余额，只是不做科目期初
        '可以自己先读科目余额
        ReadAccount()
        ' Order matters here. ReadAccount has already loaded the account list, which AddBalRow
        ' needs to resolve auxiliary rows and the foreign-currency handler needs to filter
        ' accounts. Balance rows must exist before the quantity and foreign-currency readers run,
        ' because those readers update matching balance rows instead of adding new ones.
        ReadBal()
        ReadQtyBall()

        ' Vouchers are read after the balances so AddVchRow can take units from existing balance
        ' rows and add opening rows only for accounts the balance sheet lacked.
        ' ReadForeigncurrency runs afterwards, so it also updates those voucher-created rows.
        ReadVch()
        ReadForeigncurrency()
        ReadFA()
        '读科目表
        If CType(CurrentRowItem.ExpPara.Item(AccountList), List(Of Account)).Count = 0 Then
            ' The account table is required because TransferAccount and TransferBalance need each
            ' account's category and direction. With no account rows the item is rejected, even
            ' though the other lists have already been filled.
            Throw New Exception("选择文件中未发现科目表或格式有误！")
        End If

    End Sub

    '将表中数据保存到数据集中
    '获取余额表设置
    Private Sub ReadBal()
        ' Loads the current item's balance-sheet rows. Both the file path and the sheet name must
        ' contain 发生额及余额表, quantity and foreign-currency sheets are excluded, and the title block
        ' must name the current company and year. Columns are located from header labels. The rows
        ' of the first sheet that gets past the title checks go through AddBalRow, and then the
        ' method returns.
        Dim curDs As Core.DataProvider
        Dim curTArr1, curTArr2 As DataTable
        Dim tempStr As String
        Dim iPeriod, miMonth As Integer
        Dim compName As String
        Dim hasReadYearList As New List(Of String)
        Dim dict As New Dictionary(Of String, Integer)

        tempStr = ""

        Dim arr() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For r As Integer = 0 To arr.Length - 1
            ' The path is filtered here in addition to the sheet-name test that GetAccounts also
            ' applies.
            If Not arr(r) Like "*发生额及余额表*" Then Continue For

            ' A provider for this file is derived from MainConn and used only within this reader.
            curDs = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.iTableChanged, arr(r))
            curTArr1 = SQLOperator.GetTables(curDs, "")

            If Common.CheckEmpty(curTArr1) Then Continue For

            For iTable As Integer = 0 To curTArr1.Rows.Count - 1
                Dim tableName As String = curTArr1.Rows(iTable).Item("TABLE_NAME")
                If Not tableName Like "*发生额及余额表*" Then
                    Continue For
                End If
                '排除数量外币余额表
                If tableName.IndexOf("数量") > -1 OrElse tableName.IndexOf("外币") > -1 Then
                    Continue For
                End If

                curDs.CommandText = "select * from [" & tableName.Replace("]", "]]") & "]"
                curTArr2 = curDs.GetDataTable
                ' Four rows are required here, one fewer than GetAccounts demands.
                If Not Common.CheckEmpty(curTArr2) AndAlso curTArr2.Rows.Count >= 4 Then
                Else
                    Continue For
                End If

                tempStr = ""
                iPeriod = 0
                miMonth = 0
                '20170308 增加前5行必有以下数据，不然则表格式错误
                For iRow As Integer = 0 To curTArr2.Rows.Count - 1
                    ' Same title scan as in GetAccounts: rows 0 to 5, where the first 公司： cell
                    ' gives the company and the first parsable 期间： cell gives the year and month.
                    If iRow > 5 Then Exit For
                    '查找账套名称
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        compName = CStr(Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)))
                        If tempStr = "" AndAlso compName.IndexOf("公司：") > -1 Then
                            tempStr = compName.Replace("公司：", "").Trim
                        End If
                        '判断是第一不要判断年月，请表在年月第二行的情况。
                        If iPeriod = 0 AndAlso compName.IndexOf("期间：") > -1 Then
                            iPeriod = Val(compName.Substring(3, 4))
                            miMonth = Val(compName.Substring(9, 2))
                        End If
                    Next
                Next

                If tempStr = "" Then
                    Continue For
                End If

                ' Same file-name fallback for the year as in GetAccounts; the month stays 0 on
                ' this path.
                If iPeriod = 0 Then
                    Dim sheetName As String = IO.Path.GetFileNameWithoutExtension(arr(r))
                    If sheetName.IndexOf("余额表_") > -1 AndAlso sheetName.Length >= sheetName.IndexOf("余额表_") + 8 Then
                        iPeriod = CType(sheetName.Substring(sheetName.IndexOf("余额表_") + 4, 4), Integer)
                    End If
                End If

                If iPeriod = 0 Then '未发现关键年月，则可能是格式出错，继续下一个Sheet
                    Continue For
                End If
                ' Only a sheet whose title names the current item's company and year is used. The
                ' company text is compared exactly after the 公司： prefix is removed and the rest
                ' trimmed.
                If tempStr = CurrentRowItem.CompanyName AndAlso iPeriod = CurrentRowItem.Year Then
                Else
                    Continue For
                End If
                ' Any sheet that gets past this point ends the method, either by loading its rows
                ' below or by leaving at a missing column.
                If hasReadYearList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth) Then
                    Continue For
                Else
                    hasReadYearList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth)
                End If

                ' Each key holds a column index, with -1 meaning not found. Pairs such as B_D and
                ' B_C are a debit column and the credit column immediately to its right.
                dict = New Dictionary(Of String, Integer)
                dict.Add("AcctCode", -1) : dict.Add("AcctName", -1)
                dict.Add("QCSL", -1) : dict.Add("B_D", -1)
                dict.Add("B_C", -1) : dict.Add("D", -1)
                dict.Add("C", -1) : dict.Add("E_D", -1)
                dict.Add("E_C", -1) : dict.Add("Y_D", -1) : dict.Add("Y_C", -1)


                '要循环查找标题 科目编码 等
                For iRow As Integer = 2 To curTArr2.Rows.Count - 1
                    ' Headers are searched in rows 2 to 10. The search stops at the start of the
                    ' row after the one where the closing pair (E_C) was found, so every label
                    ' must appear in that row or above.
                    If iRow > 10 Then Exit For
                    If dict.Item("E_C") <> -1 Then Exit For '定义过一次就退出循环
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        tempStr = Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)).ToString.Trim
                        '如果有相同的标题，则标记列位置  科目编码  科目名称  期初余额   本期发生额  期末余额  本年累计发生额     
                        If tempStr = "科目编码" AndAlso dict.Item("AcctCode") = -1 Then dict.Item("AcctCode") = iCol
                        If tempStr = "科目名称" AndAlso dict.Item("AcctName") = -1 Then dict.Item("AcctName") = iCol

                        ' A block label counts only when the cell directly below it reads 借方, and
                        ' the credit column is then taken as the next column. With 期初余额 in column
                        ' 2 and 借方 under it, B_D = 2 and B_C = 3. Because the row below is read,
                        ' the label row must not be the last row.
                        If tempStr = "期初余额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方" AndAlso dict.Item("B_D") = -1 Then
                            dict.Item("B_D") = iCol
                            dict.Item("B_C") = iCol + 1
                        End If
                        '20170308 第一列查找标题，记录列数
                        If tempStr = "本期发生额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方" AndAlso dict.Item("D") = -1 Then
                            dict.Item("D") = iCol
                            dict.Item("C") = iCol + 1
                        End If
                        If tempStr = "期末余额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方" AndAlso dict.Item("E_D") = -1 Then
                            dict.Item("E_D") = iCol
                            dict.Item("E_C") = iCol + 1

                        End If

                        If tempStr = "本年累计发生额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方" AndAlso dict.Item("Y_D") = -1 Then
                            dict.Item("Y_D") = iCol
                            dict.Item("Y_C") = iCol + 1
                        End If

                    Next
                Next

                ' A missing column ends the whole read, so later sheets and files are not tried.
                If dict.Item("AcctCode") = -1 Then Exit Sub
                If dict.Item("AcctName") = -1 Then Exit Sub
                If dict.Item("B_D") = -1 Then Exit Sub
                If dict.Item("B_C") = -1 Then Exit Sub
                If dict.Item("D") = -1 Then Exit Sub
                If dict.Item("C") = -1 Then Exit Sub
                If dict.Item("E_D") = -1 Then Exit Sub
                If dict.Item("E_C") = -1 Then Exit Sub
                If dict.Item("Y_D") = -1 Then Exit Sub
                If dict.Item("Y_C") = -1 Then Exit Sub

                ' Data is fed from row 2 onward, and header rows among them are dropped by
                ' AddBalRow's checks. miMonth, not the year, becomes each row's IntPeriod.
                For iRow As Integer = 2 To curTArr2.Rows.Count - 1
                    AddBalRow(dict, miMonth, curTArr2.Rows(iRow))
                Next
                ' Only one sheet is loaded per call; the method returns here.
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' Turns one balance-sheet row into a Balance, appends it to the item's balance list and
    ''' records its account code in TotalAccountCode. A code containing '_' marks an
    ''' auxiliary-accounting row. Such a row is attached to its parent account, and each further
    ''' code segment becomes a project code whose type comes from the parent account's list of
    ''' auxiliary types.
    ''' </summary>
    Private Sub AddBalRow(dictIndex As Dictionary(Of String, Integer), iPeriod As Integer, ByVal dr As DataRow)
        Dim rowdata As New Balance
        Dim dc As Account
        Dim dc2 As Account
        Dim arr As String()
        Dim arrProj As String()
        Dim arrLen As String()
        Dim project As String

        ' Rows with no code or no name are ignored, and the second test drops repeated header rows
        ' labelled 科目编码.
        If Common.FormatValue(dr(dictIndex("AcctCode"))) = "" OrElse Common.FormatValue(dr(dictIndex("AcctName"))) = "" Then Exit Sub
        If Common.FormatValue(dr(dictIndex("AcctCode"))) = "科目编码" Then Exit Sub

        With rowdata
            .IntPeriod = iPeriod
            .AcctCode = CStr(Common.FormatValue(dr(dictIndex("AcctCode"))))
            .AcctName = CStr(Common.FormatValue(dr(dictIndex("AcctName"))))

            ' code keeps the raw cell value even after AcctCode is replaced by the parent code.
            ' GetOutBalance and the quantity reader match on code, so they find auxiliary rows by
            ' their full code.
            .code = CStr(Common.FormatValue(dr(dictIndex("AcctCode"))))
            '期初余额
            .B_D = CDbl(Common.FormatValue(dr(dictIndex("B_D")), Enums.iDataFormat.iNumber))
            .B_C = CDbl(Common.FormatValue(dr(dictIndex("B_C")), Enums.iDataFormat.iNumber))
            '发生额
            .D = CDbl(Common.FormatValue(dr(dictIndex("D")), Enums.iDataFormat.iNumber))
            .C = CDbl(Common.FormatValue(dr(dictIndex("C")), Enums.iDataFormat.iNumber))
            '期末
            .E_D = CDbl(Common.FormatValue(dr(dictIndex("E_D")), Enums.iDataFormat.iNumber))
            .E_C = CDbl(Common.FormatValue(dr(dictIndex("E_C")), Enums.iDataFormat.iNumber))
            '本年累计发生额

            If dictIndex.Item("Y_D") <> -1 Then .Y_D = CDbl(Common.FormatValue(dr(dictIndex("Y_D")), Enums.iDataFormat.iNumber))
            If dictIndex.Item("Y_C") <> -1 Then .Y_C = CDbl(Common.FormatValue(dr(dictIndex("Y_C")), Enums.iDataFormat.iNumber))

            .B_Num = 0
            .FX_Acct_SFSLHS = 0
            .FX_Acct_SLHSDW = ""
            .FX_BAL_SLLJDF = 0
            .FX_BAL_SLLJJF = 0
            ' Example: a row with code 1122_C01 and name 应收账款_客户甲, where account 1122 is named
            ' 应收账款 and has listcode [KH]. The name split leaves 客户甲, and the code splits into
            ' [1122, C01]. This gives ProjTypeCode1 = KH, ProjCode1 = C01 and ProjName1 = 客户甲, and
            ' AcctCode and AcctName become 1122 and 应收账款.
            If .AcctCode.IndexOf("_") > -1 Then

                ' The parent account must be in the account list, with at least as many auxiliary
                ' types as the code has segments after the first, because listcode is indexed by
                ' segment position. A missing parent yields a blank Account whose listcode is
                ' Nothing.
                dc2 = GetOutAccount(.AcctCode.Substring(0, .AcctCode.IndexOf("_")))
                ' Splitting on the parent name plus '_' and keeping the last piece strips the
                ' parent prefix. The remainder is split on '_' below so its pieces line up with
                ' the code segments.
                arrProj = Split(.AcctName, dc2.AcctName & "_")

                project = arrProj(arrProj.Length - 1)
                ' RemoveEmptyEntries drops empty pieces, so doubled or trailing underscores
                ' produce no empty project entries.
                arrLen = project.Split(New [String]() {"_"}, StringSplitOptions.RemoveEmptyEntries)
                arr = .AcctCode.Split(New [String]() {"_"}, StringSplitOptions.RemoveEmptyEntries)
                If arr.Length > 1 Then

                    .ProjTypeCode1 = dc2.listcode(0)
                    .ProjCode1 = arr(1)
                    .ProjName1 = arrLen(0)
                End If
                If arr.Length > 2 Then
                    .ProjTypeCode2 = dc2.listcode(1)
                    .ProjCode2 = arr(2)
                    .ProjName2 = arrLen(1)
                End If
                If arr.Length > 3 Then
                    .ProjTypeCode3 = dc2.listcode(2)
                    .ProjCode3 = arr(3)
                    .ProjName3 = arrLen(2)
                End If
                If arr.Length > 4 Then
                    .ProjTypeCode4 = dc2.listcode(3)
                    .ProjCode4 = arr(4)
                    .ProjName4 = arrLen(3)
                End If
                If arr.Length > 5 Then
                    .ProjTypeCode5 = dc2.listcode(4)
                    .ProjCode5 = arr(5)
                    .ProjName5 = arrLen(4)
                End If
                If arr.Length > 6 Then
                    .ProjTypeCode6 = dc2.listcode(5)
                    .ProjCode6 = arr(6)
                    .ProjName6 = arrLen(5)
                End If
                '返回的科目还有辅助信息（存储在下级科目里面
                .AcctCode = dc2.AcctCode
                .AcctName = dc2.AcctName
            Else
                ' A plain account code keeps its own code and name; only the quantity unit is
                ' taken from the account entry.
                dc = GetOutAccount(.AcctCode)
                .FX_Acct_SLHSDW = dc.sldw
            End If

            .FX_Acct_WBBZ = ""
            ' Cumulative amounts before the current period are the yearly totals minus this
            ' period's movement. A yearly debit of 500 with 120 in the period gives FX_BAL_LJJF =
            ' 380.
            If dictIndex.Item("Y_D") <> -1 Then
                .FX_BAL_LJJF = .Y_D - .D
            Else
                .FX_BAL_LJJF = 0
            End If
            If dictIndex.Item("Y_C") <> -1 Then
                .FX_BAL_LJDF = .Y_C - .C
            Else
                .FX_BAL_LJDF = 0
            End If
            .FX_BAL_YBQC = 0
            .FX_BAL_WBLJJF = 0
            .FX_BAL_WBLJDF = 0

            ' TotalAccountCode is kept free of duplicates here, while each row that passed the
            ' checks goes into the balance list. For auxiliary rows the code recorded is the
            ' parent code.
            If Not CType(CurrentRowItem.ExpPara.Item(TotalAccountCode), List(Of String)).Contains(.AcctCode) Then
                CType(CurrentRowItem.ExpPara.Item(TotalAccountCode), List(Of String)).Add(.AcctCode)
            End If
            CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance)).Add(rowdata)

        End With

    End Sub

    '获取科目表
    '获取科目设置
    Private Sub ReadAccount()
        ' Loads the current company's account table. The path must contain both 会计科目表 and the
        ' company name, and the sheet name must contain 会计科目表. A sheet missing a required column
        ' is passed over. The rows of the first sheet with all required columns go through
        ' AddAccountRow, and then the method returns.
        Dim curDs As Core.DataProvider
        Dim curTArr1, curTArr2 As DataTable
        Dim tempStr As String
        Dim dict As New Dictionary(Of String, Integer)

        tempStr = ""

        Dim arr() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For r As Integer = 0 To arr.Length - 1
            If Not arr(r) Like "*会计科目表*" Then Continue For
            ' The company name only has to appear somewhere in the path, for example in the file
            ' name.
            If Not arr(r).Contains(CurrentRowItem.CompanyName) Then Continue For

            curDs = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.iTableChanged, arr(r))
            curTArr1 = SQLOperator.GetTables(curDs, "")

            If Common.CheckEmpty(curTArr1) Then Continue For

            For iTable As Integer = 0 To curTArr1.Rows.Count - 1
                Dim tableName As String = curTArr1.Rows(iTable).Item("TABLE_NAME")
                If Not tableName Like "*会计科目表*" Then
                    Continue For
                End If

                curDs.CommandText = "select * from [" & tableName.Replace("]", "]]") & "]"
                curTArr2 = curDs.GetDataTable
                If Not Common.CheckEmpty(curTArr2) AndAlso curTArr2.Rows.Count >= 4 Then
                Else
                    Continue For
                End If


                dict = New Dictionary(Of String, Integer)
                dict.Add("AcctCode", -1) : dict.Add("AcctName", -1)
                dict.Add("AcctDC", -1)
                dict.Add("AcctLB", -1)
                dict.Add("isslhs", -1)
                dict.Add("FZHS", -1)
                dict.Add("KMCC", -1)
                dict.Add("WBBZ", -1)
                dict.Add("WBDM", -1)

                '要循环查找标题 科目编码 等
                For iRow As Integer = 0 To curTArr2.Rows.Count - 1
                    ' Headers are looked for in rows 0 to 10. The search ends at the row after the
                    ' one holding 科目方向, so all labels must be in that row or above.
                    If iRow > 10 Then Exit For
                    If dict.Item("AcctDC") <> -1 Then Exit For '定义过一次就退出循环
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        tempStr = Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)).ToString.Trim
                        '如果有相同的标题，则标记列位置
                        '科目编码  科目名称  科目方向 科目类型
                        If tempStr = "科目编码" AndAlso dict.Item("AcctCode") = -1 Then dict.Item("AcctCode") = iCol
                        If tempStr = "科目名称" AndAlso dict.Item("AcctName") = -1 Then dict.Item("AcctName") = iCol
                        If tempStr = "科目方向" AndAlso dict.Item("AcctDC") = -1 Then dict.Item("AcctDC") = iCol
                        If tempStr = "科目类型" AndAlso dict.Item("AcctLB") = -1 Then dict.Item("AcctLB") = iCol
                        If tempStr = "科目层次" AndAlso dict.Item("KMCC") = -1 Then dict.Item("KMCC") = iCol
                        If tempStr = "辅助核算" AndAlso dict.Item("FZHS") = -1 Then dict.Item("FZHS") = iCol
                        If tempStr = "数量核算" AndAlso dict.Item("isslhs") = -1 Then dict.Item("isslhs") = iCol

                        If tempStr = "外汇核算币种" AndAlso dict.Item("WBBZ") = -1 Then dict.Item("WBBZ") = iCol
                    Next
                Next

                ' FZHS, KMCC and WBBZ are optional; AddAccountRow reads them only when found.
                If dict.Item("AcctCode") = -1 Then Continue For
                If dict.Item("AcctName") = -1 Then Continue For
                If dict.Item("AcctDC") = -1 Then Continue For
                If dict.Item("AcctLB") = -1 Then Continue For
                If dict.Item("isslhs") = -1 Then Continue For

                For iRow As Integer = 0 To curTArr2.Rows.Count - 1
                    ' Every row from 0 is passed on; AddAccountRow discards rows without code or
                    ' name as well as the header row.
                    AddAccountRow(dict, curTArr2.Rows(iRow))
                Next

                ' Only the first sheet with a complete set of required headers is loaded.
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds one Account from a row and appends it to the account list. Optional columns fall back
    ''' to empty strings, and the quantity flag is true only for the text 是. The
    ''' auxiliary-accounting text becomes the ordered list of type codes that AddBalRow and
    ''' TransferAccount index by position.
    ''' </summary>
    Private Sub AddAccountRow(dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow)
        Dim rowdata As New Account
        Dim tempStr As String

        If Common.FormatValue(dr(dictIndex("AcctCode"))) = "" OrElse Common.FormatValue(dr(dictIndex("AcctName"))) = "" Then Exit Sub
        ' The header test here uses IndexOf, so any code cell containing 科目编码 is treated as a
        ' header. The other Add methods test for equality instead.
        If Common.FormatValue(dr(dictIndex("AcctCode"))).ToString.IndexOf("科目编码") > -1 Then Exit Sub

        With rowdata
            .AcctCode = CStr(Common.FormatValue(dr(dictIndex("AcctCode"))))
            .AcctName = CStr(Common.FormatValue(dr(dictIndex("AcctName"))))
            .AcctDC = Common.FormatValue(dr(dictIndex("AcctDC"))).ToString.Trim
            .AcctLB = CStr(Common.FormatValue(dr(dictIndex("AcctLB"))))
            If dictIndex.Item("FZHS") <> -1 Then .fzhs = CStr(Common.FormatValue(dr(dictIndex("FZHS")))) Else .fzhs = ""
            ' One currency column fills both wbMC and wbDM. The foreign-currency handler tests
            ' wbMC to decide whether an account carries a currency and publishes wbDM as the
            ' currency.
            If dictIndex.Item("WBBZ") <> -1 Then .wbMC = CStr(Common.FormatValue(dr(dictIndex("WBBZ")))) Else .wbMC = ""
            If dictIndex.Item("WBBZ") <> -1 Then .wbDM = CStr(Common.FormatValue(dr(dictIndex("WBBZ")))) Else .wbDM = ""
            If dictIndex.Item("KMCC") <> -1 Then .JC = CStr(Common.FormatValue(dr(dictIndex("KMCC")))) Else .JC = ""

            If Common.FormatValue(dr(dictIndex("isslhs"))) = "是" Then
                .isslhs = True
            Else
                .isslhs = False
            End If

            .listcode = New List(Of String)
            If .fzhs <> "" Then
                ' Types are separated by '/' and mapped to fixed codes. Unrecognised labels all
                ' map to ZDY, and each code is kept once, in order of first appearance. 客户/部门/客户
                ' gives [KH, BM], and 客户/甲/乙 gives [KH, ZDY]. These are the seven codes that
                ' TransferProjectType publishes and TransferProject keys on.
                Dim arr As String() = .fzhs.Split(New [Char]() {"/"c})
                For i As Integer = 0 To arr.Length - 1
                    tempStr = arr(i)
                    If tempStr = "客户" Then
                        If Not .listcode.Contains("KH") Then .listcode.Add("KH")
                    ElseIf tempStr = "职员" Then
                        If Not .listcode.Contains("ZY") Then .listcode.Add("ZY")
                    ElseIf tempStr = "供应商" Then
                        If Not .listcode.Contains("GYS") Then .listcode.Add("GYS")
                    ElseIf tempStr = "存货" Then
                        If Not .listcode.Contains("CH") Then .listcode.Add("CH")
                    ElseIf tempStr = "项目" Then
                        If Not .listcode.Contains("XM") Then .listcode.Add("XM")
                    ElseIf tempStr = "部门" Then
                        If Not .listcode.Contains("BM") Then .listcode.Add("BM")
                    Else
                        If Not .listcode.Contains("ZDY") Then .listcode.Add("ZDY")
                    End If
                Next
            End If

            ' The Account structure is appended by value, but its listcode list object is shared
            ' with any copy made later.
            CType(CurrentRowItem.ExpPara.Item(AccountList), List(Of Account)).Add(rowdata)
        End With

    End Sub

    '获取外币余额表设置
    Private Sub ReadForeigncurrency()
        ' Loads the foreign-currency balance table for the current company and year. The file name
        ' must contain 外币余额表, but every sheet of such a file is examined. The title block must
        ' name the company and year, because there is no file-name fallback here. The first sheet
        ' that reaches the column search ends the method, and its rows are loaded when all six
        ' columns were found.
        Dim curDs As Core.DataProvider
        Dim curTArr1, curTArr2 As DataTable
        Dim tempStr As String
        Dim iPeriod, miMonth As Integer
        Dim compName As String
        Dim hasReadYearList As New List(Of String)
        Dim dict As New Dictionary(Of String, Integer)

        tempStr = ""

        Dim arr() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For r As Integer = 0 To arr.Length - 1
            Dim sheetName As String = IO.Path.GetFileNameWithoutExtension(arr(r))
            ' The file name is tested without its extension, and no sheet-name filter follows.
            If sheetName.IndexOf("外币余额表") = -1 Then Continue For

            curDs = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.iTableChanged, arr(r))
            curTArr1 = SQLOperator.GetTables(curDs, "")

            If Common.CheckEmpty(curTArr1) Then Continue For

            For iTable As Integer = 0 To curTArr1.Rows.Count - 1
                Dim tableName As String = curTArr1.Rows(iTable).Item("TABLE_NAME")
                curDs.CommandText = "select * from [" & tableName.Replace("]", "]]") & "]"
                curTArr2 = curDs.GetDataTable
                If Not Common.CheckEmpty(curTArr2) AndAlso curTArr2.Rows.Count >= 4 Then
                Else
                    Continue For
                End If

                tempStr = ""
                iPeriod = 0
                miMonth = 0
                '20170308 增加前5行必有以下数据，不然则表格式错误
                For iRow As Integer = 0 To curTArr2.Rows.Count - 1
                    If iRow > 5 Then Exit For
                    '查找账套名称
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        compName = CStr(Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)))
                        If tempStr = "" AndAlso compName.IndexOf("公司：") > -1 Then
                            tempStr = compName.Replace("公司：", "").Trim
                        End If
                        '判断是第一不要判断年月，请表在年月第二行的情况。
                        If iPeriod = 0 AndAlso compName.IndexOf("期间：") > -1 Then
                            iPeriod = Val(compName.Substring(3, 4))
                            miMonth = Val(compName.Substring(9, 2))
                        End If
                    Next
                Next

                If tempStr = "" Then
                    Continue For
                End If

                If iPeriod = 0 Then '未发现关键年月，则可能是格式出错，继续下一个Sheet
                    Continue For
                End If
                If tempStr = CurrentRowItem.CompanyName AndAlso iPeriod = CurrentRowItem.Year Then
                Else
                    Continue For
                End If
                If hasReadYearList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth) Then
                    Continue For
                Else
                    hasReadYearList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth)
                End If

                ' Each amount key records the first column of a four-column block; the row handler
                ' reads that column and the three to its right.
                dict = New Dictionary(Of String, Integer)
                dict.Add("KMDM", -1)
                dict.Add("KMMC", -1)

                dict.Add("QCJFYB", -1)
                dict.Add("BQJFYB", -1)
                dict.Add("BNJFYBLJ", -1)
                dict.Add("QMJFYB", -1)

                '要循环查找标题 科目编码 等
                For iRow As Integer = 2 To curTArr2.Rows.Count - 1
                    ' Rows 2 to 10 are searched, and the search stops after the row where the
                    ' closing block is found. A block counts only if the cell below its label
                    ' reads 借方(原币).
                    If iRow > 10 Then Exit For
                    If dict.Item("QMJFYB") <> -1 Then Exit For '定义过一次就退出循环
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        tempStr = Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)).ToString.Trim
                        '如果有相同的标题，则标记列位置
                        '科目编码  科目名称 期初余额 本期发生额 期末余额  本月累计发生额     
                        If tempStr = "科目编码" AndAlso dict.Item("KMDM") = -1 Then dict.Item("KMDM") = iCol
                        If tempStr = "科目名称" AndAlso dict.Item("KMMC") = -1 Then dict.Item("KMMC") = iCol

                        If tempStr = "期初余额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方(原币)" AndAlso dict.Item("QCJFYB") = -1 Then
                            dict.Item("QCJFYB") = iCol
                        End If
                        '20170308 第一列查找标题，记录列数
                        If tempStr = "本期发生额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方(原币)" AndAlso dict.Item("BQJFYB") = -1 Then
                            dict.Item("BQJFYB") = iCol
                        End If
                        If tempStr = "期末余额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方(原币)" AndAlso dict.Item("QMJFYB") = -1 Then
                            dict.Item("QMJFYB") = iCol
                        End If

                        If tempStr = "本年累计发生额" AndAlso Common.FormatValue(curTArr2.Rows(iRow + 1).Item(iCol)).ToString.Trim = "借方(原币)" AndAlso dict.Item("BNJFYBLJ") = -1 Then
                            dict.Item("BNJFYBLJ") = iCol
                        End If

                    Next
                Next

                If dict.Item("KMDM") = -1 Then Exit Sub
                If dict.Item("KMMC") = -1 Then Exit Sub
                If dict.Item("QCJFYB") = -1 Then Exit Sub
                If dict.Item("BQJFYB") = -1 Then Exit Sub
                If dict.Item("BNJFYBLJ") = -1 Then Exit Sub
                If dict.Item("QMJFYB") = -1 Then Exit Sub

                ' Rows from index 2 are handed over with the month as their period; the handler
                ' drops header rows.
                For iRow As Integer = 2 To curTArr2.Rows.Count - 1
                    AddReadForeigncurrencyRow(dict, miMonth, curTArr2.Rows(iRow))
                Next
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' Records one foreign-currency row and merges it into the balance list. Only accounts present
    ''' in the account list with a currency value are kept. If the account has no balance row yet, a
    ''' new row marked iWB is created from the base-currency amounts, with the original-currency
    ''' amounts in its WB fields. Otherwise the existing row receives the currency and the
    ''' original-currency fields.
    ''' </summary>
    Private Sub AddReadForeigncurrencyRow(dictIndex As Dictionary(Of String, Integer), iPeriod As Integer, ByVal dr As DataRow)
        Dim rowdata As New Foreigncurrency
        Dim dc As Account
        Dim rowdata2 As Balance


        If Common.FormatValue(dr(dictIndex("KMDM"))) = "" OrElse Common.FormatValue(dr(dictIndex("KMMC"))) = "" Then Exit Sub
        If Common.FormatValue(dr(dictIndex("KMDM"))) = "科目编码" Then Exit Sub

        With rowdata
            .IntPeriod = iPeriod
            .KMDM = CStr(Common.FormatValue(dr(dictIndex("KMDM"))))
            ' A missing account comes back as a blank Account. Its wbMC is Nothing, which compares
            ' equal to "" in VB, so the next test ends the method for it.
            dc = GetOutAccount(.KMDM)
            If dc.wbMC = "" Then
                Exit Sub
            End If
            If dc.AcctCode <> .KMDM Then
                Exit Sub
            End If
            .KMMC = CStr(Common.FormatValue(dr(dictIndex("KMMC"))))
            .BZ = dc.wbDM
            ' Each block is four adjacent columns, read in the order assigned below. For a block
            ' starting at column 3, the values come from columns 3, 4, 5 and 6.
            .QCJFYB = CDbl(Common.FormatValue(dr(dictIndex("QCJFYB")), Enums.iDataFormat.iNumber))
            .QCJFBWB = CDbl(Common.FormatValue(dr(dictIndex("QCJFYB") + 1), Enums.iDataFormat.iNumber))
            .QCDFYB = CDbl(Common.FormatValue(dr(dictIndex("QCJFYB") + 2), Enums.iDataFormat.iNumber))
            .QCDFBWB = CDbl(Common.FormatValue(dr(dictIndex("QCJFYB") + 3), Enums.iDataFormat.iNumber))

            .BQJFYB = CDbl(Common.FormatValue(dr(dictIndex("BQJFYB")), Enums.iDataFormat.iNumber))
            .BQJFBWB = CDbl(Common.FormatValue(dr(dictIndex("BQJFYB") + 1), Enums.iDataFormat.iNumber))
            .BQDFYB = CDbl(Common.FormatValue(dr(dictIndex("BQJFYB") + 2), Enums.iDataFormat.iNumber))
            .BQDFBWB = CDbl(Common.FormatValue(dr(dictIndex("BQJFYB") + 3), Enums.iDataFormat.iNumber))

            If dictIndex.Item("BNJFYBLJ") <> -1 Then
                .BNJFYBLJ = CDbl(Common.FormatValue(dr(dictIndex("BNJFYBLJ")), Enums.iDataFormat.iNumber))
                .BNJFBWBLJ = CDbl(Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 1), Enums.iDataFormat.iNumber))

                .BNDFYBLJ = CDbl(Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 2), Enums.iDataFormat.iNumber))
                .BNDFBNWLJ = CDbl(Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 3), Enums.iDataFormat.iNumber))
            End If

            .QMJFYB = CDbl(Common.FormatValue(dr(dictIndex("QMJFYB")), Enums.iDataFormat.iNumber))
            .QMJFBWB = CDbl(Common.FormatValue(dr(dictIndex("QMJFYB") + 1), Enums.iDataFormat.iNumber))
            .QMDFYB = CDbl(Common.FormatValue(dr(dictIndex("QMJFYB") + 2), Enums.iDataFormat.iNumber))
            .QMDFBWB = CDbl(Common.FormatValue(dr(dictIndex("QMJFYB") + 3), Enums.iDataFormat.iNumber))

            ' A code not yet in TotalAccountCode gets its own opening row. The base-currency
            ' opening pair becomes B_D and B_C, the original-currency pair becomes B_WB_D and
            ' B_WB_C, and the period and closing movement stay 0.
            If Not CType(CurrentRowItem.ExpPara.Item(TotalAccountCode), List(Of String)).Contains(.KMDM) Then

                '不存在则添加
                '20170215 添加外币本位币是本币的情况
                rowdata2 = New Balance(AcctFrom.iWB)
                rowdata2.IntPeriod = 0
                rowdata2.AcctCode = .KMDM
                rowdata2.AcctName = .KMMC
                rowdata2.B_D = .QCJFBWB
                rowdata2.B_C = .QCDFBWB
                rowdata2.D = 0
                rowdata2.C = 0
                rowdata2.E_D = 0
                rowdata2.E_C = 0
                rowdata2.B_Num = 0
                rowdata2.B_WB_D = .QCJFYB
                rowdata2.B_WB_C = .QCDFYB
                rowdata2.FX_Acct_SFQMTH = 0
                rowdata2.FX_Acct_SFSLHS = 0
                rowdata2.FX_Acct_SLHSDW = ""
                rowdata2.FX_Acct_WBBZ = .BZ
                If dictIndex.Item("BNJFYBLJ") <> -1 Then
                    ' Cumulative amounts before the period are the yearly totals minus the period
                    ' movement, in both base and original currency. A yearly base debit of 900
                    ' with 300 in the period gives FX_BAL_LJJF = 600.
                    rowdata2.FX_BAL_LJJF = .BNJFBWBLJ - .BQJFBWB
                    rowdata2.FX_BAL_LJDF = .BNDFBNWLJ - .BQDFBWB
                    rowdata2.FX_BAL_WBLJJF = .BNJFYBLJ - .BQJFYB
                    rowdata2.FX_BAL_WBLJDF = .BNDFYBLJ - .BQDFYB
                Else
                    rowdata2.FX_BAL_LJJF = 0
                    rowdata2.FX_BAL_LJDF = 0
                    rowdata2.FX_BAL_WBLJJF = 0
                    rowdata2.FX_BAL_WBLJDF = 0
                End If
                ' FX_BAL_YBQC takes the original-currency opening credit when it is positive and
                ' the opening debit otherwise. QCJFYB 50 with QCDFYB 0 gives 50.
                rowdata2.FX_BAL_YBQC = IIf(.QCDFYB > 0, .QCDFYB, .QCJFYB)
                rowdata2.FX_BAL_SLLJDF = 0
                rowdata2.FX_BAL_SLLJJF = 0

                rowdata2.ProjCode1 = ""
                rowdata2.ProjName1 = ""
                rowdata2.ProjCode2 = ""
                rowdata2.ProjName2 = ""
                rowdata2.ProjCode3 = ""
                rowdata2.ProjName3 = ""
                rowdata2.ProjCode4 = ""
                rowdata2.ProjName4 = ""
                rowdata2.ProjCode5 = ""
                rowdata2.ProjName5 = ""
                rowdata2.ProjCode6 = ""
                rowdata2.ProjName6 = ""

                CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance)).Add(rowdata2)

                ' Recording the code makes a later row for the same account update this row
                ' instead of adding another.
                CType(CurrentRowItem.ExpPara.Item(TotalAccountCode), List(Of String)).Add(rowdata2.AcctCode)
            Else
                '外币本位币是本币的情况，只需要加上币种即可
                Dim vc = CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance))
                ' Balance is a structure, so vc.Item(i) yields a copy. The fields are changed on
                ' rowdata2 and written back with vc.Item(i) = rowdata2; without that step the list
                ' would keep its old values.
                Dim i As Integer
                ' The match is on AcctCode, so the first row sharing the code is taken, which can
                ' be an auxiliary row under the same parent. When nothing matches, rowdata2 keeps
                ' its default AcctCode of Nothing, the <> "" test is false, and nothing is written
                ' back.
                For i = 0 To vc.Count - 1
                    If vc.Item(i).AcctCode = .KMDM Then
                        rowdata2 = vc.Item(i)
                        Exit For
                    End If
                Next

                '存在则无需添加，将币种信息加上
                If rowdata2.AcctCode <> "" Then
                    rowdata2.B_WB_D = .QCJFYB
                    rowdata2.B_WB_C = .QCDFYB
                    rowdata2.FX_Acct_WBBZ = .BZ
                    If dictIndex.Item("BNJFYBLJ") <> -1 Then
                        rowdata2.FX_BAL_WBLJJF = .BNJFYBLJ - .BQJFYB
                        rowdata2.FX_BAL_WBLJDF = .BNDFYBLJ - .BQDFYB
                    Else
                        rowdata2.FX_BAL_WBLJJF = 0
                        rowdata2.FX_BAL_WBLJDF = 0
                    End If
                    vc.Item(i) = rowdata2

                    '重新赋值
                    CurrentRowItem.ExpPara.Item(BalList) = vc
                End If

            End If


            ' The foreign-currency row itself is stored whether a balance row was created or
            ' updated.
            CType(CurrentRowItem.ExpPara.Item(ForeigncurrencyList), List(Of Foreigncurrency)).Add(rowdata)

        End With
    End Sub


    '获取数量金额总账设置
    Private Sub ReadQtyBall()
        ' Loads the quantity-and-amount ledger for the current company and year. Only files and
        ' sheets whose names contain 数量金额总账 are read. The first sheet that passes the title checks
        ' ends the method. Its rows go through AddReadQtyBallRow when the required columns are
        ' found; otherwise nothing is loaded.
        Dim curDs As Core.DataProvider
        Dim curTArr1, curTArr2 As DataTable
        Dim tempStr As String
        Dim iPeriod, miMonth As Integer
        Dim compName As String
        Dim hasReadYearList As New List(Of String)
        Dim dict As New Dictionary(Of String, Integer)

        tempStr = ""

        Dim arr() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For r As Integer = 0 To arr.Length - 1
            Dim sheetName As String = IO.Path.GetFileNameWithoutExtension(arr(r))
            ' The file name without extension must contain the ledger label, and the sheet name is
            ' tested the same way below.
            If sheetName.IndexOf("数量金额总账") < 0 Then Continue For

            curDs = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.iTableChanged, arr(r))
            curTArr1 = SQLOperator.GetTables(curDs, "")

            If Common.CheckEmpty(curTArr1) Then Continue For

            For iTable As Integer = 0 To curTArr1.Rows.Count - 1
                Dim tableName As String = curTArr1.Rows(iTable).Item("TABLE_NAME")
                If Not tableName Like "*数量金额总账*" Then
                    Continue For
                End If

                curDs.CommandText = "select * from [" & tableName.Replace("]", "]]") & "]"
                curTArr2 = curDs.GetDataTable
                If Not Common.CheckEmpty(curTArr2) AndAlso curTArr2.Rows.Count >= 4 Then
                Else
                    Continue For
                End If

                tempStr = ""
                iPeriod = 0
                miMonth = 0
                '20170308 增加前5行必有以下数据，不然则表格式错误
                For iRow As Integer = 0 To curTArr2.Rows.Count - 1
                    If iRow > 5 Then Exit For
                    '查找账套名称
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        compName = CStr(Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)))
                        If tempStr = "" AndAlso compName.IndexOf("公司：") > -1 Then
                            tempStr = compName.Replace("公司：", "").Trim
                        End If
                        '判断是第一不要判断年月，请表在年月第二行的情况。
                        If iPeriod = 0 AndAlso compName.IndexOf("期间：") > -1 Then
                            iPeriod = Val(compName.Substring(3, 4))
                            miMonth = Val(compName.Substring(9, 2))
                        End If
                    Next
                Next

                If tempStr = "" Then
                    Continue For
                End If

                If iPeriod = 0 Then
                    '列名没有时间，名字采用的是2016年数量金额总账.xls，里面不区分月份
                    Dim strFileName As String = IO.Path.GetFileNameWithoutExtension(arr(r))
                    '2016年数量金额总账.xls
                    If strFileName.IndexOf("数量金额总账_") > -1 AndAlso strFileName.Length > 13 Then

                        ' Here the year is the first four characters of the file name, not text
                        ' after the label. For 2021年数量金额总账_01 the name has 14 characters, more
                        ' than 13, and Substring(0, 4) gives 2021. The label must still appear
                        ' followed by '_'.
                        iPeriod = CType(strFileName.Substring(0, 4), Integer)

                    End If
                End If

                If iPeriod = 0 Then '未发现关键年月，则可能是格式出错，继续下一个Sheet
                    Continue For
                End If
                If tempStr = CurrentRowItem.CompanyName AndAlso iPeriod = CurrentRowItem.Year Then
                Else
                    Continue For
                End If
                If hasReadYearList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth) Then
                    Continue For
                Else
                    hasReadYearList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth)
                End If

                dict = New Dictionary(Of String, Integer)
                dict.Add("KMDM", -1)
                dict.Add("KMMC", -1)

                dict.Add("JLDW", -1)
                dict.Add("QCSL", -1)

                dict.Add("DC", -1)
                dict.Add("BQJF", -1)
                dict.Add("BQDF", -1)
                dict.Add("QMSL", -1)
                dict.Add("BNLJJF", -1)
                dict.Add("BNLJDF", -1)

                '要循环查找标题 科目编码 等
                For iRow As Integer = 1 To curTArr2.Rows.Count - 1
                    ' Headers are searched from row 1 to row 10, and the search ends after the row
                    ' holding 期末数量. The yearly labels match by IndexOf, so any cell that contains
                    ' 本年借方数量 or 本年贷方数量 counts; the other labels must match exactly.
                    If iRow > 10 Then Exit For
                    If dict.Item("QMSL") <> -1 Then Exit For '定义过一次就退出循环
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        tempStr = Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)).ToString.Trim
                        '如果有相同的标题，则标记列位置
                        '科目编码 科目名称 期初余额 本期发生额 期末余额  本月累计发生额     
                        If tempStr = "科目编码" AndAlso dict.Item("KMDM") = -1 Then dict.Item("KMDM") = iCol
                        If tempStr = "科目名称" AndAlso dict.Item("KMMC") = -1 Then dict.Item("KMMC") = iCol

                        '计量单位 计量单位 借方 本期借方数量 本期贷方数量 期末数量 本月数量 本月贷方数量	
                        If tempStr = "计量单位" AndAlso dict.Item("JLDW") = -1 Then dict.Item("JLDW") = iCol

                        If tempStr = "方向" AndAlso dict.Item("DC") = -1 Then dict.Item("DC") = iCol

                        If tempStr = "期初数量" AndAlso dict.Item("QCSL") = -1 Then dict.Item("QCSL") = iCol

                        '20170308 第一列查找标题，记录列数
                        If tempStr = "本期借方数量" AndAlso dict.Item("BQJF") = -1 Then dict.Item("BQJF") = iCol
                        If tempStr = "本期贷方数量" AndAlso dict.Item("BQDF") = -1 Then dict.Item("BQDF") = iCol

                        If tempStr = "期末数量" AndAlso dict.Item("QMSL") = -1 Then dict.Item("QMSL") = iCol

                        If tempStr.IndexOf("本年借方数量") > -1 AndAlso dict.Item("BNLJJF") = -1 Then dict.Item("BNLJJF") = iCol

                        If tempStr.IndexOf("本年贷方数量") > -1 AndAlso dict.Item("BNLJDF") = -1 Then dict.Item("BNLJDF") = iCol

                    Next
                Next

                ' The two yearly columns may be missing; the row handler reads them only when they
                ' were found.
                If dict.Item("KMDM") = -1 Then Exit Sub
                If dict.Item("KMMC") = -1 Then Exit Sub
                If dict.Item("JLDW") = -1 Then Exit Sub
                If dict.Item("QCSL") = -1 Then Exit Sub
                If dict.Item("BQJF") = -1 Then Exit Sub
                If dict.Item("BQDF") = -1 Then Exit Sub
                If dict.Item("QMSL") = -1 Then Exit Sub

                For iRow As Integer = 3 To curTArr2.Rows.Count - 1
                    ' Data starts at row 3, one row later than in the other readers.
                    AddReadQtyBallRow(dict, miMonth, curTArr2.Rows(iRow))
                Next
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' Records one quantity-ledger row and merges its quantities into the balance list. Each block
    ''' is a quantity column followed by a price column and an amount column. The direction cell
    ''' decides whether the opening and closing amounts go to the debit or the credit side. Balance
    ''' rows are matched on their raw code; when none matches, a new iQty row is created with the
    ''' parent code split off at '_'.
    ''' </summary>
    Private Sub AddReadQtyBallRow(dictIndex As Dictionary(Of String, Integer), iPeriod As Integer, ByVal dr As DataRow)
        Dim rowdata As New QtyBal
        Dim rowdata2 As Balance

        If Common.FormatValue(dr(dictIndex("KMDM"))) = "" OrElse Common.FormatValue(dr(dictIndex("KMMC"))) = "" Then Exit Sub
        If Common.FormatValue(dr(dictIndex("KMDM"))) = "科目编码" Then Exit Sub

        With rowdata

            .IntPeriod = iPeriod
            '科目编码  科目名称 计量单位 借方 本期借方数量 本期贷方数量 期末数量 本月数量 本月贷方数量	数量单价 数量审核标志	科目编码	科目名称	项目编码1	项目编码2	项目编码3	项目编码4	项目编码5	项目编码6				本年借方数量 本年贷方数量
            .KMDM = CStr(Common.FormatValue(dr(dictIndex("KMDM"))))
            .KMMC = CStr(Common.FormatValue(dr(dictIndex("KMMC"))))

            .JLDW = CStr(Common.FormatValue(dr(dictIndex("JLDW"))))
            .QCSL = CDbl(Common.FormatValue(dr(dictIndex("QCSL")), Enums.iDataFormat.iNumber))
            ' QCSL + 1 is read as the opening price and QCSL + 2 as the opening amount, so the
            ' three columns must be adjacent. With QCSL in column 4, the amount comes from column
            ' 6.
            .QCDJ = CDbl(Common.FormatValue(dr(dictIndex("QCSL") + 1), Enums.iDataFormat.iNumber))

            Dim obj As Object = Common.FormatValue(dr(dictIndex("DC")), Enums.iDataFormat.iText)

            ' 借 puts the amount on the debit side and 贷 on the credit side. 平, or any other text,
            ' leaves both sides at their default of 0.
            If obj = "平" Then

            ElseIf obj = "借" Then
                .QCJF = CDbl(Common.FormatValue(dr(dictIndex("QCSL") + 2), Enums.iDataFormat.iNumber))
                .QCDF = 0
            ElseIf obj = "贷" Then
                .QCJF = 0
                .QCDF = CDbl(Common.FormatValue(dr(dictIndex("QCSL") + 2), Enums.iDataFormat.iNumber))
            End If


            ' BQJF and BQDF each point to a quantity column with the amount immediately to its
            ' right.
            .BQRKSL = CDbl(Common.FormatValue(dr(dictIndex("BQJF")), Enums.iDataFormat.iNumber))
            .BQRKJE = CDbl(Common.FormatValue(dr(dictIndex("BQJF") + 1), Enums.iDataFormat.iNumber))

            .BQCKSL = CDbl(Common.FormatValue(dr(dictIndex("BQDF")), Enums.iDataFormat.iNumber))
            .BQCKJE = CDbl(Common.FormatValue(dr(dictIndex("BQDF") + 1), Enums.iDataFormat.iNumber))

            If dictIndex.Item("BNLJJF") <> -1 Then
                .BNRKSL = CDbl(Common.FormatValue(dr(dictIndex("BNLJJF")), Enums.iDataFormat.iNumber))
                .BNRKJE = CDbl(Common.FormatValue(dr(dictIndex("BNLJJF") + 1), Enums.iDataFormat.iNumber))

            End If


            If dictIndex.Item("BNLJDF") <> -1 Then
                .BNCKSL = CDbl(Common.FormatValue(dr(dictIndex("BNLJDF")), Enums.iDataFormat.iNumber))
                .BNCKJE = CDbl(Common.FormatValue(dr(dictIndex("BNLJDF") + 1), Enums.iDataFormat.iNumber))
            End If

            .QMSL = CDbl(Common.FormatValue(dr(dictIndex("QMSL")), Enums.iDataFormat.iNumber))
            .QMDJ = CDbl(Common.FormatValue(dr(dictIndex("QMSL") + 1), Enums.iDataFormat.iNumber))

            ' The same direction cell is read again, so the closing amount goes to the side given
            ' by the row's single direction column.
            obj = Common.FormatValue(dr(dictIndex("DC")), Enums.iDataFormat.iText)

            If obj = "平" Then

            ElseIf obj = "借" Then
                .QMJF = CDbl(Common.FormatValue(dr(dictIndex("QMSL") + 2), Enums.iDataFormat.iNumber))
                .QMDF = 0
            ElseIf obj = "贷" Then
                .QMJF = 0
                .QMDF = CDbl(Common.FormatValue(dr(dictIndex("QMSL") + 2), Enums.iDataFormat.iNumber))
            End If

            '第一张表
            '2017科目编码	科目名称	计量单位	借方	本期借方数量	本期贷方数量	期末数量	本月数量	本月贷方数量	数量单价	数量审核标志	科目编码	科目名称	项目编码1	项目编码2	项目编码3	项目编码4	项目编码5	项目编码6				本年借方数量
            '第二张表
            '科目编码	 科目名称	计量单位	方向   期初数量	期初单价	期初金额	本期借方数量	本期借方金额	本期贷方数量	本期贷方金额  期末数量	期末单价	期末金额	本年借方累计数	本年借方累计金额	本年贷方累计数	本年贷方累计金额

            '对上一张表格也产生数量
            '数量有可能先读部分数量
            '判断是否已存在
            Dim dept As Boolean = True
            Dim vc As New List(Of Balance)
            Dim i As Integer
            ' Matching is on code, the unsplit code that only AddBalRow sets. Rows added by the
            ' voucher, foreign-currency or quantity paths leave code unset and are never matched
            ' here.
            vc = CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance))
            For i = 0 To vc.Count - 1
                If vc.Item(i).code = .KMDM Then
                    dept = False
                    Exit For
                End If
            Next

            ' New rows take B_Num from the opening quantity and are flagged for quantity
            ' accounting, with JLDW as the unit.
            If dept Then

                '----------
                rowdata2 = New Balance(AcctFrom.iQty)
                rowdata2.IntPeriod = 0
                rowdata2.AcctCode = .KMDM
                rowdata2.AcctName = .KMMC
                rowdata2.B_D = .QCJF
                rowdata2.B_C = .QCDF
                rowdata2.D = 0
                rowdata2.C = 0
                rowdata2.E_D = 0
                rowdata2.E_C = 0
                rowdata2.B_WB_D = 0
                rowdata2.B_WB_C = 0
                rowdata2.B_Num = .QCSL
                rowdata2.FX_Acct_SFQMTH = 0
                rowdata2.FX_Acct_SFSLHS = 1
                rowdata2.FX_Acct_SLHSDW = .JLDW
                rowdata2.FX_Acct_WBBZ = ""
                ' Cumulative values before the period are the yearly totals minus the period
                ' values. A yearly inflow quantity of 40 with 10 in the period gives FX_BAL_SLLJJF
                ' = 30.
                If dictIndex.Item("BNLJJF") <> -1 Or dictIndex.Item("BNLJDF") <> -1 Then
                    rowdata2.FX_BAL_LJJF = .BNRKJE - .BQRKJE
                    rowdata2.FX_BAL_LJDF = .BNCKJE - .BQCKJE
                    rowdata2.FX_BAL_SLLJJF = .BNRKSL - .BQRKSL
                    rowdata2.FX_BAL_SLLJDF = .BNCKSL - .BQCKSL
                Else
                    rowdata2.FX_BAL_LJJF = 0
                    rowdata2.FX_BAL_LJDF = 0
                    rowdata2.FX_BAL_SLLJJF = 0
                    rowdata2.FX_BAL_SLLJDF = 0
                End If
                rowdata2.FX_BAL_YBQC = 0
                rowdata2.FX_BAL_WBLJJF = 0
                rowdata2.FX_BAL_WBLJDF = 0

                rowdata2.ProjCode1 = ""
                rowdata2.ProjName1 = ""
                rowdata2.ProjCode2 = ""
                rowdata2.ProjName2 = ""
                rowdata2.ProjCode3 = ""
                rowdata2.ProjName3 = ""
                rowdata2.ProjCode4 = ""
                rowdata2.ProjName4 = ""
                rowdata2.ProjCode5 = ""
                rowdata2.ProjName5 = ""
                rowdata2.ProjCode6 = ""
                rowdata2.ProjName6 = ""

                '默认需要将_取前面的数值
                If .KMDM.Contains("_") Then
                    ' Segments are paired by position between code and name, and project slot k is
                    ' filled only when both splits have more than k + 1 parts. For 1405_01_A with
                    ' name 库存商品_钢材_甲, both have three parts, giving AcctCode 1405, AcctName 库存商品
                    ' and ProjCode1/ProjName1 = 01/钢材. No ProjTypeCode is set on this path, so
                    ' TransferProject does not list these codes.
                    Dim KMDM_Arr = .KMDM.Split(New [Char]() {"_"c})
                    Dim KMMC_Arr = .KMMC.Split(New [Char]() {"_"c})
                    If KMDM_Arr.Length > 1 And KMMC_Arr.Length > 1 Then
                        rowdata2.AcctCode = KMDM_Arr(0)
                        rowdata2.AcctName = KMMC_Arr(0)
                    End If

                    If KMDM_Arr.Length > 2 And KMMC_Arr.Length > 2 Then
                        rowdata2.ProjCode1 = KMDM_Arr(1)
                        rowdata2.ProjName1 = KMMC_Arr(1)
                    End If
                    If KMDM_Arr.Length > 3 And KMMC_Arr.Length > 3 Then
                        rowdata2.ProjCode2 = KMDM_Arr(2)
                        rowdata2.ProjName2 = KMMC_Arr(2)
                    End If
                    If KMDM_Arr.Length > 4 And KMMC_Arr.Length > 4 Then
                        rowdata2.ProjCode3 = KMDM_Arr(3)
                        rowdata2.ProjName3 = KMMC_Arr(3)
                    End If
                    If KMDM_Arr.Length > 5 And KMMC_Arr.Length > 5 Then
                        rowdata2.ProjCode4 = KMDM_Arr(4)
                        rowdata2.ProjName4 = KMMC_Arr(4)
                    End If
                    If KMDM_Arr.Length > 6 And KMMC_Arr.Length > 6 Then
                        rowdata2.ProjCode5 = KMDM_Arr(5)
                        rowdata2.ProjName5 = KMMC_Arr(5)
                    End If
                    If KMDM_Arr.Length > 7 And KMMC_Arr.Length > 7 Then
                        rowdata2.ProjCode6 = KMDM_Arr(6)
                        rowdata2.ProjName6 = KMMC_Arr(6)
                    End If

                End If

                CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance)).Add(rowdata2)

                ' Recording the code lets the voucher and foreign-currency readers treat this
                ' account as already having a balance row.
                CType(CurrentRowItem.ExpPara.Item(TotalAccountCode), List(Of String)).Add(rowdata2.AcctCode)
            Else
                '数量补齐
                For i = 0 To vc.Count - 1
                    If vc.Item(i).code = .KMDM Then
                        rowdata2 = vc.Item(i)
                        Exit For
                    End If
                Next

                ' rowdata2 is a copy of the list element. Only the quantity fields change, and the
                ' copy is written back to vc.Item(i), so the amounts taken from the balance sheet
                ' are untouched.
                If rowdata2.AcctCode <> "" Then
                    rowdata2.B_Num = .QCSL
                    rowdata2.FX_Acct_SFSLHS = 1
                    rowdata2.FX_Acct_SLHSDW = .JLDW
                    If dictIndex.Item("BNLJJF") <> -1 Or dictIndex.Item("BNLJDF") <> -1 Then

                        rowdata2.FX_BAL_SLLJJF = .BNRKSL - .BQRKSL
                        rowdata2.FX_BAL_SLLJDF = .BNCKSL - .BQCKSL
                    Else
                        rowdata2.FX_BAL_SLLJJF = 0
                        rowdata2.FX_BAL_SLLJDF = 0

                    End If
                    vc.Item(i) = rowdata2

                    '重新赋值
                    CurrentRowItem.ExpPara.Item(BalList) = vc
                End If
            End If

            ' The QtyBal row is stored in both branches.
            CType(CurrentRowItem.ExpPara.Item(QtyBalList), List(Of QtyBal)).Add(rowdata)

        End With
    End Sub


    '获取凭证设置
    Private Sub ReadVch()
        ' Loads voucher lines from sheets whose names contain 凭证, in files whose path contains
        ' both 凭证 and the company name. A sheet qualifies when its first row holds 凭证号 in the
        ' third column. Unlike the other readers, this one reads every qualifying sheet of every
        ' matching file and makes no year check.
        Dim curDs As Core.DataProvider
        Dim curTArr1, curTArr2 As DataTable
        Dim lsPZ As New List(Of String)

        Dim arr() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")


        For r As Integer = 0 To arr.Length - 1
            If arr(r).IndexOf("凭证") < 0 Then Continue For
            ''凭证文件不包含账套
            If arr(r).IndexOf(CurrentRowItem.CompanyName) < 0 Then
                Continue For
            End If

            curDs = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.iTableChanged, arr(r))
            curTArr1 = SQLOperator.GetTables(curDs, "")


            If Common.CheckEmpty(curTArr1) Then Continue For

            For iTable As Integer = 0 To curTArr1.Rows.Count - 1
                Dim tableName As String = curTArr1.Rows(iTable).Item("TABLE_NAME")
                If Not tableName Like "*凭证*" Then
                    Continue For
                End If

                curDs.CommandText = "select * from [" & tableName.Replace("]", "]]") & "]"
                curTArr2 = curDs.GetDataTable
                If Not Common.CheckEmpty(curTArr2) AndAlso curTArr2.Rows.Count >= 3 Then
                Else
                    Continue For
                End If

                ' Core.Common.OnlyText is applied to the cell before the comparison. This one
                ' header cell is the only layout check; column positions are fixed after it.
                If Not Core.Common.OnlyText(curTArr2.Rows(0)(2).ToString) = "凭证号" Then
                    Continue For
                End If

                lsPZ.Add(tableName)
                ' Row 0 is the header, so data starts at row 1; AddVchRow drops any repeated
                ' header rows further down.
                For iRow As Integer = 1 To curTArr2.Rows.Count - 1
                    AddVchRow(curTArr2.Rows(iRow))
                Next

            Next
        Next
    End Sub

    ''' <summary>
    ''' Converts one voucher line, read by fixed column positions, into a Vch and appends it. Column
    ''' 0 is the date, 2 the number, 3 the summary, 4 the account code, 5 the account name path, 6
    ''' quantity, 7 price, 8 debit, 9 credit, 11 foreign amount, 12 currency and 13 rate. Columns 14
    ''' to 23 hold up to five code/name pairs. An account without a balance row gets one created
    ''' from this line.
    ''' </summary>
    Private Sub AddVchRow(ByVal dr As DataRow)
        Dim rowdata As New Vch
        Dim dataStr As String()
        Dim dcBalance As Balance
        Dim billMonth As Integer
        '凭证日期	日期	月份	凭证号	附件数	摘要	科目编码	科目名称	借方金额	贷方金额	数量	数量单位	单价	货币	原币金额	汇率	人员	供应商	部门	往来单位	合同单位	合同	预计收入	预计成本

        If Common.FormatValue(dr(4)) = "" OrElse Common.FormatValue(dr(5)) = "" Then Exit Sub
        If Common.FormatValue(dr(2)) = "凭证号" Then Exit Sub

        With rowdata
            .VchNO = CStr(Common.FormatValue(dr(2)))
            .VchDate = CStr(Common.FormatValue(dr(0)))
            '如果接口表中没有附件数，则赋值默认值。
            .AttachCount = 0
            .Summary = CStr(Common.FormatValue(dr(3)))
            ' 用于计算期间加载 
            billMonth = CType(Common.FormatValue(.VchDate.Substring(5, 2), Enums.iDataFormat.iInteger), Integer)
            '记录该单位最大的月份 结转最大月份+1			20160912
            CurrentRowItem.AcctInfo_CurrentMonth = IIf(billMonth > CurrentRowItem.AcctInfo_CurrentMonth, billMonth, CurrentRowItem.AcctInfo_CurrentMonth)
            .AcctCode = CStr(Common.FormatValue(dr(4)))

            ' The name cell may hold a '/'-separated path, and only its last part is kept, so
            ' A/B/C becomes C.
            dataStr = Common.FormatValue(dr(5)).ToString.Split("/"c)
            .AcctName = dataStr(dataStr.Length - 1)
            .Debit = CType(Common.FormatValue(dr(8), Enums.iDataFormat.iNumber), Double)
            .Credit = CType(Common.FormatValue(dr(9), Enums.iDataFormat.iNumber), Double)
            '----项目核算信息
            '确定项目名称

            .ProjName1 = ""
            .ProjCode1 = ""

            .ProjName2 = ""
            .ProjCode2 = ""

            .ProjName3 = ""
            .ProjCode3 = ""

            .ProjName4 = ""
            .ProjCode4 = ""

            .ProjName5 = ""
            .ProjCode5 = ""

            .ProjName6 = ""
            .ProjCode6 = ""

            Dim prj As Integer = 1

            ' Five code/name pairs are scanned, from columns 14/15 to 22/23. Non-empty codes fill
            ' project slots in order without gaps, so codes in columns 16 and 20 become ProjCode1
            ' and ProjCode2. With five pairs, at most five slots are filled.
            For iCol As Integer = 14 To 22 Step 2
                If Common.FormatValue(dr(iCol)) = "" Then
                Else
                    Select Case prj
                        Case 1
                            .ProjName1 = CStr(Common.FormatValue(dr(iCol + 1)))
                            .ProjCode1 = CStr(Common.FormatValue(dr(iCol)))
                        Case 2
                            .ProjName2 = CStr(Common.FormatValue(dr(iCol + 1)))
                            .ProjCode2 = CStr(Common.FormatValue(dr(iCol)))
                        Case 3
                            .ProjName3 = CStr(Common.FormatValue(dr(iCol + 1)))
                            .ProjCode3 = CStr(Common.FormatValue(dr(iCol)))
                        Case 4
                            .ProjName4 = CStr(Common.FormatValue(dr(iCol + 1)))
                            .ProjCode4 = CStr(Common.FormatValue(dr(iCol)))
                        Case 5
                            .ProjName5 = CStr(Common.FormatValue(dr(iCol + 1)))
                            .ProjCode5 = CStr(Common.FormatValue(dr(iCol)))
                        Case 6
                            .ProjName6 = CStr(Common.FormatValue(dr(iCol + 1)))
                            .ProjCode6 = CStr(Common.FormatValue(dr(iCol)))
                        Case Else
                            Continue For
                    End Select
                    prj = prj + 1
                End If
            Next

            '外币信息
            .Num = CType(Common.FormatValue(dr(6), Enums.iDataFormat.iNumber), Double)
            ' The unit comes from a balance row whose raw code equals the line's account code.
            ' With no such row, the default Balance gives a unit of Nothing.
            dcBalance = GetOutBalance(CStr(Common.FormatValue(dr(4))))
            .Unit = dcBalance.FX_Acct_SLHSDW
            .Price = CType(Common.FormatValue(dr(7), Enums.iDataFormat.iNumber), Double)
            .ForAmount = CType(Common.FormatValue(dr(11), Enums.iDataFormat.iNumber), Double)
            .ForCode = CStr(Common.FormatValue(dr(12)))
            .Exchange = CType(Common.FormatValue(dr(13), Enums.iDataFormat.iNumber), Double)
            .Person1 = ""   '1
            .Person2 = ""   '2

            ' An account not yet in TotalAccountCode gets an opening row with a zero opening
            ' balance and this line's debit and credit. The code is then recorded, so later lines
            ' for the same account add no further row, and D and C keep the first line's amounts.
            If Not CType(CurrentRowItem.ExpPara.Item(TotalAccountCode), List(Of String)).Contains(.AcctCode) Then
                '无科目余额信息，添加在年初。
                dcBalance = New Balance(AcctFrom.iVch)
                dcBalance.IntPeriod = 0
                dcBalance.AcctCode = .AcctCode
                dcBalance.AcctName = .AcctName
                dcBalance.B_D = 0 '新增科目，则期初为0
                dcBalance.B_C = 0 '新增科目，则期初为0
                dcBalance.D = .Debit
                dcBalance.C = .Credit
                dcBalance.E_D = 0 '和Balance表计算
                dcBalance.E_C = 0 '和Balance表计算

                '项目部分数据在科目余额表中不存在
                dcBalance.ProjCode1 = .ProjCode1
                dcBalance.ProjName1 = .ProjName1

                dcBalance.ProjCode2 = .ProjCode2
                dcBalance.ProjName2 = .ProjName2

                dcBalance.ProjCode3 = .ProjCode3
                dcBalance.ProjName3 = .ProjName3

                dcBalance.ProjCode4 = .ProjCode4
                dcBalance.ProjName4 = .ProjName4

                dcBalance.ProjCode5 = .ProjCode5
                dcBalance.ProjName5 = .ProjName5

                dcBalance.ProjCode6 = .ProjCode6
                dcBalance.ProjName6 = .ProjName6

                ' A non-zero quantity on the line marks the new row as quantity-accounted, with
                ' the line's unit.
                If .Num <> 0 Then
                    dcBalance.FX_Acct_SFSLHS = 1
                    dcBalance.FX_Acct_SLHSDW = .Unit
                End If

                CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance)).Add(dcBalance)
                CType(CurrentRowItem.ExpPara.Item(TotalAccountCode), List(Of String)).Add(dcBalance.AcctCode)
            End If

            CType(CurrentRowItem.ExpPara.Item(VchList), List(Of Vch)).Add(rowdata)
        End With
    End Sub

    ''' <summary>
    ''' Loads fixed-asset rows from sheets whose names contain 固定资产 in any selected file. The
    ''' company comes from a cell containing 编制单位, and the year and month come from the sheet name.
    ''' Every sheet that matches the current company and year with a month not yet seen adds its
    ''' rows, so one asset can appear once per monthly sheet.
    ''' </summary>
    Private Sub ReadFA()
        Dim curDs As Core.DataProvider
        Dim curTArr1, curTArr2 As DataTable
        Dim tempStr As String
        Dim iPeriod, miMonth As Integer
        Dim compName As String
        Dim hasReadYearList As New List(Of String)

        tempStr = ""
        '不一定有标题，标记最早的是标题
        Dim IsOK As Boolean = False

        Dim arr() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For r As Integer = 0 To arr.Length - 1
            curDs = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.iTableChanged, arr(r))
            curTArr1 = SQLOperator.GetTables(curDs, "")

            If Common.CheckEmpty(curTArr1) Then Continue For

            For iTable As Integer = 0 To curTArr1.Rows.Count - 1
                Dim tableName As String = curTArr1.Rows(iTable).Item("TABLE_NAME")
                If Not tableName Like "*固定资产*" Then
                    Continue For
                End If

                curDs.CommandText = "select * from [" & tableName.Replace("]", "]]") & "]"
                curTArr2 = curDs.GetDataTable
                If Not Common.CheckEmpty(curTArr2) AndAlso curTArr2.Rows.Count >= 4 Then
                Else
                    Continue For
                End If

                tempStr = ""
                iPeriod = 0
                miMonth = 0
                IsOK = False
                '20170308 增加前5行必有以下数据，不然则表格式错误
                For iRow As Integer = 0 To curTArr2.Rows.Count - 1
                    ' Rows 0 to 5 are scanned for the company cell and for a cell exactly equal to
                    ' 资产编码, the header on which AddFA's column layout depends.
                    If iRow > 5 Then Exit For
                    '查找账套名称
                    For iCol As Integer = 0 To curTArr2.Columns.Count - 1
                        compName = CStr(Common.FormatValue(curTArr2.Rows(iRow).Item(iCol)))
                        ' The text after 编制单位： is taken as the company. The label must be followed
                        ' by the full-width colon for the prefix to be removed.
                        If tempStr = "" AndAlso compName.IndexOf("编制单位") > -1 Then
                            tempStr = compName.Replace("编制单位：", "").Trim
                        End If
                        '固定资产	 资产编码. 	 资产名称	开始日期	 原值	年	 月	摊销方法	月折旧率	月折旧额	累计折旧			涉及科目	折旧科目

                        If compName = "资产编码" Then IsOK = True
                    Next
                Next

                If tempStr = "" Then
                    Continue For
                End If

                ' A sheet that names a company but lacks an exact 资产编码 cell in its first six rows
                ' stops the whole read with an exception instead of being skipped.
                If Not IsOK Then
                    Throw New Exception("固定资产文件格式有误，需要在[资产名称]列前添加[资产编码]列")
                End If

                ' The sheet name must contain 固定资产_ followed by four year digits and two month
                ' digits. For 固定资产_202103 this gives year 2021 and month 3. The name must be
                ' longer than 10 characters, and non-digits in those positions make CType throw.
                If tableName.IndexOf("固定资产_") > -1 AndAlso tableName.Length > 10 Then
                    iPeriod = CType(tableName.Substring(tableName.IndexOf("固定资产_") + 5, 4), Integer)
                    miMonth = CType(tableName.Substring(tableName.IndexOf("固定资产_") + 9, 2), Integer)
                End If

                If iPeriod = 0 Then '未发现关键年月，则可能是格式出错，继续下一个Sheet
                    Continue For
                End If
                If tempStr = CurrentRowItem.CompanyName AndAlso iPeriod = CurrentRowItem.Year Then
                Else
                    Continue For
                End If
                If hasReadYearList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth) Then
                    Continue For
                Else
                    hasReadYearList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & miMonth)
                End If


                ' Rows from index 2 go to AddFA with the month as their period. Nothing exits
                ' here, so further sheets and files are still read.
                For iRow As Integer = 2 To curTArr2.Rows.Count - 1
                    AddFA(miMonth, curTArr2.Rows(iRow))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Copies one asset row by fixed column positions: 0 code, 1 name, 2 start date, 3 original
    ''' value, 4 year, 5 method, 7 rate, 8, 10, 11 and 12 amounts, 13 and 14 accounts, and 15 entry
    ''' date. Columns 6 and 9 are not read. Rows without code or name, and the 资产编码 header row, are
    ''' skipped.
    ''' </summary>
    Private Sub AddFA(iPeriod As Integer, ByVal dr As DataRow)
        Dim rowdata As New FA

        If Common.FormatValue(dr(0)) = "" OrElse Common.FormatValue(dr(1)) = "" Then Exit Sub
        If Common.FormatValue(dr(0)) = "资产编码" Then Exit Sub

        With rowdata
            .IntPeriod = iPeriod
            .FACode = CStr(Common.FormatValue(dr(0)))
            .FAName = CStr(Common.FormatValue(dr(1)))
            .FADate = CStr(Common.FormatValue(dr(2)))
            .FAOrgValue = Common.FormatValue(dr(3), Enums.iDataFormat.iNumber)
            .FAYear = Common.FormatValue(dr(4), Enums.iDataFormat.iNumber)
            .FADeprMethod = CStr(Common.FormatValue(dr(5)))
            .FARate = Common.FormatValue(dr(7), Enums.iDataFormat.iNumber)
            .QCLJZJ = Common.FormatValue(dr(8), Enums.iDataFormat.iNumber)
            .JZ = Common.FormatValue(dr(10), Enums.iDataFormat.iNumber)
            .MonthZJ = Common.FormatValue(dr(11), Enums.iDataFormat.iNumber)
            .QMLJZJ = Common.FormatValue(dr(12), Enums.iDataFormat.iNumber)
            .FYKM = CStr(Common.FormatValue(dr(13)))
            .ZJKM = CStr(Common.FormatValue(dr(14)))
            .RLDate = CStr(Common.FormatValue(dr(15)))

            CType(CurrentRowItem.ExpPara.Item(FAList), List(Of FA)).Add(rowdata)
        End With
    End Sub


    ''' <summary>
    ''' Linear search of the account list by exact code. When nothing matches, a new Account is
    ''' returned whose string fields and listcode are Nothing. VB compares Nothing equal to "", so
    ''' callers detect this case with AcctCode = "" or wbMC = "".
    ''' </summary>
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account
        Dim tempClist As List(Of Account) = CType(CurrentRowItem.ExpPara.Item(AccountList), List(Of Account))
        For i As Integer = 0 To tempClist.Count - 1
            If tempClist.Item(i).AcctCode = sAcctCode Then
                Return tempClist.Item(i)
            End If
        Next

        '20170214 未找到时，返回空行！
        GetOutAccount = New Account

    End Function

    ''' <summary>
    ''' Linear search of the balance list on the raw code field set by AddBalRow. It returns the
    ''' first match, or a default Balance when there is none.
    ''' </summary>
    Private Function GetOutBalance(ByVal sAcctCode As String) As Balance
        Dim tempClist As List(Of Balance) = CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance))
        For i As Integer = 0 To tempClist.Count - 1
            If tempClist.Item(i).code = sAcctCode Then
                Return tempClist.Item(i)
            End If
        Next

        '20170214 未找到时，返回空行！
        GetOutBalance = New Balance

    End Function

#End Region

#Region "DataTableTransfer"

    ''' <summary>
    ''' Passes the base class's GetDefineData output to TranData and returns TranData's result.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Passes the base GetPeriodSQL(0, 0) output to TranData and returns its result.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        '计算期间的开始年月
        Return CurrentTransfer.TranData(GetPeriodSQL(0, 0))
    End Function

    ''' <summary>
    ''' Publishes each distinct project found on balance rows as a flat, level-1 detail entry per
    ''' type and code. Slots are checked in order, and the first empty ProjCode ends the checks for
    ''' that row, which works because the readers fill slots without gaps. Slots without a type
    ''' code, as on rows from vouchers or the quantity ledger, are skipped.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim dt As DataTable = New DataTable("Project")
        dt.Columns.Add("ProjTypeCode", GetType(String))
        dt.Columns.Add("ProjCode", GetType(String))
        dt.Columns.Add("ProjName", GetType(String))
        dt.Columns.Add("ProjParentCode", GetType(String))
        dt.Columns.Add("ProjLevel", GetType(String))
        dt.Columns.Add("ProjIsDetail", GetType(String))

        Dim dr As DataRow

        Dim vc = CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance))


        '避免新增 DataRow有可能返回重复的数据。
        Dim projCodes As New Dictionary(Of String, List(Of String))
        ' Each type keeps a list of codes already written. The keys are the seven codes
        ' AddAccountRow can place in listcode, the only source of ProjTypeCode values, so every
        ' lookup finds its key.
        projCodes.Add("ZY", New List(Of String))
        projCodes.Add("KH", New List(Of String))
        projCodes.Add("CH", New List(Of String))
        projCodes.Add("GYS", New List(Of String))
        projCodes.Add("XM", New List(Of String))
        projCodes.Add("ZDY", New List(Of String))
        projCodes.Add("BM", New List(Of String))

        For i As Integer = 0 To vc.Count - 1

            If vc.Item(i).ProjCode1 = "" Then Continue For
            ' A code already published for its type is skipped, so the name written is the first
            ' one met for that code.
            If Not String.IsNullOrEmpty(vc.Item(i).ProjTypeCode1) AndAlso Not projCodes.Item(vc.Item(i).ProjTypeCode1).Contains(vc.Item(i).ProjCode1) Then
                dr = dt.NewRow
                dr("ProjTypeCode") = vc.Item(i).ProjTypeCode1
                dr("ProjCode") = vc.Item(i).ProjCode1
                dr("ProjName") = vc.Item(i).ProjName1
                dr("ProjParentCode") = ""

                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dt.Rows.Add(dr)
                projCodes.Item(vc.Item(i).ProjTypeCode1).Add(vc.Item(i).ProjCode1)
            End If


            If vc.Item(i).ProjCode2 = "" Then Continue For
            If Not String.IsNullOrEmpty(vc.Item(i).ProjTypeCode2) AndAlso Not projCodes.Item(vc.Item(i).ProjTypeCode2).Contains(vc.Item(i).ProjCode2) Then
                dr = dt.NewRow
                dr("ProjTypeCode") = vc.Item(i).ProjTypeCode2
                dr("ProjCode") = vc.Item(i).ProjCode2
                dr("ProjName") = vc.Item(i).ProjName2
                dr("ProjParentCode") = ""

                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dt.Rows.Add(dr)
                projCodes.Item(vc.Item(i).ProjTypeCode2).Add(vc.Item(i).ProjCode2)
            End If

            If vc.Item(i).ProjCode3 = "" Then Continue For
            If Not String.IsNullOrEmpty(vc.Item(i).ProjTypeCode3) AndAlso Not projCodes.Item(vc.Item(i).ProjTypeCode3).Contains(vc.Item(i).ProjCode3) Then
                dr = dt.NewRow
                dr("ProjTypeCode") = vc.Item(i).ProjTypeCode3
                dr("ProjCode") = vc.Item(i).ProjCode3
                dr("ProjName") = vc.Item(i).ProjName3
                dr("ProjParentCode") = ""

                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dt.Rows.Add(dr)
                projCodes.Item(vc.Item(i).ProjTypeCode3).Add(vc.Item(i).ProjCode3)
            End If

            If vc.Item(i).ProjCode4 = "" Then Continue For
            If Not String.IsNullOrEmpty(vc.Item(i).ProjTypeCode4) AndAlso Not projCodes.Item(vc.Item(i).ProjTypeCode4).Contains(vc.Item(i).ProjCode4) Then
                dr = dt.NewRow
                dr("ProjTypeCode") = vc.Item(i).ProjTypeCode4
                dr("ProjCode") = vc.Item(i).ProjCode4
                dr("ProjName") = vc.Item(i).ProjName4
                dr("ProjParentCode") = ""

                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dt.Rows.Add(dr)
                projCodes.Item(vc.Item(i).ProjTypeCode4).Add(vc.Item(i).ProjCode4)
            End If

            If vc.Item(i).ProjCode5 = "" Then Continue For
            If Not String.IsNullOrEmpty(vc.Item(i).ProjTypeCode5) AndAlso Not projCodes.Item(vc.Item(i).ProjTypeCode5).Contains(vc.Item(i).ProjCode5) Then
                dr = dt.NewRow
                dr("ProjTypeCode") = vc.Item(i).ProjTypeCode5
                dr("ProjCode") = vc.Item(i).ProjCode5
                dr("ProjName") = vc.Item(i).ProjName5
                dr("ProjParentCode") = ""

                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dt.Rows.Add(dr)
                projCodes.Item(vc.Item(i).ProjTypeCode5).Add(vc.Item(i).ProjCode5)
            End If

            If vc.Item(i).ProjCode6 = "" Then Continue For
            If Not String.IsNullOrEmpty(vc.Item(i).ProjTypeCode6) AndAlso Not projCodes.Item(vc.Item(i).ProjTypeCode6).Contains(vc.Item(i).ProjCode6) Then
                dr = dt.NewRow
                dr("ProjTypeCode") = vc.Item(i).ProjTypeCode6
                dr("ProjCode") = vc.Item(i).ProjCode6
                dr("ProjName") = vc.Item(i).ProjName6
                dr("ProjParentCode") = ""

                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dt.Rows.Add(dr)
                projCodes.Item(vc.Item(i).ProjTypeCode6).Add(vc.Item(i).ProjCode6)
            End If
        Next

        ' The table is written with its schema to a fresh temporary file, and the path goes to
        ' TranData. The method returns True regardless of what TranData reports.
        Dim xmlPath As String = Path.GetTempFileName
        dt.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(xmlPath)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Publishes the fixed set of seven project types, with ZDY covering every unrecognised
    ''' auxiliary label. These codes must stay in step with the mapping in AddAccountRow and the
    ''' keys in TransferProject.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim dr As DataRow
        '原有项目约定编码 现在无法识别系统 采用 默认 ZY 
        'ZY 职员
        'KH 客户
        'GYS 供应商
        'CH 存货
        'XM 项目
        'BM 部门
        Dim dt As DataTable = New DataTable("ProjectType")
        dt.Columns.Add("ProjTypeCode", GetType(String))
        dt.Columns.Add("ProjTypeName", GetType(String))

        dr = dt.NewRow()
        dr(0) = "ZY"
        dr(1) = "职员"
        dt.Rows.Add(dr)

        dr = dt.NewRow()
        dr(0) = "KH"
        dr(1) = "客户"
        dt.Rows.Add(dr)

        dr = dt.NewRow()
        dr(0) = "GYS"
        dr(1) = "供应商"
        dt.Rows.Add(dr)

        dr = dt.NewRow()
        dr(0) = "CH"
        dr(1) = "存货"
        dt.Rows.Add(dr)

        dr = dt.NewRow()
        dr(0) = "XM"
        dr(1) = "项目"
        dt.Rows.Add(dr)

        dr = dt.NewRow()
        dr(0) = "BM"
        dr(1) = "部门"
        dt.Rows.Add(dr)

        dr = dt.NewRow()
        dr(0) = "ZDY"
        dr(1) = "自定义"
        dt.Rows.Add(dr)

        Dim xmlPath As String = Path.GetTempFileName
        dt.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(xmlPath)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Publishes the account list as flat, level-1 detail accounts. Category text maps to 1–6, and
    ''' any other text aborts with an exception naming the account. Up to six auxiliary type codes
    ''' are copied from listcode in order.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim dt As DataTable = New DataTable("Account")
        dt.Columns.Add("AcctCode", GetType(String))
        dt.Columns.Add("AcctName", GetType(String))
        dt.Columns.Add("AcctCate", GetType(String))
        dt.Columns.Add("AcctDC", GetType(String))
        dt.Columns.Add("AcctProjCount", GetType(String))

        dt.Columns.Add("AcctProjTypeCode1", GetType(String))
        dt.Columns.Add("AcctProjTypeCode2", GetType(String))
        dt.Columns.Add("AcctProjTypeCode3", GetType(String))
        dt.Columns.Add("AcctProjTypeCode4", GetType(String))
        dt.Columns.Add("AcctProjTypeCode5", GetType(String))
        dt.Columns.Add("AcctProjTypeCode6", GetType(String))

        dt.Columns.Add("AcctIsDetail", GetType(String))
        dt.Columns.Add("AcctLevel", GetType(String))
        dt.Columns.Add("AcctParent", GetType(String))

        dt.Columns.Add("FX_SFSLHS", GetType(String))
        dt.Columns.Add("FX_SLHSUnit", GetType(String))
        dt.Columns.Add("FX_SFQMTH", GetType(String))

        dt.Columns.Add("FX_WBBZ", GetType(String))

        Dim dc As List(Of Account) = CType(CurrentRowItem.ExpPara.Item(AccountList), List(Of Account))
        Dim dr As DataRow

        For i As Integer = 0 To dc.Count - 1
            dr = dt.NewRow()
            dr("AcctCode") = dc(i).AcctCode
            '1、资产，2负债，3权益 4、成本 5、损益。6、共同
            Select Case dc(i).AcctLB
                Case "资产"
                    dr("AcctCate") = 1
                Case "负债"
                    dr("AcctCate") = 2
                Case "所有者权益"
                    dr("AcctCate") = 3
                Case "成本"
                    dr("AcctCate") = 4
                Case "损益"
                    dr("AcctCate") = 5
                Case "共同"
                    dr("AcctCate") = 6
                Case Else
                    Throw New Exception(dc(i).AcctCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
            End Select
            dr("AcctName") = dc(i).AcctName
            ' Any direction text other than 贷方, including an empty cell, is published as debit
            ' (1).
            dr("AcctDC") = IIf(dc(i).AcctDC = "贷方", "-1", "1")
            ' The count and the type codes below come from listcode in the order AddAccountRow
            ' built it, which is also the order AddBalRow used to assign project slots.
            dr("AcctProjCount") = dc(i).listcode.Count
            If dc(i).listcode.Count > 0 Then dr("AcctProjTypeCode1") = dc(i).listcode(0)
            If dc(i).listcode.Count > 1 Then dr("AcctProjTypeCode2") = dc(i).listcode(1)
            If dc(i).listcode.Count > 2 Then dr("AcctProjTypeCode3") = dc(i).listcode(2)
            If dc(i).listcode.Count > 3 Then dr("AcctProjTypeCode4") = dc(i).listcode(3)
            If dc(i).listcode.Count > 4 Then dr("AcctProjTypeCode5") = dc(i).listcode(4)
            If dc(i).listcode.Count > 5 Then dr("AcctProjTypeCode6") = dc(i).listcode(5)

            dr("AcctParent") = ""
            dr("AcctLevel") = "1"
            dr("AcctIsDetail") = "1"
            dr("FX_SFSLHS") = IIf(dc(i).isslhs, 1, 0)
            dr("FX_SLHSUnit") = ""

            ' The unit is taken from the balance rows with the same AcctCode. The loop does not
            ' stop at the first match, so the last matching row wins: rows with units 件 then 箱
            ' give 箱.
            Dim vc As New List(Of Balance)
            vc = CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance))
            For Each bal As Balance In vc
                If bal.AcctCode = dc(i).AcctCode Then
                    dr("FX_SLHSUnit") = bal.FX_Acct_SLHSDW
                End If

            Next


            dr("FX_SFQMTH") = 0
            dr("FX_WBBZ") = dc(i).wbDM

            dt.Rows.Add(dr)
        Next
        Dim xmlPath As String = Path.GetTempFileName
        dt.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(xmlPath)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Derives a parent code from a list of code lengths per level, expected in ascending order.
    ''' When the code's length equals the length at level i (i ≥ 1), the parent is the prefix of the
    ''' previous level's length. With lengths [4, 6, 8], 112201 gives 1122. Both 1122 and a code
    ''' whose length is not listed give an empty string.
    ''' </summary>
    Private Function GetParentCode(ByVal lenList As List(Of Integer), ByVal sAcctCode As String) As String
        GetParentCode = ""
        If sAcctCode = "" Then Exit Function
        If lenList Is Nothing OrElse lenList.Count < 1 Then Exit Function
        For i As Integer = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(i) Then
                GetParentCode = sAcctCode.Substring(0, lenList(i - 1))
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Publishes one opening-balance row per balance-list entry, signing amounts by the account's
    ''' direction. Auxiliary rows carry the parent code at this point, which is what lets them find
    ''' their account.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim dc As Account
        Dim dt As DataTable = New DataTable("Balance")

        dt.Columns.Add("AcctCode", GetType(String))
        dt.Columns.Add("ProjCode1", GetType(String))
        dt.Columns.Add("ProjCode2", GetType(String))
        dt.Columns.Add("ProjCode3", GetType(String))
        dt.Columns.Add("ProjCode4", GetType(String))
        dt.Columns.Add("ProjCode5", GetType(String))
        dt.Columns.Add("ProjCode6", GetType(String))
        dt.Columns.Add("BegBal", GetType(String))
        dt.Columns.Add("BegQty", GetType(String))

        dt.Columns.Add("FX_CurNO", GetType(String))
        dt.Columns.Add("FX_CurName", GetType(String))
        dt.Columns.Add("FX_BAmount_s", GetType(String))

        dt.Columns.Add("FX_LJ_JF", GetType(String))
        dt.Columns.Add("FX_LJ_DF", GetType(String))

        dt.Columns.Add("FX_LJ_JF_WB", GetType(String))
        dt.Columns.Add("FX_LJ_DF_WB", GetType(String))

        dt.Columns.Add("FX_LJ_JF_SL", GetType(String))
        dt.Columns.Add("FX_LJ_DF_SL", GetType(String))

        Dim dr As DataRow
        Dim qc As List(Of Balance) = CType(CurrentRowItem.ExpPara.Item(BalList), List(Of Balance))

        For i As Integer = 0 To qc.Count - 1
            dr = dt.NewRow

            dr("AcctCode") = qc(i).AcctCode
            dr("ProjCode1") = qc(i).ProjCode1
            dr("ProjCode2") = qc(i).ProjCode2
            dr("ProjCode3") = qc(i).ProjCode3
            dr("ProjCode4") = qc(i).ProjCode4
            dr("ProjCode5") = qc(i).ProjCode5
            dr("ProjCode6") = qc(i).ProjCode6
            ' A balance row whose account is missing from the account list stops the transfer,
            ' because the direction needed for the sign below is unknown.
            dc = GetOutAccount(qc(i).AcctCode)
            If dc.AcctCode = "" Then
                Throw New Exception("在科目表中未找到科目[" & qc(i).AcctCode & "],无法初始化科目方向！")
            End If

            ' A non-zero credit opening takes precedence over the debit opening. For a 借方 account
            ' the credit amount is negated and the debit kept; for any other direction it is the
            ' reverse. A 借方 account with B_C = 200 gives -200, and a credit-side account with B_D
            ' = 50 and B_C = 0 gives -50.
            If qc(i).B_C <> 0 Then
                If dc.AcctDC = "借方" Then
                    dr("BegBal") = qc(i).B_C * -1
                Else
                    dr("BegBal") = qc(i).B_C
                End If
            Else
                If dc.AcctDC = "借方" Then
                    dr("BegBal") = qc(i).B_D
                Else
                    dr("BegBal") = qc(i).B_D * -1
                End If
            End If


            dr("BegQty") = qc(i).B_Num
            ' The currency value fills both the currency code column and the currency name column.
            dr("FX_CurNO") = qc(i).FX_Acct_WBBZ
            dr("FX_CurName") = qc(i).FX_Acct_WBBZ
            ' The original-currency opening amounts follow the same sign rule as the base amounts.
            If qc(i).B_WB_C <> 0 Then
                If dc.AcctDC = "借方" Then
                    dr("FX_BAmount_s") = qc(i).B_WB_C * -1
                Else
                    dr("FX_BAmount_s") = qc(i).B_WB_C
                End If
            Else
                If dc.AcctDC = "借方" Then
                    dr("FX_BAmount_s") = qc(i).B_WB_D
                Else
                    dr("FX_BAmount_s") = qc(i).B_WB_D * -1
                End If
            End If


            dr("FX_LJ_JF") = qc(i).FX_BAL_LJJF
            dr("FX_LJ_DF") = qc(i).FX_BAL_LJDF

            dr("FX_LJ_JF_WB") = qc(i).FX_BAL_WBLJJF
            dr("FX_LJ_DF_WB") = qc(i).FX_BAL_WBLJDF

            dr("FX_LJ_JF_SL") = qc(i).FX_BAL_SLLJJF
            dr("FX_LJ_DF_SL") = qc(i).FX_BAL_SLLJDF

            dt.Rows.Add(dr)
        Next
        Dim xmlPath As String = Path.GetTempFileName
        dt.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(xmlPath)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' No full balance table is built here; an empty path goes to TranData and its result is
    ''' returned.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim tfile As String = ""

        Return CurrentTransfer.TranData(tfile)
    End Function


    ''' <summary>
    ''' Publishes one row per voucher line in reading order. IntPeriod is the two characters at
    ''' index 5 of the date text, kept as text, so 2021-07-15 gives 07. Flag and group stay empty,
    ''' and the maker column receives Person1, which AddVchRow sets to an empty string.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim dt As DataTable = New DataTable("Voucher")

        dt.Columns.Add("Flag", GetType(String))
        dt.Columns.Add("MakeDate", GetType(String))
        dt.Columns.Add("IntPeriod", GetType(String))
        dt.Columns.Add("VchGroup", GetType(String))
        dt.Columns.Add("GroupNum", GetType(String))
        dt.Columns.Add("AttachmentCount", GetType(String))
        dt.Columns.Add("AcctCode", GetType(String))
        dt.Columns.Add("ProjCode1", GetType(String))
        dt.Columns.Add("ProjCode2", GetType(String))
        dt.Columns.Add("ProjCode3", GetType(String))
        dt.Columns.Add("ProjCode4", GetType(String))
        dt.Columns.Add("ProjCode5", GetType(String))
        dt.Columns.Add("ProjCode6", GetType(String))
        dt.Columns.Add("Summary", GetType(String))
        dt.Columns.Add("DebitBal", GetType(String))
        dt.Columns.Add("CreditBal", GetType(String))
        dt.Columns.Add("DebitQty", GetType(String))
        dt.Columns.Add("CreditQty", GetType(String))
        dt.Columns.Add("MakeUser", GetType(String))
        dt.Columns.Add("FX_CurNO", GetType(String))
        dt.Columns.Add("FX_CurName", GetType(String))
        dt.Columns.Add("FX_Price", GetType(String))
        dt.Columns.Add("FX_Rate", GetType(String))
        dt.Columns.Add("FX_UnitID", GetType(String))
        dt.Columns.Add("FX_Amount_s", GetType(String))

        Dim pc As List(Of Vch) = CType(CurrentRowItem.ExpPara.Item(VchList), List(Of Vch))
        Dim dr As DataRow
        For i As Integer = 0 To pc.Count - 1
            dr = dt.NewRow

            dr("Flag") = ""
            dr("MakeDate") = pc(i).VchDate
            dr("IntPeriod") = pc(i).VchDate.Substring(5, 2)
            dr("VchGroup") = ""
            dr("GroupNum") = pc(i).VchNO
            dr("AttachmentCount") = pc(i).AttachCount
            dr("AcctCode") = pc(i).AcctCode
            dr("Summary") = pc(i).Summary
            dr("DebitBal") = pc(i).Debit
            dr("CreditBal") = pc(i).Credit
            ' Quantity goes to the debit side when the line has no credit amount, and to the
            ' credit side otherwise. Num 5 with Credit 0 gives DebitQty 5 and CreditQty 0; with
            ' Credit 80 it gives 0 and 5.
            dr("DebitQty") = IIf(pc(i).Credit = 0, pc(i).Num, 0)
            dr("CreditQty") = IIf(pc(i).Credit = 0, 0, pc(i).Num)

            dr("MakeUser") = pc(i).Person1
            dr("ProjCode1") = pc(i).ProjCode1
            dr("ProjCode2") = pc(i).ProjCode2
            dr("ProjCode3") = pc(i).ProjCode3
            dr("ProjCode4") = pc(i).ProjCode4
            dr("ProjCode5") = pc(i).ProjCode5
            dr("ProjCode6") = pc(i).ProjCode6
            dr("FX_CurNO") = pc(i).ForCode
            dr("FX_CurName") = pc(i).ForCode
            dr("FX_Price") = pc(i).Price
            dr("FX_Rate") = pc(i).Exchange

            dr("FX_UnitID") = pc(i).Unit
            dr("FX_Amount_s") = pc(i).ForAmount

            dt.Rows.Add(dr)
        Next

        Dim xmlPath As String = Path.GetTempFileName
        dt.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(xmlPath)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' As with the other inventory, wage and asset-category hooks below, no table is built and an
    ''' empty path is passed to TranData.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim tfile As String = ""
        tfile = ""

        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim tfile As String = ""
        Return Me.CurrentTransfer.TranData(tfile)
    End Function

    ''' <summary>
    ''' Publishes one card per stored asset row. The asset code serves as both card number and code,
    ''' and QMLJZJ becomes the summed depreciation. Because ReadFA reads every monthly sheet, an
    ''' asset present in several months yields several cards.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim dt As DataTable = New DataTable("FACard")

        dt.Columns.Add("FACate", GetType(String))
        dt.Columns.Add("FACardNO", GetType(String))
        dt.Columns.Add("FACode", GetType(String))
        dt.Columns.Add("FAName", GetType(String))
        dt.Columns.Add("FAModel", GetType(String))
        dt.Columns.Add("FAUnit", GetType(String))
        dt.Columns.Add("FAQty", GetType(String))
        dt.Columns.Add("FADate", GetType(String))
        dt.Columns.Add("FADeprMethod", GetType(String))
        dt.Columns.Add("FAYear", GetType(String))
        dt.Columns.Add("FAOrgValue", GetType(String))
        dt.Columns.Add("FASumDepr", GetType(String))
        dt.Columns.Add("FARate", GetType(String))
        dt.Columns.Add("FX_WUseMonths", GetType(String))
        dt.Columns.Add("FX_DeprMonths", GetType(String))
        dt.Columns.Add("FX_AssetValue", GetType(String))
        dt.Columns.Add("FX_AssetDecPreValueT", GetType(String))
        dt.Columns.Add("FX_AssetCheckAcct", GetType(String))
        dt.Columns.Add("FX_DeprSumCheckAcctv", GetType(String))
        dt.Columns.Add("FX_AMiuValueRead", GetType(String))

        Dim faList As List(Of FA) = CType(CurrentRowItem.ExpPara.Item(FAList), List(Of FA))
        Dim dr As DataRow
        For i As Integer = 0 To faList.Count - 1
            dr = dt.NewRow
            dr("FACate") = ""
            dr("FACardNO") = faList(i).FACode
            dr("FACode") = faList(i).FACode
            dr("FAName") = faList(i).FAName
            dr("FAModel") = ""
            dr("FAUnit") = ""
            dr("FAQty") = "0"
            dr("FADate") = faList(i).FADate
            dr("FADeprMethod") = faList(i).FADeprMethod
            dr("FAYear") = faList(i).FAYear
            dr("FAOrgValue") = faList(i).FAOrgValue
            dr("FASumDepr") = faList(i).QMLJZJ
            dr("FARate") = faList(i).FARate
            dr("FX_WUseMonths") = faList(i).FADeprMethod
            dr("FX_DeprMonths") = "0"
            dr("FX_AssetValue") = faList(i).JZ
            dr("FX_AssetDecPreValueT") = "0"

            ' Only the text before the first space of the account cell is kept, so 1601 固定资产
            ' becomes 1601; a cell without a space is used whole.
            If faList(i).FYKM.IndexOf(" ") > -1 Then
                dr("FX_AssetCheckAcct") = Split(faList(i).FYKM, " ")(0)
            Else
                dr("FX_AssetCheckAcct") = faList(i).FYKM
            End If

            If faList(i).ZJKM.IndexOf(" ") > -1 Then
                dr("FX_DeprSumCheckAcctv") = Split(faList(i).ZJKM, " ")(0)
            Else
                dr("FX_DeprSumCheckAcctv") = faList(i).ZJKM
            End If
            dr("FX_AMiuValueRead") = ""

            dt.Rows.Add(dr)
        Next

        Dim xmlPath As String = Path.GetTempFileName
        dt.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(xmlPath)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Publishes one depreciation row per stored asset row, with the monthly depreciation amount
    ''' taken from column 11.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim dt As DataTable = New DataTable("FADepreciation")

        dt.Columns.Add("FAPeriod", GetType(String))
        dt.Columns.Add("FADate", GetType(String))
        dt.Columns.Add("FACardNo", GetType(String))
        dt.Columns.Add("FABegOrgValue", GetType(String))
        dt.Columns.Add("FACurRate", GetType(String))
        dt.Columns.Add("FACurDepr", GetType(String))
        dt.Columns.Add("FAGroup", GetType(String))
        dt.Columns.Add("FAGroupNum", GetType(String))

        Dim faList As List(Of FA) = CType(CurrentRowItem.ExpPara.Item(FAList), List(Of FA))
        Dim dr As DataRow
        For i As Integer = 0 To faList.Count - 1
            dr = dt.NewRow

            ' IntPeriod here is the month parsed from the sheet name in ReadFA, not a year.
            dr("FAPeriod") = faList(i).IntPeriod
            dr("FADate") = faList(i).FADate
            dr("FACardNo") = faList(i).FACode
            dr("FABegOrgValue") = faList(i).FAOrgValue
            dr("FACurRate") = faList(i).FARate
            dr("FACurDepr") = faList(i).MonthZJ
            dr("FAGroup") = ""
            dr("FAGroupNum") = ""

            dt.Rows.Add(dr)

        Next

        Dim xmlPath As String = Path.GetTempFileName
        dt.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(xmlPath)
        dt.Clear()
        Return True
    End Function


#End Region

#Region "结构设置"
    ''' <summary>
    ''' One balance row. As a structure, list elements are copies, and updates must be written back
    ''' into the list, as the foreign-currency and quantity handlers do. code keeps the raw sheet
    ''' code while AcctCode may hold the parent code. AcctFrom records which reader created the row
    ''' and is iBal when the parameterless form is used.
    ''' </summary>
    Public Structure Balance
        Public IntPeriod As Integer
        Public AcctCode As String
        '暂不考虑有以下信息的情况。
        Public AcctName As String
        Public code As String '从AcctCode衍生出额的值
        '超目级信息的存在，几乎所有的表中都有该信息。目前认为都是一组信息存在，只要有第一组信息，不管有没有第二、三必有第一
        Public ProjTypeCode1 As String
        Public ProjCode1 As String
        Public ProjName1 As String

        Public ProjTypeCode2 As String
        Public ProjCode2 As String
        Public ProjName2 As String

        Public ProjTypeCode3 As String
        Public ProjCode3 As String
        Public ProjName3 As String

        Public ProjTypeCode4 As String
        Public ProjCode4 As String
        Public ProjName4 As String

        Public ProjTypeCode5 As String
        Public ProjCode5 As String
        Public ProjName5 As String

        Public ProjTypeCode6 As String
        Public ProjCode6 As String
        Public ProjName6 As String


        Public B_D As Double
        Public B_C As Double
        Public D As Double
        Public C As Double
        Public E_D As Double
        Public E_C As Double

        '--20130219修订后
        '就一个本年累计信息
        Public Y_D As Double
        Public Y_C As Double

        Public B_WB_D As Double ' "折算金额:期初本位币_借 DECIMAL(18, 2),
        Public B_WB_C As Double ' "折算金额:期初本位币_贷 DECIMAL(18, 2),
        Public B_Num As Double '	期初数量 DECIMAL(18,2),

        Public FX_Acct_SFSLHS As Integer '科目信息:是否数量核算
        Public FX_Acct_SLHSDW As String '科目信息:数量核算单位
        Public FX_Acct_SFQMTH As Integer '科目信息:是否期末调汇
        Public FX_Acct_WBBZ As String ' 科目信息:外币币种

        Public FX_BAL_YBQC As Double
        Public FX_BAL_LJJF As Double ' "结转信息:本年累计借方 DECIMAL(18, 2),
        Public FX_BAL_LJDF As Double ' "结转信息:本年累计贷方 DECIMAL(18, 2),
        Public FX_BAL_WBLJJF As Double ' "外币结转信息:累计借方 DECIMAL(18, 2),
        Public FX_BAL_WBLJDF As Double ' "结转信息:累计贷方 DECIMAL(18, 2),
        Public FX_BAL_SLLJJF As Double ' "结转信息:数量累计借方 DECIMAL(18, 2),
        Public FX_BAL_SLLJDF As Double ' "结转信息:数量累计贷方 DECIMAL(18, 2),

        ''' <summary>
        ''' Read-only auto-property; the constructor sets it through _AcctFrom, the backing field VB
        ''' generates for it.
        ''' </summary>
        Public ReadOnly Property AcctFrom As AcctFrom

        ''' <summary>
        ''' Used by the voucher, quantity and foreign-currency paths to tag the rows they create;
        ''' AddBalRow uses the parameterless form.
        ''' </summary>
        Public Sub New(_v As AcctFrom)
            Me._AcctFrom = _v
        End Sub

    End Structure

    ''' <summary>
    ''' One voucher line as filled by AddVchRow. There are six project slots, and the reader fills
    ''' at most five.
    ''' </summary>
    Public Structure Vch
        Public VchNO As String '编号
        Public VchDate As String '日期
        Public AttachCount As Integer
        Public Summary As String   '摘要  
        Public AcctCode As String
        Public AcctName As String
        Public Debit As Double
        Public Credit As Double

        '----项目核算信息
        Public ProjName1 As String
        Public ProjCode1 As String

        Public ProjName2 As String
        Public ProjCode2 As String

        Public ProjName3 As String
        Public ProjCode3 As String

        Public ProjName4 As String
        Public ProjCode4 As String

        Public ProjName5 As String
        Public ProjCode5 As String

        Public ProjName6 As String
        Public ProjCode6 As String

        Public Num As Double
        Public Unit As String
        Public Price As Double

        Public ForCode As String
        Public ForAmount As Double
        Public Exchange As Double '	汇率 DECIMAL(18, 2),

        Public Person1 As String  '人员
        Public Person2 As String  '人员
    End Structure

    ''' <summary>
    ''' One account-table entry. listcode is a reference-type list, so copies of the structure share
    ''' it. A default Account, as GetOutAccount returns for a missing code, has listcode and its
    ''' string fields set to Nothing.
    ''' </summary>
    Public Structure Account
        Public AcctCode As String
        Public AcctName As String

        Public AcctDC As String
        Public AcctLB As String
        Public fzhs As String '辅助核算
        Public wbMC As String '外币名称
        Public wbDM As String '外币代码
        Public sldw As String '数量单位
        Public JC As String
        Public isslhs As Boolean
        Public listcode As List(Of String)
    End Structure


#Region "账表数据类结构"

    ''' <summary>
    ''' Origin of a balance row, set where each row is created. iBal is the default on rows from
    ''' AddBalRow; iVch, iQty and iWB tag rows created from a voucher line, the quantity ledger and
    ''' the foreign-currency table.
    ''' </summary>
    Public Enum AcctFrom
        iBal = 0 : iVch = 1 : iQty = 2 : iWB = 3
    End Enum

    ''' <summary>
    ''' One fixed-asset row as copied by AddFA; IntPeriod holds the month from the sheet name.
    ''' </summary>
    Public Structure FA '固定资产
        Public IntPeriod As Integer
        Public FACode As String '资产编码
        Public FAName As String '资产名称
        Public FADate As String '开始日期
        Public FAOrgValue As Double '原值
        Public FAYear As Integer '年
        Public FADeprMethod As String '摊销方法
        Public FARate As Double '月折旧率
        Public QCLJZJ As Double
        Public JZ As Double
        Public MonthZJ As Double '月折旧额
        Public QMLJZJ As Double '累计折旧
        Public FYKM As String '成本科目
        Public ZJKM As String '折旧科目
        Public RLDate As String '入帐月份
    End Structure

    ''' <summary>
    ''' One foreign-currency row. Each quartet of amount fields is filled from four adjacent sheet
    ''' columns, starting at the located block column.
    ''' </summary>
    Public Structure Foreigncurrency '外币余额表
        Public IntPeriod As Integer
        Public KMDM As String '科目代码
        Public KMMC As String '科目名称
        Public BZ As String '币种
        Public QCJFYB As Double '期初借方_原币
        Public QCJFBWB As Double '期初借方本位币
        Public QCDFYB As Double '期初贷方_原币
        Public QCDFBWB As Double '期初贷方本位币
        Public BQJFYB As Double '本期借方_原币
        Public BQJFBWB As Double '本期借方本位币
        Public BQDFYB As Double '本期贷方_原币
        Public BQDFBWB As Double '本期贷方本位币
        Public BNJFYBLJ As Double '本年借方原币累计
        Public BNJFBWBLJ As Double '本年借方本位币累计
        Public BNDFYBLJ As Double '本年贷方原币累计
        Public BNDFBNWLJ As Double '本年贷方本位币累计
        Public QMJFYB As Double '期末借方_原币
        Public QMJFBWB As Double '期末借方本位币
        Public QMDFYB As Double '期末贷方_原币
        Public QMDFBWB As Double '期末贷方本位币
    End Structure

    ''' <summary>
    ''' One quantity-ledger row. Amounts go to the debit or credit fields according to the row's
    ''' direction cell, and the yearly fields stay 0 when their columns were not found.
    ''' </summary>
    Public Structure QtyBal '数量余额表
        Public IntPeriod As Integer
        Public KMDM As String '科目代码
        Public KMMC As String '科目名称
        Public JLDW As String '计量单位
        Public QCSL As Double '期初数量
        Public QCDJ As Double '期初单价
        Public QCJF As Double '期初借方
        Public QCDF As Double '期初贷方
        Public BQRKSL As Double '本期入库数量
        Public BQRKJE As Double '本期入库金额
        Public BQCKSL As Double '本期出库数量
        Public BQCKJE As Double '本期出库金额
        Public BNRKSL As Double '本年累入库数量
        Public BNRKJE As Double '本年累入库金额
        Public BNCKSL As Double '本年累计出库数量
        Public BNCKJE As Double '本年累计出库金额
        Public QMSL As Double '期末数量
        Public QMDJ As Double '期末单价
        Public QMJF As Double '期末借方
        Public QMDF As Double '期末贷方
    End Structure
#End Region
#End Region

End Class
