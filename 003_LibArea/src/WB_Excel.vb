' Collects ledger data for each company and year from Excel workbooks whose file names mark their
' role: 科目余额表- balance files, a 科目列表- account list, 凭证列表 voucher lists and 明细账- detail ledgers.
' GetAccounts makes one FinRowItem per company and year, and each row's ExpPara holds typed lists
' under the key constants. CustomizeDataRow fills those lists in a fixed order: accounts first,
' since the balance, voucher and currency readers look accounts up, then balances, vouchers and
' foreign currency. The Transfer methods turn the lists into DataTables, write each one as XML
' with its schema to a temp file and hand that file's path to CurrentTransfer.
Imports Core
Imports Core.Enums
Imports Std
Imports Extend

''' <summary>
''' Every reader finds its columns by scanning the first eleven rows for exact header texts and
''' keeps the first column index where each text appears. Headers are searched for this way because
''' the Excel connection is opened with HDR=NO, so they arrive as ordinary data rows. Parsed rows
''' are stored as structures inside the current row's ExpPara lists. Structures are copied when
''' read, so code that edits a list element reads it into a variable, changes it and assigns it back
''' by index.
''' </summary>
Public Class WB_Excel
    Inherits LibFinCollect

#Region " 变量说明 "

    ''' <summary>
    ''' Set by GetPeriods from the row's StartPeriod entry, with 0 taken as 1, so after a call it
    ''' holds the first period of the row that was asked for last.
    ''' </summary>
    Private startP As Integer = 1 'Form.txt
    ''' <summary>基本信息表[科目基本信息、科目期初信息]</summary>
    Private Const VchList As String = "VchList"
    ''' <summary>科目余额表</summary>
    Private Const BalList As String = "BalList"
    ''' <summary>固定资产清单</summary>
    Private Const FAList As String = "FAList"
    ''' <summary>汇总科目表</summary>
    Private Const TotalAccountCode As String = "TotalAccountCode"
    ''' <summary>科目表</summary>
    Private Const AccountList As String = "AccountList"
    ''' <summary>外币账</summary>
    Private Const ForeigncurrencyList As String = "ForeigncurrencyList"
    ''' <summary>数量账</summary>
    Private Const QtyBalList As String = "QtyBalList"


    ''' <summary>
    ''' Accounting-system name that ReadAccount takes from the text after 科目列表- in the account-list
    ''' file name, for example 2013小企业. ReadAccount checks it at once through getKMLB, and
    ''' TransferAccount passes it to getKMLB again for every account to get the category.
    ''' </summary>
    Private strkjzd As String = ""
    ''' <summary>
    ''' Maps each auxiliary type to its items (item code to item name). TransferProjectType empties
    ''' and fills it for the row being transferred, and TransferProject reads it.
    ''' </summary>
    Private dichs As New Dictionary(Of String, Dictionary(Of String, String))

#End Region

#Region " 基础设置 "

    ''' <summary>
    ''' Sets the connection type to Excel with empty credentials and adds a search filter for *.xls
    ''' workbooks. Every reader treats ConnectParamter.DataBase as a list of workbook paths
    ''' separated by ';'.
    ''' </summary>
    Protected Overrides Sub Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.iExcel
        Me.CurrentMainConfig.ConnectParamter.User = ""
        Me.CurrentMainConfig.ConnectParamter.Password = ""
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("数据文件", "*.xls", True))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim tmplist As New List(Of Std.SearchParameter)
        Return tmplist
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per distinct company and year found in 科目余额表 file names. A file counts
    ''' when its name holds 科目余额表-, 年 and 期 and it has a sheet whose name contains 科目余额表# with at
    ''' least five rows among the first ten. The year, period and company come from the file name,
    ''' not from the sheet. If no row results it throws, so callers never receive an empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
#Region " 读取汇总表 "
        Dim re As New List(Of FinRowItem)

        Dim listName As New List(Of String)
        Dim tmpName As String = ""
        Dim tmpYear As Integer = 0
        Dim tmpPer As Integer = 0

        Dim newRowItem As FinRowItem

        ' HDR=NO makes the first sheet row ordinary data, which is why every reader looks for
        ' header text inside the rows. IMEX=1 makes the Jet driver read mixed-type columns as
        ' text. The provider made here is then passed to CreateProviderFrom for each file below.
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, Me.CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")

        For Each sFilePath As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFile As String = Extend.FileOperator.GetFileNameWOExt(sFilePath)
            ' Each test is negated and joined by Or, so a file is skipped unless its name holds
            ' all three parts: 科目余额表-, 年 and 期.
            If (Not sFile.Contains("科目余额表-") Or Not sFile.Contains("年") Or Not sFile.Contains("期")) Then
                Continue For
            End If
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBased, sFilePath)
            ' Each row of the table that GetTables returns carries one sheet name in its
            ' TABLE_NAME column.
            Dim dt As DataTable = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If Common.CheckEmpty(dt) Then Continue For
            For j As Integer = 0 To dt.Rows.Count - 1
                Dim sName As String = CStr(dt.Rows(j)("TABLE_NAME"))
                If Not sName.Contains("科目余额表#") Then
                    Continue For
                End If

                ' Only the first ten rows are fetched, which is enough to tell whether the sheet
                ' has content. A sheet with fewer than five of those rows is passed over.
                Me.CurrentMainConfig.MainConn.CommandText = "select Top 10 * from [" & sName & "]"
                Dim tmpdt As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable
                If Common.CheckEmpty(tmpdt) OrElse tmpdt.Rows.Count < 5 Then Continue For

                tmpName = ""
                tmpPer = 0
                tmpYear = 0
                ' The file name is parsed once per qualifying sheet. For 科目余额表-<year>年第3期-A the
                ' split on - gives {科目余额表, <year>年第3期, A}. Any other part count throws instead of
                ' skipping, which stops the whole scan; a company name that holds a hyphen is one
                ' such case.
                Dim filename() As String = sFile.Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
                If filename.Length <> 3 Then
                    Throw New Exception("科目余额表的命名不符合规则！")
                End If
                tmpName = filename(2).Trim
                ' Splitting <year>年第3期 on 年第 and 期 gives {<year>, 3}. A middle part written
                ' without 第, such as <year>年3期, splits into a single piece and throws.
                Dim nYear As String() = filename(1).Split(New String() {"年第", "期"}, StringSplitOptions.RemoveEmptyEntries)
                If nYear.Length <> 2 Then
                    Throw New Exception("科目余额表的命名不符合规则！")
                End If
                tmpYear = Common.FormatValue(nYear(0), iDataFormat.iInteger, Nothing, -1)
                tmpPer = Common.FormatValue(nYear(1), iDataFormat.iInteger, Nothing, -1)


                ' A parsed year of 0 or a blank company skips the sheet without throwing.
                If tmpYear = 0 Or tmpName = "" Then Continue For
                ' The key is the company name followed by the year. A second file for the same
                ' company and year, such as the 第4期 file met after the 第3期 file, is skipped, so
                ' the row keeps the period of the file met first. Sheets of one file share that
                ' key too, so one file yields at most one row.
                If listName.Contains(tmpName & tmpYear) Then Continue For

                listName.Add(tmpName & tmpYear)
                ' The period is kept in the row's ExpPara, so GetPeriods uses the period of the
                ' row being processed.
                newRowItem = New FinRowItem
                newRowItem.ExpPara.Add("StartPeriod", tmpPer)
                newRowItem.Code = ""
                newRowItem.Name = tmpName
                newRowItem.CompanyName = tmpName
                '添加卡片
                newRowItem.ExpPara.Add(VchList, New List(Of Vch))
                newRowItem.ExpPara.Add(BalList, New List(Of Balance))
                newRowItem.ExpPara.Add(FAList, New List(Of FA))
                newRowItem.ExpPara.Add(TotalAccountCode, New List(Of String))
                newRowItem.ExpPara.Add(AccountList, New List(Of Account))
                newRowItem.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
                newRowItem.ExpPara.Add(QtyBalList, New List(Of QtyBal))

                newRowItem.YearEnd = 1
                newRowItem.Year = tmpYear
                re.Add(newRowItem)
            Next

        Next

        If re.Count = 0 Then Throw New Exception("读取账套信息失败，选择文件中未发现科目余额表或格式有误！")

        Return re
#End Region
    End Function
    ''' <summary>
    ''' Returns an empty name. GetAccounts sets each row's company name from its file name instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Offers only the year parsed from the current row's file name, so each row is collected for a
    ''' single year.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim re As New List(Of Integer)
        re.Add(CurrentRowItem.Year)
        Return re
    End Function
    ''' <summary>
    ''' Lists the periods from the row's StartPeriod through 12. A file named with 第3期 gives 3 to
    ''' 12. A stored 0 is read as 1, which gives all twelve periods, and a period above 12 gives an
    ''' empty list.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim Lists As New List(Of Integer)
        startP = CType(CurrentRowItem.ExpPara("StartPeriod"), Integer)
        If startP = 0 Then
            startP = 1
        End If
        For i As Integer = startP To 12
            Lists.Add(i)
        Next
        Return Lists

    End Function

    ''' <summary>
    ''' Fills the current row's lists in an order the readers depend on. ReadAccount runs first,
    ''' since the others look accounts up through GetOutAccount. ReadBal runs before ReadVch, since
    ''' AddVchRow adds a balance only for codes not yet in TotalAccountCode. ReadForeigncurrency
    ''' runs last, since it attaches currency data to vouchers and balances already read. The
    ''' account-list check comes after all readers have run.
    ''' </summary>
    Protected Overrides Sub CustomizeDataRow(ByRef r As FinRowItem)
        MyBase.CustomizeDataRow(r)
        r.YearEnd = 0
        ' AcctInfo_CurrentMonth starts at 1 here. AddVchRow later raises CurrentRowItem's value to
        ' the latest voucher month it sees.
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = CurrentRowItem.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = CurrentRowItem.Year
        ReadAccount()
        ReadBal()
        ReadVch()
        ReadForeigncurrency()
        If CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Count = 0 Then
            Throw New Exception("选择文件中未发现科目表或格式有误！")
        End If
    End Sub

#End Region

#Region " 方法 "
    ''' <summary>
    ''' 普通科目余额表
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadBal()
        ' Reads the balance sheet of the current row's company and year into BalList, one Balance
        ' per data row, through AddBalRow. Columns are found by their header text. 期末余额 only ends
        ' the header scan, while 科目编码, 科目名称, 期初余额, 本期发生额 and 本年累计发生额 are required. Unlike the
        ' other readers, this one assigns the provider for the opened file to MainConn.
        Dim listName As New List(Of String)

        Dim dictIndex As New Dictionary(Of String, Integer) '用于存放各字段对应的索引值

        Dim dt As DataTable
        '<<<<<<<<<<<<<<<<<<<<<<<只支持同一文件一张表>>>>>>>>>>>>>>>>>>>>
        '对每一个文件
        For Each sFilePath As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFile As String = Extend.FileOperator.GetFileNameWOExt(sFilePath)
            If (Not sFile.Contains("科目余额表-") Or Not sFile.Contains("年") Or Not sFile.Contains("期")) Then
                '不处理不相关的文件
                Continue For
            End If
            ' Only the file of the row's company and year is read, named as GetAccounts reads it:
            ' 科目余额表-<year>年第<period>期-<company>.
            Dim filename() As String = sFile.Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
            If filename.Length <> 3 OrElse filename(2).Trim <> CurrentRowItem.CompanyName OrElse Not filename(1).Trim.StartsWith(CurrentRowItem.Year & "年") Then Continue For

            '创建conn
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBased, sFilePath)
            '获取该Excel中sheet表(只处理每个Excel仅有单张表的情况)

            Dim dtTableName As DataTable = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")

            If Common.CheckEmpty(dtTableName) Then Continue For

            ' Any sheet whose name contains 科目余额表 is read here; the # that GetAccounts requires is
            ' not needed.
            For i As Integer = 0 To dtTableName.Rows.Count - 1
                Dim sName As String = CStr(dtTableName.Rows(i)("TABLE_NAME"))
                If Not sName.Contains("科目余额表") Then
                    Continue For
                End If

                Me.CurrentMainConfig.MainConn.CommandText = "select  * from [" & sName & "]"
                dt = Me.CurrentMainConfig.MainConn.GetDataTable
                '重新定义字典
                If Common.CheckEmpty(dt) OrElse dt.Rows.Count < 5 Then Continue For

                ' Positions are reset to -1 for each sheet, so a column found in one sheet is
                ' never used for another. A value of -1 means the header was not found.
                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("AcctCode", -1)
                dictIndex.Add("AcctName", -1)
                dictIndex.Add("qmye", -1)
                dictIndex.Add("qc", -1)
                dictIndex.Add("bqfse", -1)
                dictIndex.Add("bnljfse", -1)

                Dim tmp As String
                ' Rows 0 to 10 are scanned. The stop test runs before each row, so the row holding
                ' 期末余额 is scanned to its end and every header on that row is still recorded. Only
                ' the first column with a given text counts.
                For re As Integer = 0 To dt.Rows.Count - 1
                    If re > 10 Then Exit For
                    If dictIndex("qmye") <> -1 Then
                        Exit For
                    End If
                    For cl As Integer = 0 To dt.Columns.Count - 1

                        tmp = Common.FormatValue(dt.Rows(re)(cl), iDataFormat.iString, Nothing, -1).ToString.Trim
                        '定位辅助列(可能存在多个辅助列，只使用第一个辅助列的索引值)

                        If tmp = "科目编码" AndAlso dictIndex("AcctCode") = -1 Then
                            dictIndex("AcctCode") = cl
                        End If

                        If tmp = "科目名称" AndAlso dictIndex("AcctName") = -1 Then
                            dictIndex("AcctName") = cl
                        End If

                        If tmp = "期末余额" AndAlso dictIndex("qmye") = -1 Then
                            dictIndex("qmye") = cl
                        End If


                        If tmp = "期初余额" AndAlso dictIndex("qc") = -1 Then
                            dictIndex("qc") = cl
                        End If

                        If tmp = "本期发生额" AndAlso dictIndex("bqfse") = -1 Then
                            dictIndex("bqfse") = cl
                        End If


                        If tmp = "本年累计发生额" AndAlso dictIndex("bnljfse") = -1 Then
                            dictIndex("bnljfse") = cl
                        End If
                    Next
                Next


                ' A missing required header ends ReadBal at once, so no later sheet or file is
                ' tried for this row.
                If dictIndex("AcctCode") = -1 Then Exit Sub
                If dictIndex("AcctName") = -1 Then Exit Sub
                If dictIndex("qc") = -1 Then Exit Sub
                If dictIndex("bqfse") = -1 Then Exit Sub
                If dictIndex("bnljfse") = -1 Then Exit Sub
                '添加行数据
                '添加余额
                For l As Integer = 1 To dt.Rows.Count - 1
                    ' Every row from 1 onward is passed. AddBalRow drops blank rows and repeated
                    ' header rows itself, so it does not matter which row held the headers.
                    AddBalRow(dictIndex, dt.Rows(l))
                Next

                Exit Sub 'Bug:不可以处理多sheet表，一个excel中仅有余额表一张表
            Next
        Next


    End Sub
    ''' <summary>
    ''' 添加余额
    ''' </summary>
    ''' <param name="dictIndex"></param>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Private Sub AddBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow)
        ' Turns one sheet row into a Balance and appends it to BalList. Rows with a blank code or
        ' name, and rows whose code cell reads 科目编码, are dropped. A code holding _ is read as an
        ' account code followed by auxiliary item codes. The item types come from that account's
        ' listcode in the account list, so ReadAccount must have run first.
        Dim newRow As New Balance
        If Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString, Nothing, -1) = "" OrElse _
            Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString, Nothing, -1) = "" Then
            Exit Sub
        End If
        If Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString, Nothing, -1) = "科目编码" Then
            Exit Sub
        End If

        newRow.AcctCode = Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString, Nothing, -1)
        newRow.AcctName = Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString, Nothing, -1)
        ' strName keeps the whole name cell before any split on _. GetBlance matches the names in
        ' the foreign-currency ledgers against it.
        newRow.strName = Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString, Nothing, -1)
        newRow.ProjTypeCode1 = ""
        newRow.ProjName1 = ""
        newRow.ProjCode1 = ""
        newRow.ProjTypeCode2 = ""
        newRow.ProjName2 = ""
        newRow.ProjCode2 = ""
        newRow.ProjTypeCode3 = ""
        newRow.ProjName3 = ""
        newRow.ProjCode3 = ""
        newRow.ProjTypeCode4 = ""
        newRow.ProjName4 = ""
        newRow.ProjCode4 = ""
        newRow.ProjTypeCode5 = ""
        newRow.ProjName5 = ""
        newRow.ProjCode5 = ""
        newRow.ProjTypeCode6 = ""
        newRow.ProjName6 = ""
        newRow.ProjCode6 = ""
        ' Example: code 1122_001_02 with name X_Y gives codeprj {1122, 001, 02} and nameprj {X,
        ' Y}. Item k takes code codeprj(k), name nameprj(k-1) and type listcode(k-1) of account
        ' 1122. That gives ProjCode1 001 with ProjName1 X, and ProjCode2 02 with ProjName2 Y. The
        ' row keeps code 1122 and name X.
        If newRow.AcctCode.IndexOf("_") > -1 Then
            Dim nameprj() As String = newRow.AcctName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            Dim codeprj() As String = newRow.AcctCode.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            Dim sAcct As Account = GetOutAccount(codeprj(0))
            ' GetOutAccount returns Nothing when the base code is not in the account list. The
            ' structure's AcctCode is then Nothing, which VB's = treats as equal to "", so such
            ' rows are dropped.
            If sAcct.AcctCode = "" Then
                Exit Sub
            End If
            If codeprj.Length > 1 Then
                newRow.ProjTypeCode1 = sAcct.listcode(0)
                newRow.ProjCode1 = codeprj(1)
                newRow.ProjName1 = nameprj(0)
            End If
            If codeprj.Length > 2 Then
                newRow.ProjTypeCode2 = sAcct.listcode(1)
                newRow.ProjCode2 = codeprj(2)
                newRow.ProjName2 = nameprj(1)
            End If
            If codeprj.Length > 3 Then
                newRow.ProjTypeCode3 = sAcct.listcode(2)
                newRow.ProjCode3 = codeprj(3)
                newRow.ProjName3 = nameprj(2)
            End If
            If codeprj.Length > 4 Then
                newRow.ProjTypeCode4 = sAcct.listcode(3)
                newRow.ProjCode4 = codeprj(4)
                newRow.ProjName4 = nameprj(3)
            End If
            If codeprj.Length > 5 Then
                newRow.ProjTypeCode5 = sAcct.listcode(4)
                newRow.ProjCode5 = codeprj(5)
                newRow.ProjName5 = nameprj(4)
            End If
            If codeprj.Length > 6 Then
                newRow.ProjTypeCode6 = sAcct.listcode(5)
                newRow.ProjCode6 = codeprj(6)
                newRow.ProjName6 = nameprj(5)
            End If

            newRow.AcctCode = codeprj(0)
            newRow.AcctName = nameprj(0)
        End If

        newRow.B_D = 0
        newRow.B_C = 0
        newRow.FX_BAL_LJJF = 0
        newRow.FX_BAL_LJDF = 0
        newRow.FX_BAL_YBQC = 0

        newRow.FX_BAL_WBLJJF = 0
        newRow.FX_BAL_WBLJDF = 0
        newRow.FX_BAL_SLLJDF = 0
        newRow.FX_BAL_SLLJJF = 0

        newRow.D = 0
        newRow.C = 0
        newRow.E_D = 0
        newRow.E_C = 0
        newRow.Y_C = 0
        newRow.Y_D = 0


        ' Each amount header is read as a debit column with its credit column directly to its
        ' right. With 期初余额 found in column 2, B_D comes from column 2 and B_C from column 3. The
        ' same holds for 本期发生额 and 本年累计发生额.
        newRow.B_D = Common.FormatValue(dr(dictIndex("qc")), iDataFormat.iDouble, Nothing, -1)
        newRow.B_C = Common.FormatValue(dr(dictIndex("qc") + 1), iDataFormat.iDouble, Nothing, -1)
        newRow.D = Common.FormatValue(dr(dictIndex("bqfse")), iDataFormat.iDouble, Nothing, -1)
        newRow.C = Common.FormatValue(dr(dictIndex("bqfse") + 1), iDataFormat.iDouble, Nothing, -1)
        newRow.Y_D = Common.FormatValue(dr(dictIndex("bnljfse")), iDataFormat.iDouble, Nothing, -1)
        newRow.Y_C = Common.FormatValue(dr(dictIndex("bnljfse") + 1), iDataFormat.iDouble, Nothing, -1)
        ' These are the year-to-date amounts before this period. Y_D 1000 with D 200 gives
        ' FX_BAL_LJJF 800, and the credit side is worked out the same way.
        newRow.FX_BAL_LJJF = newRow.Y_D - newRow.D
        newRow.FX_BAL_LJDF = newRow.Y_C - newRow.C
        newRow.FX_Acct_SFQMTH = 0
        newRow.FX_Acct_SFSLHS = 0

        newRow.B_Num = 0
        ' The quantity and currency flags follow the account list, looked up by the base code
        ' after any split on _. A non-empty sldw sets FX_Acct_SFSLHS to 1, and a non-empty wb sets
        ' FX_Acct_SFQMTH to 1.
        Dim sAccount As Account = GetOutAccount(newRow.AcctCode)
        newRow.FX_Acct_SLHSDW = sAccount.sldw
        If sAccount.sldw <> "" Then
            newRow.FX_Acct_SFSLHS = 1
        End If
        newRow.FX_Acct_WBBZ = sAccount.wb
        If sAccount.wb <> "" Then
            newRow.FX_Acct_SFQMTH = 1
        End If
        ' TotalAccountCode records each account code seen in the balance sheet, once per code.
        ' AddVchRow reads it to decide whether a voucher account still needs a Balance of its own.
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(newRow.AcctCode) Then CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(newRow.AcctCode)
        CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(newRow)
    End Sub

    ''' <summary>
    ''' 普通科目余额表
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadAccount()
        ' Reads the account list into AccountList through AddAccountRow. The file used is one
        ' whose name contains 科目列表-, and the rest of that name gives the accounting system. Each
        ' sheet needs all six headers: 编码, 名称, 余额方向, 辅助核算, 外币 and 数量.
        Dim account_FieldIndex As New Dictionary(Of String, Integer) '用于存放各字段对应的索引值
        Dim strleft As String = ""
        Dim dtTemp As DataTable
        '<<<<<<<<<<<<<<<<<<<<<<<只支持同一文件一张表>>>>>>>>>>>>>>>>>>>>
        '对每一个文件
        For Each sFilePath As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim strFileName As String = Extend.FileOperator.GetFileNameWOExt(sFilePath)
            If Not strFileName.Contains("科目列表-") Then
                '不处理不相关的文件
                Continue For
            End If
            ' For 科目列表-2013小企业 the system name is 2013小企业.
            strkjzd = strFileName.Replace("科目列表-", "").Trim
            ' The result is discarded. The call is made only so that getKMLB's Case Else throws
            ' when the name is none of the three systems it knows, before any sheet is read. The
            ' code 0 just gives its Substring(0, 1) a character to take.
            Me.getKMLB(strkjzd, "0")
            ' The provider is kept in a local variable, and MainConn is not reassigned here.
            Dim conn As DataProvider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBased, sFilePath)

            '获取该Excel中sheet表(只处理每个Excel仅有单张表的情况)
            Dim dtTableName As DataTable = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(dtTableName) Then Continue For

            For i As Integer = 0 To dtTableName.Rows.Count - 1
                Dim sName As String = CStr(dtTableName.Rows(i)("TABLE_NAME"))
                ' Like is VB pattern matching, so *科目列表* accepts any sheet name that contains
                ' 科目列表.
                If Not sName Like "*科目列表*" Then
                    Continue For
                End If

                conn.CommandText = "select * from [" & sName & "]"
                dtTemp = conn.GetDataTable

                ' A list sheet needs at least four rows to be read.
                If Common.CheckEmpty(dtTemp) OrElse dtTemp.Rows.Count < 4 Then Continue For

                '重新定义字典
                account_FieldIndex = New Dictionary(Of String, Integer)
                account_FieldIndex.Add("AcctCode", -1)
                account_FieldIndex.Add("AcctName", -1)
                account_FieldIndex.Add("AcctDC", -1)
                account_FieldIndex.Add("FZHS", -1)
                account_FieldIndex.Add("WB", -1)
                account_FieldIndex.Add("SLDW", -1)

                Dim tmp As String


                ' The scan stops before the next row once 数量 has been found, so headers on rows
                ' after the one holding 数量 are not seen.
                For re As Integer = 0 To dtTemp.Rows.Count - 1
                    '仅考虑前10行和10列均没有找到值的情况
                    If re > 10 Then Exit For
                    If account_FieldIndex("SLDW") <> -1 Then
                        Exit For
                    End If
                    For cl As Integer = 0 To dtTemp.Columns.Count - 1
                        tmp = Common.FormatValue(dtTemp.Rows(re)(cl), iDataFormat.iString, Nothing, -1).ToString.Trim
                        '定位辅助列(可能存在多个辅助列，只使用第一个辅助列的索引值)
                        If tmp = "编码" AndAlso account_FieldIndex("AcctCode") = -1 Then
                            account_FieldIndex("AcctCode") = cl
                        End If

                        If tmp = "名称" AndAlso account_FieldIndex("AcctName") = -1 Then
                            account_FieldIndex("AcctName") = cl
                        End If
                        If tmp = "余额方向" AndAlso account_FieldIndex("AcctDC") = -1 Then
                            account_FieldIndex("AcctDC") = cl
                        End If

                        If tmp = "辅助核算" AndAlso account_FieldIndex("FZHS") = -1 Then
                            account_FieldIndex("FZHS") = cl
                        End If

                        If tmp = "外币" AndAlso account_FieldIndex("WB") = -1 Then
                            account_FieldIndex("WB") = cl
                        End If
                        If tmp = "数量" AndAlso account_FieldIndex("SLDW") = -1 Then
                            account_FieldIndex("SLDW") = cl
                        End If
                    Next
                Next

                '符合条件才参数下列过程
                If account_FieldIndex("AcctCode") = -1 Then Continue For
                ' A sheet that lacks any of the six headers is passed over in favour of the next
                ' sheet, whereas ReadBal stops entirely in that case.
                If account_FieldIndex("AcctName") = -1 Then Continue For
                If account_FieldIndex("AcctDC") = -1 Then Continue For
                If account_FieldIndex("FZHS") = -1 Then Continue For
                If account_FieldIndex("WB") = -1 Then Continue For
                If account_FieldIndex("SLDW") = -1 Then Continue For

                '添加行数据
                '添加科目表数据
                For l As Integer = 1 To dtTemp.Rows.Count - 1
                    AddAccountRow(account_FieldIndex, dtTemp.Rows(l))
                Next
            Next
            ' Reading ends after the first 科目列表- file whose sheet list is not empty. Any later
            ' account-list file is ignored, and strkjzd keeps that first file's system name.
            Exit Sub
        Next


    End Sub
    ''' <summary>
    ''' 添加科目
    ''' </summary>
    ''' <param name="dictIndex"></param>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Private Sub AddAccountRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow)
        ' Turns one account-list row into an Account and appends it to AccountList. Rows with a
        ' blank code or name, and rows whose code cell contains 编码, are dropped. The 外币 cell may
        ' name one currency. The 辅助核算 cell is split on / into listcode, and that order decides
        ' which item type becomes ProjTypeCode1, 2 and so on in AddBalRow and AddVchRow.
        Dim newRow As New Account
        '落在辅助核算上
        newRow.listcode1 = New List(Of String)
        newRow.diclb = New Dictionary(Of String, Integer)

        '数据列
        If Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString, Nothing, -1) = "" OrElse _
            Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString, Nothing, -1) = "" Then
            Exit Sub
        End If
        '是否存在“科目编码”
        If Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString, Nothing, -1).ToString.IndexOf("编码") <= -1 Then
        Else

            ' This is reached when the code cell contains 编码, as on a header row repeated inside
            ' the sheet.
            Exit Sub
        End If
        newRow.AcctCode = Common.FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString, Nothing, -1)
        newRow.AcctName = Common.FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString, Nothing, -1)
        newRow.AcctDC = Common.FormatValue(dr(dictIndex("AcctDC")), iDataFormat.iString, Nothing, -1)
        newRow.fzhs = Common.FormatValue(dr(dictIndex("FZHS")), iDataFormat.iString, Nothing, -1)
        ' The cell is split on / with empty pieces removed. A blank cell gives 0 pieces and wb
        ' stays empty, and X gives wb X. X/Y has two pieces and throws, since only one currency
        ' per account is kept.
        Dim kmwbary() As String = Common.FormatValue(dr(dictIndex("WB")), iDataFormat.iString, Nothing, -1).ToString.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)
        Select Case kmwbary.Length
            Case 0
                newRow.wb = ""
            Case 1
                newRow.wb = kmwbary(0)
            Case Else
                Throw New Exception("多外币账，暂不支持")
        End Select


        newRow.sldw = Common.FormatValue(dr(dictIndex("SLDW")), iDataFormat.iString, Nothing, -1)
        If newRow.fzhs <> "" Then
            ' For 客户/部门, listcode is {客户, 部门}, and TransferAccount sends 2 as AcctProjCount. When
            ' the cell is blank, listcode stays Nothing, which TransferAccount checks for.
            newRow.listcode = newRow.fzhs.Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)

        End If
        CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Add(newRow)

    End Sub
    ''' <summary>
    ''' Maps an account code to a category number by its first digit, using the table of the
    ''' accounting system named in KJZZ. For 2007会计准则, 4001 gives 3 and 6001 gives 5. For 2013小企业,
    ''' each digit from 1 to 6 maps to itself. For 民非会计准则, both 4 and 5 give 5. An unknown first
    ''' digit gives 0, an unknown system name throws, and the code must be non-empty for
    ''' Substring(0, 1).
    ''' </summary>
    Function getKMLB(ByVal KJZZ As String, ByVal code As String) As Integer
        Dim KMLB As Integer = 0
        '科目类别(1:资产类科目.2:负债类科目,3:权益类科目,4.成本类科目,5.收益(损益)类科目,6.汇总)
        Select Case KJZZ
            Case "2007会计准则"
                Select Case code.Trim.Substring(0, 1)

                    Case "1"
                        KMLB = 1
                    Case "2"
                        KMLB = 2
                    Case "3"
                        KMLB = 6
                    Case "4"
                        KMLB = 3
                    Case "5"
                        KMLB = 4
                    Case "6"
                        KMLB = 5
                    Case Else
                        KMLB = 0
                End Select
            Case "2013小企业"
                Select Case code.Trim.Substring(0, 1)
                    Case "1"
                        KMLB = 1
                    Case "2"
                        KMLB = 2
                    Case "3"
                        KMLB = 3
                    Case "4"
                        KMLB = 4
                    Case "5"
                        KMLB = 5
                    Case "6"
                        KMLB = 6
                    Case Else
                        KMLB = 0
                End Select
            Case "民非会计准则"
                Select Case code.Trim.Substring(0, 1)
                    Case "1"
                        KMLB = 1
                    Case "2"
                        KMLB = 2
                    Case "3"
                        KMLB = 3
                    Case "4"
                        KMLB = 5
                    Case "5"
                        KMLB = 5
                    Case Else
                        KMLB = 0
                End Select
            Case Else
                Throw New Exception("采集失败，科目表名称中未发现会计制度或会计格式错误！《2007会计准则、2013小企业、民非会计准则》")
        End Select
        Return KMLB
    End Function
    ''' <summary>
    ''' 外币账
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadForeigncurrency()
        ' Reads 明细账- detail ledgers, one file per currency, and hands each usable sheet to
        ' AddReadForeigncurrencyRow with the currency code taken from the file name. The required
        ' headers are 日期, 凭证字号, 摘要, 币别, 借方金额, 贷方金额 and 科目. A sheet that lacks any of them ends the
        ' method, so no later sheet or file is read.
        Dim FriList As New List(Of String)
        Dim dictIndex As New Dictionary(Of String, Integer) '用于存放各字段对应的索引值
        Dim dt As DataTable
        For Each sFilePath As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFile As String = System.IO.Path.GetFileNameWithoutExtension(sFilePath)
            If sFile.IndexOf("明细账-") = -1 Then
                Continue For
            End If
            ' 明细账-X splits into {明细账, X}, and X becomes the currency code put on vouchers. A name
            ' with more or fewer hyphen-separated parts throws.
            Dim strName() As String = sFile.Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
            If (strName.Length <> 2) Then
                Throw New Exception(sFile & " 命名不符合规则！")
            End If
            Dim wbcse As String = strName(1)
            '获取连接
            Dim conn As DataProvider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBased, sFilePath)

            '获取该Excel中sheet表(只处理每个Excel仅有单张表的情况)
            Dim dtTableName As DataTable = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(dtTableName) Then Continue For
            For i As Integer = 0 To dtTableName.Rows.Count - 1
                Dim sName As String = CStr(dtTableName.Rows(i)("TABLE_NAME"))

                If Not sName Like "*明细账*" Then
                    Continue For
                End If

                '对每一个sheet表以及每一行数据（跳过第一行）
                '默认第一行为标题行（含有多行标题则自动跳过）
                conn.CommandText = "select * from [" & sName & "]"
                dt = conn.GetDataTable
                If Common.CheckEmpty(dt) Then Continue For
                ' The key holds company, year and currency, so a later 明细账 sheet of a currency
                ' already read, in this file or the next, is skipped.
                If FriList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & wbcse) Then Continue For
                FriList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & wbcse)
                '重新定义字典
                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("RQ", -1)
                dictIndex.Add("PZZH", -1)
                dictIndex.Add("ZY", -1)
                dictIndex.Add("BB", -1)
                dictIndex.Add("JFJE", -1)
                dictIndex.Add("DFJE", -1)
                dictIndex.Add("km", -1)

                Dim tmp As String
                For re As Integer = 0 To dt.Rows.Count - 1
                    '仅考虑前10行和10列均没有找到值的情况
                    If re > 10 Then Exit For
                    If dictIndex("DFJE") <> -1 Then
                        Exit For
                    End If
                    For cl As Integer = 0 To dt.Columns.Count - 1
                        tmp = Common.FormatValue(dt.Rows(re)(cl), iDataFormat.iString, Nothing, -1).ToString.Trim
                        '定位辅助列(可能存在多个辅助列，只使用第一个辅助列的索引值)
                        If tmp = "日期" AndAlso dictIndex("RQ") = -1 Then
                            dictIndex("RQ") = cl
                        End If
                        If tmp = "凭证字号" AndAlso dictIndex("PZZH") = -1 Then
                            dictIndex("PZZH") = cl
                        End If
                        If tmp = "摘要" AndAlso dictIndex("ZY") = -1 Then
                            dictIndex("ZY") = cl
                        End If
                        If tmp = "币别" AndAlso dictIndex("BB") = -1 Then
                            dictIndex("BB") = cl
                        End If
                        If tmp = "借方金额" AndAlso dictIndex("JFJE") = -1 Then
                            dictIndex("JFJE") = cl
                        End If
                        If tmp = "贷方金额" AndAlso dictIndex("DFJE") = -1 Then
                            dictIndex("DFJE") = cl
                        End If
                        If tmp = "科目" AndAlso dictIndex("km") = -1 Then
                            dictIndex("km") = cl
                        End If
                    Next
                Next
                If dictIndex("RQ") = -1 Then Exit Sub
                If dictIndex("PZZH") = -1 Then Exit Sub
                If dictIndex("BB") = -1 Then Exit Sub
                If dictIndex("JFJE") = -1 Then Exit Sub
                If dictIndex("DFJE") = -1 Then Exit Sub
                If dictIndex("ZY") = -1 Then Exit Sub
                If dictIndex("km") = -1 Then Exit Sub


                ' The whole table is passed on, because one account's entries and totals span
                ' several rows and the callee walks them in order.
                AddReadForeigncurrencyRow(dictIndex, dt, wbcse)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Walks a currency ledger row by row and does two jobs. Rows with a voucher number set the
    ''' foreign amount, currency and rate on the matching voucher line that ReadVch already read.
    ''' Summary rows of the row's first period set the foreign opening balance and the prior
    ''' year-to-date totals on the matching Balance. The 科目 cell is filled only on an account's
    ''' first row, so km carries the last non-blank value down to the rows below it.
    ''' </summary>
    Private Sub AddReadForeigncurrencyRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dt As DataTable, ByVal wbcode As String)
        Dim km As String = ""
        Dim listkm As New List(Of String)
        Dim listv As New List(Of Vch)
        Dim BLK As Balance
        Dim iVch As Integer
        For i As Integer = 1 To dt.Rows.Count - 1
            Dim qcjf As Double = 0
            Dim qcdf As Double = 0
            Dim bqjf As Double = 0
            Dim bqdf As Double = 0
            Dim bnjf As Double = 0

            Dim bndf As Double = 0

            Dim sDate As String = ""
            Dim sPzzh As String = ""
            Dim Vchrow As Vch = Nothing
            Dim curBalance As Balance = Nothing
            ' Rows without 摘要 or 日期 are ignored, and a row whose 凭证字号 cell reads 凭证字号 is a
            ' repeated header.
            If Common.FormatValue(dt.Rows(i)(dictIndex("ZY")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" OrElse _
                Common.FormatValue(dt.Rows(i)(dictIndex("RQ")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Then
                Continue For
            End If
            If Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1) = "凭证字号" Then Continue For

            sDate = Common.FormatValue(dt.Rows(i)(dictIndex("RQ")), iDataFormat.iString, Nothing, -1)
            If Common.FormatValue(dt.Rows(i)(dictIndex("km")), iDataFormat.iString, Nothing, -1).ToString.Trim <> "" Then
                km = Common.FormatValue(dt.Rows(i)(dictIndex("km")), iDataFormat.iString, Nothing, -1).ToString.Trim
            End If
            If Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Trim <> "" Then
                ' The voucher number drops its first character and is trimmed, so 记 12 becomes 12.
                ' That is the same text AddVchRow takes as the second space-separated part.
                sPzzh = Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Substring(1, Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Length - 1).Trim
                listv = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
                ' GetBlance finds the Balance for the ledger's account text. If none is found the
                ' row is skipped, since the voucher is matched by that balance's code.
                Dim index As Integer = GetBlance(km)
                Dim listBalance As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
                If index = -1 Then Continue For
                curBalance = listBalance.Item(index)
                Vchrow = Nothing
                ' A voucher line matches on date text, number and account code. Exit For leaves
                ' iVch at the match, and the write-back below uses that index.
                For iVch = 0 To listv.Count - 1
                    Dim varRow As Vch = listv(iVch)
                    If varRow.VchDate = sDate And _
                        varRow.VchNO = sPzzh And _
                        varRow.AcctCode = curBalance.AcctCode Then
                        Vchrow = listv(iVch)
                        Exit For
                    End If
                Next
                ' With no match Vchrow stays Nothing, which is a Vch whose AcctCode is Nothing. VB
                ' compares that as equal to "", so the row is skipped.
                If Vchrow.AcctCode = "" Then Continue For
                ' The foreign amount is the debit cell unless that cell is 0, in which case the
                ' credit cell is used. Debit 0 with credit 50 gives 50.
                Vchrow.ForAmount = IIf(Common.FormatValue(dt.Rows(i)(dictIndex("JFJE")), iDataFormat.iDouble, Nothing, -1) <> 0, _
                                       Common.FormatValue(dt.Rows(i)(dictIndex("JFJE")), iDataFormat.iDouble, Nothing, -1), _
                                       Common.FormatValue(dt.Rows(i)(dictIndex("DFJE")), iDataFormat.iDouble, Nothing, -1))
                If Not Common.FormatValue(dt.Rows(i)(dictIndex("BB")), iDataFormat.iString, Nothing, -1).ToString.Contains("/") Then
                    Continue For
                End If
                Vchrow.ForCode = wbcode
                ' The rate is the text after the first / in 币别, so X/6.5 gives 6.5.
                Vchrow.Exchange = Common.FormatValue(Common.FormatValue(dt.Rows(i)(dictIndex("BB")), iDataFormat.iString, Nothing, -1).ToString.Split("/"c)(1), iDataFormat.iDouble, Nothing, -1)
                ' Vch is a structure, so Vchrow is a copy, and storing it back at iVch is what
                ' actually changes the list.
                listv.Item(iVch) = Vchrow
                CurrentRowItem.ExpPara(VchList) = listv
            End If
            ' An account that has already been summarised is not summarised again. Its voucher
            ' rows above are still handled.
            If listkm.Contains(km) Then Continue For

            ' Summary rows have no voucher number and a date in the row's first period. With
            ' BegPeriod 3, the date must start with the four-digit year, a -, and 03. The inner
            ' loop reads that row and the rows after it until the next row with a 科目 value, a
            ' blank 摘要, or the end of the table.
            If Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" And sDate.StartsWith(Format(CurrentRowItem.Year, "0000") & "-" & Format(CurrentRowItem.BegPeriod, "00").ToString) Then
                Dim j As Integer = i
                Do While True
                    If Common.FormatValue(dt.Rows(j)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" And _
                    Common.FormatValue(dt.Rows(j)(dictIndex("RQ")), iDataFormat.iString, Nothing, -1).ToString.Trim.StartsWith(Format(CurrentRowItem.Year, "0000") & "-" & Format(CurrentRowItem.BegPeriod, "00").ToString) Then
                        Dim newRowSum As String = Common.FormatValue(dt.Rows(j)(dictIndex("ZY")), iDataFormat.iString, Nothing, -1).ToString.Trim
                        ' Only rows whose 摘要 is 期初余额, 本期合计 or 本年累计 set totals. Other rows in the
                        ' run are passed over, and a later match overwrites an earlier one.
                        If newRowSum = "期初余额" Then
                            qcjf = Common.FormatValue(dt.Rows(j)(dictIndex("JFJE")), iDataFormat.iDouble, Nothing, -1)
                            qcdf = Common.FormatValue(dt.Rows(j)(dictIndex("DFJE")), iDataFormat.iDouble, Nothing, -1)
                        ElseIf newRowSum = "本期合计" Then
                            bqjf = Common.FormatValue(dt.Rows(j)(dictIndex("JFJE")), iDataFormat.iDouble, Nothing, -1)
                            bqdf = Common.FormatValue(dt.Rows(j)(dictIndex("DFJE")), iDataFormat.iDouble, Nothing, -1)
                        ElseIf newRowSum = "本年累计" Then
                            bnjf = Common.FormatValue(dt.Rows(j)(dictIndex("JFJE")), iDataFormat.iDouble, Nothing, -1)
                            bndf = Common.FormatValue(dt.Rows(j)(dictIndex("DFJE")), iDataFormat.iDouble, Nothing, -1)
                        End If
                    End If
                    j += 1
                    If j > dt.Rows.Count - 1 Then Exit Do
                    If Common.FormatValue(dt.Rows(j)(dictIndex("km")), iDataFormat.iString, Nothing, -1).ToString.Trim <> "" Or _
                        Common.FormatValue(dt.Rows(j)(dictIndex("ZY")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Then Exit Do
                Loop
                Dim index As Integer = GetBlance(km)
                Dim listBalance As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
                If index = -1 Then Continue For
                curBalance = listBalance(index)
                ' The foreign opening debit and credit are stored as they stand. The year-to-date
                ' amount before this period is 本年累计 minus 本期合计, so 900 and 300 on the debit side
                ' give FX_BAL_WBLJJF 600. FX_Acct_SFQMTH is set to 1.
                If curBalance.AcctCode <> "" Then
                    curBalance.B_WB_D = qcjf
                    curBalance.B_WB_C = qcdf
                    Dim sAcct As Account = GetOutAccount(curBalance.AcctCode)
                    curBalance.FX_Acct_WBBZ = sAcct.wb
                    curBalance.FX_Acct_SFQMTH = 1
                    curBalance.FX_BAL_WBLJJF = bnjf - bqjf
                    curBalance.FX_BAL_WBLJDF = bndf - bqdf
                    listBalance.Item(index) = curBalance
                    CurrentRowItem.ExpPara(BalList) = listBalance
                End If
                If Not listkm.Contains(km) Then listkm.Add(km)
            End If
        Next
    End Sub
    ''' <summary>
    ''' 数量账
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadQtyBall()
        ' Reads 数量金额明细账 quantity ledgers, where each sheet belongs to the account whose code is
        ' the first token of the sheet name. Each usable sheet is handed to AddReadQtyBallRow. The
        ' required headers are 日期, 凭证字号, 摘要, 借方 and 贷方, and a sheet that lacks any of them ends
        ' the method.
        Dim FriList As New List(Of String)
        Dim dictIndex As New Dictionary(Of String, Integer) '用于存放各字段对应的索引值
        Dim dt As DataTable
        For Each sFilePath As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFile As String = System.IO.Path.GetFileNameWithoutExtension(sFilePath)
            If sFile.IndexOf("数量金额明细账") = -1 Then
                Continue For
            End If
            Dim conn As DataProvider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBased, sFilePath)

            '获取该Excel中sheet表(只处理每个Excel仅有单张表的情况)
            Dim dtTableName As DataTable = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(dtTableName) Then Continue For
            For i As Integer = 0 To dtTableName.Rows.Count - 1
                Dim sName As String = CStr(dtTableName.Rows(i)("TABLE_NAME"))

                ' The sheet name is split on quotes and spaces, so '1405 X$' gives 1405. The sheet
                ' is skipped when CheckEmpty reports the looked-up Account empty.
                Dim ici As Account = GetOutAccount(sName.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim)
                If Common.CheckEmpty(ici) Then Continue For

                '对每一个sheet表以及每一行数据（跳过第一行）
                '默认第一行为标题行（含有多行标题则自动跳过）
                conn.CommandText = "select * from [" & sName & "]"
                dt = conn.GetDataTable
                If Common.CheckEmpty(dt) Then Continue For
                ' The key holds company, year and account code, so a later sheet of an account
                ' already read, in this file or the next, is skipped.
                If FriList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & ici.AcctCode) Then Continue For
                FriList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & ici.AcctCode)
                '重新定义字典
                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("RQ", -1)
                dictIndex.Add("PZZH", -1)
                dictIndex.Add("ZY", -1)
                dictIndex.Add("JF", -1)
                dictIndex.Add("DF", -1)

                Dim tmp As String
                For re As Integer = 0 To dt.Rows.Count - 1
                    '仅考虑前10行和10列均没有找到值的情况
                    If re > 10 Then Exit For
                    If dictIndex("DF") <> -1 Then
                        Exit For
                    End If
                    For cl As Integer = 0 To dt.Columns.Count - 1
                        tmp = Common.FormatValue(dt.Rows(re)(cl), iDataFormat.iString, Nothing, -1).ToString.Trim
                        '定位辅助列(可能存在多个辅助列，只使用第一个辅助列的索引值)
                        If tmp = "日期" AndAlso dictIndex("RQ") = -1 Then
                            dictIndex("RQ") = cl
                        End If
                        If tmp = "凭证字号" AndAlso dictIndex("PZZH") = -1 Then
                            dictIndex("PZZH") = cl
                        End If
                        If tmp = "摘要" AndAlso dictIndex("ZY") = -1 Then
                            dictIndex("ZY") = cl
                        End If

                        If tmp = "借方" AndAlso dictIndex("JF") = -1 Then
                            dictIndex("JF") = cl
                        End If
                        If tmp = "贷方" AndAlso dictIndex("DF") = -1 Then
                            dictIndex("DF") = cl
                        End If
                    Next
                Next
                If dictIndex("RQ") = -1 Then Exit Sub
                If dictIndex("PZZH") = -1 Then Exit Sub
                If dictIndex("JF") = -1 Then Exit Sub
                If dictIndex("DF") = -1 Then Exit Sub
                If dictIndex("ZY") = -1 Then Exit Sub

                ' The code is split from the sheet name again and passed on, so AddReadQtyBallRow
                ' can match vouchers and balances by it.
                AddReadQtyBallRow(dictIndex, dt, sName.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Walks the quantity ledger of one account from row 2 onward. Rows whose voucher number holds
    ''' - set the unit, quantity and price on the matching voucher line. Summary rows dated in the
    ''' row's year collect the opening, period and year-to-date quantities, and these are written to
    ''' the account's Balance at the end.
    ''' </summary>
    Private Sub AddReadQtyBallRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dt As DataTable, ByVal code As String)
        Dim BLK As Balance
        Dim qcjf, qcdf, bqjf, bqdf, bnjf As Double
        '科目开始行 
        Dim begirow As Integer
        Dim KMsheet As String = ""
        Dim sDate As String = ""
        Dim BLK_Temp As Balance = Nothing
        Dim bndf As Double
        Dim listv As New List(Of Vch)
        Dim Vchrow As Vch = Nothing
        Dim iVch As Integer
        Dim B As Integer

        '科目列表
        Dim BLK_List As Account
        BLK_List = GetOutAccount(code)
        ' If the account is missing from the list, the sheet is left unread.
        If BLK_List.AcctCode = "" Then Exit Sub
        qcjf = 0
        qcdf = 0
        bqjf = 0
        bqdf = 0
        bnjf = 0
        bndf = 0
        For i As Integer = 2 To dt.Rows.Count - 1
            If Common.FormatValue(dt.Rows(i)(dictIndex("ZY")), iDataFormat.iString, Nothing, -1) = "" OrElse _
                Common.FormatValue(dt.Rows(i)(dictIndex("RQ")), iDataFormat.iString, Nothing, -1) = "" Then
                Continue For
            End If
            If Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1) = "凭证字号" Then Continue For
            sDate = Common.FormatValue(dt.Rows(i)(dictIndex("RQ")), iDataFormat.iString, Nothing, -1)
            ' The voucher number is the second part after splitting on -, so 记-12 gives 12.
            If Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Trim <> "" And _
                Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Contains("-") Then

                KMsheet = Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Split("-"c)(1).Trim
                listv = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
                For iVch = 0 To listv.Count - 1
                    Dim varRow As Vch = listv(iVch)
                    If varRow.VchDate = sDate And _
                        varRow.VchNO = KMsheet And _
                        varRow.AcctCode = code Then
                        Vchrow = listv(iVch)
                        Exit For
                    End If
                Next
                If Vchrow.AcctCode <> code Then Continue For
                Vchrow.Unit = BLK_List.sldw
                ' The quantity is the 借方 cell unless that cell is 0, in which case the 贷方 cell is
                ' used. The price comes the same way from the cell to the right of each, so with
                ' 借方 in column 4 the price is read from column 5.
                Vchrow.Num = IIf(Common.FormatValue(dt.Rows(i)(dictIndex("JF")), iDataFormat.iDouble, Nothing, -1) <> 0, _
                                          Common.FormatValue(dt.Rows(i)(dictIndex("JF")), iDataFormat.iDouble, Nothing, -1), _
                                          Common.FormatValue(dt.Rows(i)(dictIndex("DF")), iDataFormat.iDouble, Nothing, -1))
                Vchrow.Price = IIf(Common.FormatValue(dt.Rows(i)(dictIndex("JF") + 1), iDataFormat.iDouble, Nothing, -1) <> 0, _
                                           Common.FormatValue(dt.Rows(i)(dictIndex("JF") + 1), iDataFormat.iDouble, Nothing, -1), _
                                           Common.FormatValue(dt.Rows(i)(dictIndex("DF") + 1), iDataFormat.iDouble, Nothing, -1))

                listv.Item(iVch) = Vchrow
                CurrentRowItem.ExpPara(VchList) = listv
            End If

            ' Summary rows have no voucher number and a date text that contains the year. The last
            ' row with each 摘要 wins, since later matches overwrite earlier ones.
            If Common.FormatValue(dt.Rows(i)(dictIndex("PZZH")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" And sDate.Contains(CurrentRowItem.Year.ToString) Then

                Dim newRowSum As String = Common.FormatValue(dt.Rows(i)(dictIndex("ZY")), iDataFormat.iString, Nothing, -1).ToString.Trim
                If newRowSum = "期初余额" Then
                    qcjf = Common.FormatValue(dt.Rows(i)(dictIndex("JF")), iDataFormat.iDouble, Nothing, -1)
                    qcdf = Common.FormatValue(dt.Rows(i)(dictIndex("DF")), iDataFormat.iDouble, Nothing, -1)
                ElseIf newRowSum = "本期合计" Then
                    bqjf = Common.FormatValue(dt.Rows(i)(dictIndex("JF")), iDataFormat.iDouble, Nothing, -1)
                    bqdf = Common.FormatValue(dt.Rows(i)(dictIndex("DF")), iDataFormat.iDouble, Nothing, -1)
                ElseIf newRowSum = "本年累计" Then
                    bnjf = Common.FormatValue(dt.Rows(i)(dictIndex("JF")), iDataFormat.iDouble, Nothing, -1)
                    bndf = Common.FormatValue(dt.Rows(i)(dictIndex("DF")), iDataFormat.iDouble, Nothing, -1)
                End If
            End If
        Next
        ' The account's Balance is looked up by code after the walk, and B holds its index for the
        ' write-back.
        Dim listbl As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For B = 0 To listbl.Count - 1
            Dim blrow As Balance = listbl.Item(B)
            If blrow.AcctCode = code Then
                BLK_Temp = listbl.Item(B)
                Exit For
            End If
        Next
        If BLK_Temp.AcctCode <> "" Then
            ' The opening quantity is net debit, so 期初余额 借 10 and 贷 0 give B_Num 10. The
            ' year-to-date quantity before the period is 本年累计 minus 本期合计, so 借 50 and 20 give
            ' FX_BAL_SLLJJF 30.
            BLK_Temp.B_Num = qcjf - qcdf
            BLK_Temp.FX_Acct_SLHSDW = BLK_List.sldw
            BLK_Temp.FX_Acct_SFSLHS = 1
            BLK_Temp.FX_BAL_SLLJJF = bnjf - bqjf
            BLK_Temp.FX_BAL_SLLJDF = bndf - bqdf
            listbl.Item(B) = BLK_Temp
            CurrentRowItem.ExpPara(BalList) = listbl

        End If

    End Sub
    ''' <summary>
    ''' Reads every 凭证列表 sheet of every file whose name contains 凭证列表. All eight headers are
    ''' required, or the sheet is skipped: 摘要, 科目, 借方金额, 贷方金额, 日期, 凭证字号, 制单人 and 审核人. A row that
    ''' carries date, number, 摘要 and 科目 starts a voucher, and AddVchRow reads that voucher together
    ''' with its continuation lines.
    ''' </summary>
    Private Sub ReadVch()
        Dim listucd As New List(Of String)
        Dim dictIndex As New Dictionary(Of String, Integer) '用于存放各字段对应的索引值
        Dim dt As DataTable
        For Each sFilePath As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFile As String = Extend.FileOperator.GetFileNameWOExt(sFilePath)
            If Not sFile Like "*凭证列表*" Then
                '不处理不相关的文件
                Continue For
            End If

            '创建conn
            Dim conn As DataProvider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBased, sFilePath)
            '获取该Excel中sheet表(只处理每个Excel仅有单张表的情况)

            Dim dtTableName As DataTable = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(dtTableName) Then Continue For

            For i As Integer = 0 To dtTableName.Rows.Count - 1
                Dim sName As String = CStr(dtTableName.Rows(i)("TABLE_NAME"))
                If Not sName Like "*凭证列表*" Then
                    '不处理不相关的sheet
                    Continue For
                End If

                conn.CommandText = "select * from [" & sName & "]"
                dt = conn.GetDataTable
                '重新定义字典
                If Common.CheckEmpty(dt) OrElse dt.Rows.Count < 3 Then Continue For

                ' Sheets with fewer than three rows have already been skipped. Positions are reset
                ' for each sheet, and the header scan below stops once 制单人 has been recorded.
                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("rq", -1)
                dictIndex.Add("pzzh", -1)
                dictIndex.Add("zy", -1)
                dictIndex.Add("km", -1)
                dictIndex.Add("jfje", -1)
                dictIndex.Add("dfje", -1)
                dictIndex.Add("zdr", -1)
                dictIndex.Add("shr", -1)


                Dim tmp As String
                For re As Integer = 0 To dt.Rows.Count - 1
                    '仅考虑前10行均没有找到值的情况
                    If re > 10 Then Exit For
                    If dictIndex("zdr") <> -1 Then Exit For
                    For cl As Integer = 0 To dt.Columns.Count - 1
                        tmp = Common.FormatValue(dt.Rows(re)(cl), iDataFormat.iString, Nothing, -1).ToString.Trim

                        If tmp.Trim = "摘要" AndAlso dictIndex("zy") = -1 Then
                            dictIndex("zy") = cl
                        End If

                        If tmp.Trim = "科目" AndAlso dictIndex("km") = -1 Then
                            dictIndex("km") = cl
                        End If

                        If tmp.Trim = "借方金额" AndAlso dictIndex("jfje") = -1 Then
                            dictIndex("jfje") = cl
                        End If

                        If tmp.Trim = "贷方金额" AndAlso dictIndex("dfje") = -1 Then
                            dictIndex("dfje") = cl
                        End If


                        If tmp.Trim = "日期" AndAlso dictIndex("rq") = -1 Then
                            dictIndex("rq") = cl
                        End If

                        If tmp.Trim = "凭证字号" AndAlso dictIndex("pzzh") = -1 Then
                            dictIndex("pzzh") = cl
                        End If

                        If tmp.Trim = "制单人" AndAlso dictIndex("zdr") = -1 Then
                            dictIndex("zdr") = cl
                        End If
                        If tmp.Trim = "审核人" AndAlso dictIndex("shr") = -1 Then
                            dictIndex("shr") = cl
                        End If


                    Next
                Next

                If dictIndex("zy") = -1 Then

                    Continue For

                End If

                If dictIndex("km") = -1 Then
                    Continue For
                End If

                If dictIndex("jfje") = -1 Then
                    Continue For
                End If
                If dictIndex("dfje") = -1 Then
                    Continue For
                End If

                If dictIndex("rq") = -1 Then
                    Continue For
                End If

                If dictIndex("pzzh") = -1 Then
                    Continue For
                End If

                If dictIndex("zdr") = -1 Then
                    Continue For
                End If

                If dictIndex("shr") = -1 Then
                    Continue For
                End If

                listucd.Add(sName)
                For l As Integer = 1 To dt.Rows.Count - 1
                    ' Continuation lines have a blank date and number, which is the condition
                    ' AddVchRow walks on. They therefore fail this filter, and only each voucher's
                    ' head row reaches AddVchRow.
                    If Common.FormatValue(dt.Rows(l)(dictIndex("zy")).ToString.Trim, iDataFormat.iString, Nothing, -1) = "" Or _
                        Common.FormatValue(dt.Rows(l)(dictIndex("rq")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Or _
                        Common.FormatValue(dt.Rows(l)(dictIndex("pzzh")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Or _
                        Common.FormatValue(dt.Rows(l)(dictIndex("km")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Then
                        Continue For
                    End If
                    AddVchRow(l, dictIndex, dt)
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds every line of one voucher to VchList, starting at the head row iIndex. It carries on
    ''' while the next row has a blank date and number but a non-blank 摘要 and 科目. All lines share
    ''' the head row's date, number, 制单人 and 审核人. Each line's 科目 cell reads "code name", and codes
    ''' with _ carry auxiliary items. An account not yet in TotalAccountCode gets a Balance of its
    ''' own from that line.
    ''' </summary>
    Private Sub AddVchRow(ByVal iIndex As Integer, ByVal dictIndex As Dictionary(Of String, Integer), ByVal dtTemp As DataTable)
        Dim sHz As Balance
        Dim iTempMonth As Integer
        Dim listVchRow As New Vch
        If Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("zy")).ToString.Trim, iDataFormat.iString, Nothing, -1) = "" Or _
            Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("rq")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" And _
            Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("pzzh")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Or _
            Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("km")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Then
            Exit Sub
        End If

        listVchRow.VchDate = Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("rq")), iDataFormat.iString, Nothing, -1)
        listVchRow.AttachCount = 0
        ' The number is the second space-separated part of 凭证字号, so 记 12 gives 12. The cell must
        ' therefore contain a space.
        listVchRow.VchNO = Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("pzzh")), iDataFormat.iString, Nothing, -1).ToString.Split(" "c)(1).Trim
        listVchRow.Person1 = Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("zdr")), iDataFormat.iString, Nothing, -1)
        listVchRow.Person2 = Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("shr")), iDataFormat.iString, Nothing, -1)
        ' The month is taken from characters 5 and 6 of the date text, so <year>-03-dd gives 3.
        iTempMonth = CInt(Common.FormatValue(listVchRow.VchDate.Substring(5, 2), iDataFormat.iInteger, Nothing, -1))
        ' The largest month seen is kept, so vouchers in months 1, 4 and 2 leave
        ' AcctInfo_CurrentMonth at 4.
        CurrentRowItem.AcctInfo_CurrentMonth = IIf(iTempMonth > CurrentRowItem.AcctInfo_CurrentMonth, iTempMonth, CurrentRowItem.AcctInfo_CurrentMonth)
        Dim j As Integer = iIndex
        ' Each pass fills the same listVchRow with one line. Vch is a structure, so the Add below
        ' stores a copy, and the next pass does not change lines already stored.
        Do While True
            Dim sAcct As New Dictionary(Of String, String())
            Dim sAcctCode() As String
            Dim sAcctName() As String

            listVchRow.Summary = Common.FormatValue(dtTemp.Rows(j)(dictIndex("zy")).ToString.Trim, iDataFormat.iString, Nothing, -1)
            listVchRow.AcctCode = Common.FormatValue(dtTemp.Rows(j)(dictIndex("km")).ToString.Trim, iDataFormat.iString, Nothing, -1)
            listVchRow.AcctName = Common.FormatValue(dtTemp.Rows(j)(dictIndex("zy")).ToString.Trim, iDataFormat.iString, Nothing, -1)
            listVchRow.Debit = Common.FormatValue(dtTemp.Rows(j)(dictIndex("jfje")).ToString.Trim, iDataFormat.iDouble, Nothing, -1)
            listVchRow.Credit = Common.FormatValue(dtTemp.Rows(j)(dictIndex("dfje")).ToString.Trim, iDataFormat.iDouble, Nothing, -1)
            listVchRow.Num = 0
            listVchRow.Unit = ""
            listVchRow.Price = 0
            listVchRow.ForAmount = 0
            listVchRow.ForCode = ""
            listVchRow.Exchange = 0

            listVchRow.ProjTypeCode1 = ""
            listVchRow.ProjName1 = ""
            listVchRow.ProjCode1 = ""
            listVchRow.ProjTypeCode2 = ""
            listVchRow.ProjName2 = ""
            listVchRow.ProjCode2 = ""
            listVchRow.ProjTypeCode3 = ""
            listVchRow.ProjName3 = ""
            listVchRow.ProjCode3 = ""
            listVchRow.ProjTypeCode4 = ""
            listVchRow.ProjName4 = ""
            listVchRow.ProjCode4 = ""
            listVchRow.ProjTypeCode5 = ""
            listVchRow.ProjName5 = ""
            listVchRow.ProjCode5 = ""
            listVchRow.ProjTypeCode6 = ""
            listVchRow.ProjName6 = ""
            listVchRow.ProjCode6 = ""
            ' The 科目 cell must split into exactly two space-separated parts, code and name, such
            ' as 1002 X. A cell like X Y Z with three parts throws, and so does a code on its own.
            sAcctCode = listVchRow.AcctCode.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
            If sAcctCode.Length <> 2 Then
                Throw New Exception("读取凭证发现异常， " & listVchRow.AcctCode & " 有问题")
            End If
            listVchRow.AcctCode = sAcctCode(0)
            listVchRow.AcctName = sAcctCode(1)
            ' Here the name part holds the account name first. 1122_001 with AAA_X gives ProjCode1
            ' 001, ProjName1 X and type listcode(0) of account 1122, and the line keeps 1122 and
            ' AAA.
            If listVchRow.AcctCode.IndexOf("_") > -1 Then
                sAcctName = listVchRow.AcctName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
                sAcctCode = listVchRow.AcctCode.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
                Dim sAcct2 As Account = GetOutAccount(listVchRow.AcctCode.Substring(0, listVchRow.AcctCode.IndexOf("_")))
                If sAcctCode.Length > 1 Then
                    listVchRow.ProjTypeCode1 = sAcct2.listcode(0)
                    listVchRow.ProjCode1 = sAcctCode(1)
                    listVchRow.ProjName1 = sAcctName(1)
                End If
                If sAcctCode.Length > 2 Then
                    listVchRow.ProjTypeCode2 = sAcct2.listcode(1)
                    listVchRow.ProjCode2 = sAcctCode(2)
                    listVchRow.ProjName2 = sAcctName(2)
                End If
                If sAcctCode.Length > 3 Then
                    listVchRow.ProjTypeCode3 = sAcct2.listcode(2)
                    listVchRow.ProjCode3 = sAcctCode(3)
                    listVchRow.ProjName3 = sAcctName(3)
                End If
                If sAcctCode.Length > 4 Then
                    listVchRow.ProjTypeCode4 = sAcct2.listcode(3)
                    listVchRow.ProjCode4 = sAcctCode(4)
                    listVchRow.ProjName4 = sAcctName(4)
                End If
                If sAcctCode.Length > 5 Then
                    listVchRow.ProjTypeCode5 = sAcct2.listcode(4)
                    listVchRow.ProjCode5 = sAcctCode(5)
                    listVchRow.ProjName5 = sAcctName(5)
                End If
                If sAcctCode.Length > 6 Then
                    listVchRow.ProjTypeCode6 = sAcct2.listcode(5)
                    listVchRow.ProjCode6 = sAcctCode(6)
                    listVchRow.ProjName6 = sAcctName(6)
                End If

                listVchRow.AcctCode = sAcctCode(0)
                listVchRow.AcctName = sAcctName(0)

            End If
            '映射辅助核算
            Dim tmpAcct As Account = GetOutAccount(listVchRow.AcctCode)
            ' The code and name are replaced by the account-list entry, so the name from the 科目
            ' cell does not survive. The unit comes from the account's sldw.
            listVchRow.AcctCode = tmpAcct.AcctCode
            listVchRow.AcctName = tmpAcct.AcctName
            listVchRow.Unit = tmpAcct.sldw


            ' A code that is neither in the balance sheet nor already met in a voucher gets a
            ' Balance marked AcctFrom.iVch with a zero opening, carrying this line's amounts and
            ' items. Adding the code to TotalAccountCode stops later lines of the same code from
            ' adding another Balance.
            If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(listVchRow.AcctCode) Then
                '科目表

                sHz = New Balance(AcctFrom.iVch)
                '期初
                sHz.IntPeriod = 0
                sHz.AcctCode = listVchRow.AcctCode
                sHz.AcctName = listVchRow.AcctName
                sHz.B_D = 0
                sHz.B_C = 0
                sHz.D = listVchRow.Debit
                sHz.C = listVchRow.Credit
                sHz.E_D = 0
                sHz.E_C = 0
                sHz.ProjTypeCode1 = listVchRow.ProjTypeCode1
                sHz.ProjCode1 = listVchRow.ProjCode1
                sHz.ProjName1 = listVchRow.ProjName1
                sHz.ProjTypeCode2 = listVchRow.ProjTypeCode2
                sHz.ProjCode2 = listVchRow.ProjCode2
                sHz.ProjName2 = listVchRow.ProjName2
                sHz.ProjTypeCode3 = listVchRow.ProjTypeCode3
                sHz.ProjCode3 = listVchRow.ProjCode3
                sHz.ProjName3 = listVchRow.ProjName3
                sHz.ProjTypeCode4 = listVchRow.ProjTypeCode4
                sHz.ProjCode4 = listVchRow.ProjCode4
                sHz.ProjName4 = listVchRow.ProjName4
                sHz.ProjTypeCode5 = listVchRow.ProjTypeCode5
                sHz.ProjCode5 = listVchRow.ProjCode5
                sHz.ProjName5 = listVchRow.ProjName5
                sHz.ProjTypeCode6 = listVchRow.ProjTypeCode6
                sHz.ProjCode6 = listVchRow.ProjCode6
                sHz.ProjName6 = listVchRow.ProjName6
                If listVchRow.Unit <> "" Then
                    sHz.FX_Acct_SFSLHS = 1
                    sHz.FX_Acct_SLHSDW = listVchRow.Unit
                End If
                CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(sHz)
                CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(sHz.AcctCode)
            End If
            CType(CurrentRowItem.ExpPara(VchList), List(Of Vch)).Add(listVchRow)

            j += 1
            If j > dtTemp.Rows.Count - 1 Then
                Exit Sub
            End If
            ' The voucher ends at the end of the table. It also ends at a row with a blank 摘要 or
            ' 科目, or at a row with its date or number filled, which is the next voucher's head
            ' row.
            If Common.FormatValue(dtTemp.Rows(j)(dictIndex("zy")).ToString.Trim, iDataFormat.iString, Nothing, -1) = "" Or _
                 Not Common.FormatValue(dtTemp.Rows(j)(dictIndex("rq")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Or _
                 Not Common.FormatValue(dtTemp.Rows(j)(dictIndex("pzzh")), iDataFormat.iString, Nothing, -1).ToString.Trim = "" Or _
                 Common.FormatValue(dtTemp.Rows(j)(dictIndex("km")), iDataFormat.iString, Nothing, -1).ToString.Trim() = "" Then
                Exit Sub
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Returns the 1-based position of the first character whose AscW code falls inside either of
    ''' the two open ranges tested below. It returns -1 when no character does, or when s is empty.
    ''' </summary>
    Public Function IncludeChinese(ByVal s As String) As Integer
        '判断一字符串是否含汉字，不含返回-1，含则返回字符串中第一个汉字的位置
        '-40870 -19967  
        Dim stm As Char
        Dim p As Integer = -1
        Dim c As Long = 0
        For i As Integer = 1 To Len(s)
            stm = CChar(Mid(s, i, 1))
            If (AscW(stm) > -40870 And AscW(stm) < -19967) Or _
                 (AscW(stm) < 40870 And AscW(stm) > 19967) Then
                c += 1
                '存在汉字，则记录位置  
                p = i
                Exit For
            End If
        Next
        Return p
    End Function

    ''' <summary>
    ''' Finds the first Account with exactly this code in the current row's AccountList. With no
    ''' match it returns Nothing, which for a structure is an Account with every field unset.
    ''' Callers test its AcctCode against "", and VB treats that as equal to Nothing.
    ''' </summary>
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account
        Dim listAcct As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For i As Integer = 0 To listAcct.Count - 1
            If listAcct(i).AcctCode = sAcctCode Then
                Return listAcct(i)
            End If
        Next
        Return Nothing
    End Function

#End Region

#Region " 数据传输 "

    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(MyBase.GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Return CurrentTransfer.TranData(MyBase.GetPeriodSQL(ePeriodType.iBalance, 0))
    End Function


    ''' <summary>
    ''' Sends one project row per item code per type in dichs, all flat: no parent, level 1, and
    ''' marked detail. It reads dichs as TransferProjectType left it, so that method must run first
    ''' for the same row.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        'ProjCode.txt
        'ProjCode = 编码
        'ProjName = 名称
        'ProjTypeCode = 类型编码
        Dim drTemp As DataRow
        Dim dtTemp As DataTable
        Dim strTempFile As String = ""
        dtTemp = New DataTable("Project")
        dtTemp.Columns.Add("ProjTypeCode", GetType(String))
        dtTemp.Columns.Add("ProjCode", GetType(String))
        dtTemp.Columns.Add("ProjName", GetType(String))
        dtTemp.Columns.Add("ProjParentCode", GetType(String))
        dtTemp.Columns.Add("ProjLevel", GetType(String))
        dtTemp.Columns.Add("ProjIsDetail", GetType(String))
        For Each key As String In dichs.Keys
            For Each Keys As String In dichs.Item(key).Keys
                drTemp = dtTemp.NewRow()
                drTemp.Item("ProjTypeCode") = key
                drTemp.Item("ProjCode") = Keys
                drTemp.Item("ProjName") = dichs.Item(key).Item(Keys)
                '汇总项
                drTemp.Item("ProjParentCode") = ""
                drTemp.Item("ProjLevel") = "1"
                drTemp.Item("ProjIsDetail") = "1"
                dtTemp.Rows.Add(drTemp)

            Next
        Next

        ' The table is written as XML with its schema into a new temp file, and the file path is
        ' what TranData receives. The other table-building Transfer methods below do the same.
        strTempFile = System.IO.Path.GetTempFileName
        dtTemp.WriteXml(strTempFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(strTempFile)
        dtTemp.Clear()

        Return True
    End Function

    ''' <summary>
    ''' Collects auxiliary types and items from the six item slots of every Balance in BalList into
    ''' dichs, then sends one row per type. A type is registered even when its item code is blank.
    ''' For an item code met twice, the first name is kept.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim drTemp As DataRow
        Dim dtTemp As DataTable
        Dim strTempFile As String = ""
        dichs.Clear()
        Dim Listbal As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For i As Integer = 0 To Listbal.Count - 1
            If Not dichs.ContainsKey(Listbal(i).ProjTypeCode1) And Listbal(i).ProjTypeCode1 <> "" Then
                dichs.Add(Listbal(i).ProjTypeCode1, New Dictionary(Of String, String))
                If Listbal(i).ProjCode1 <> "" Then
                    dichs.Item(Listbal(i).ProjTypeCode1).Add(Listbal(i).ProjCode1, Listbal(i).ProjName1)
                End If
            Else
                ' The Else branch is reached both for a known type and for a blank one. AndAlso
                ' stops before dichs(type) when the type is blank; otherwise that lookup would
                ' throw KeyNotFoundException.
                If (Listbal(i).ProjTypeCode1 <> "" AndAlso Not dichs(Listbal(i).ProjTypeCode1).ContainsKey(Listbal(i).ProjCode1)) And Listbal(i).ProjCode1 <> "" Then
                    dichs(Listbal(i).ProjTypeCode1).Add(Listbal(i).ProjCode1, Listbal(i).ProjName1)
                End If
            End If
            If Not dichs.ContainsKey(Listbal(i).ProjTypeCode2) And Listbal(i).ProjTypeCode2 <> "" Then
                dichs.Add(Listbal(i).ProjTypeCode2, New Dictionary(Of String, String))
                If Listbal(i).ProjCode2 <> "" Then
                    dichs.Item(Listbal(i).ProjTypeCode2).Add(Listbal(i).ProjCode2, Listbal(i).ProjName2)
                End If
            Else
                If (Listbal(i).ProjTypeCode2 <> "" AndAlso Not dichs(Listbal(i).ProjTypeCode2).ContainsKey(Listbal(i).ProjCode2)) And Listbal(i).ProjCode2 <> "" Then
                    dichs(Listbal(i).ProjTypeCode2).Add(Listbal(i).ProjCode2, Listbal(i).ProjName2)
                End If
            End If
            If Not dichs.ContainsKey(Listbal(i).ProjTypeCode3) And Listbal(i).ProjTypeCode3 <> "" Then
                dichs.Add(Listbal(i).ProjTypeCode3, New Dictionary(Of String, String))
                If Listbal(i).ProjCode3 <> "" Then
                    dichs.Item(Listbal(i).ProjTypeCode3).Add(Listbal(i).ProjCode3, Listbal(i).ProjName3)
                End If
            Else
                If (Listbal(i).ProjTypeCode3 <> "" AndAlso Not dichs(Listbal(i).ProjTypeCode3).ContainsKey(Listbal(i).ProjCode3)) And Listbal(i).ProjCode3 <> "" Then
                    dichs(Listbal(i).ProjTypeCode3).Add(Listbal(i).ProjCode3, Listbal(i).ProjName3)
                End If
            End If
            If Not dichs.ContainsKey(Listbal(i).ProjTypeCode4) And Listbal(i).ProjTypeCode4 <> "" Then
                dichs.Add(Listbal(i).ProjTypeCode4, New Dictionary(Of String, String))
                If Listbal(i).ProjCode4 <> "" Then
                    dichs.Item(Listbal(i).ProjTypeCode4).Add(Listbal(i).ProjCode4, Listbal(i).ProjName4)
                End If
            Else
                If (Listbal(i).ProjTypeCode4 <> "" AndAlso Not dichs(Listbal(i).ProjTypeCode4).ContainsKey(Listbal(i).ProjCode4)) And Listbal(i).ProjCode4 <> "" Then
                    dichs(Listbal(i).ProjTypeCode4).Add(Listbal(i).ProjCode4, Listbal(i).ProjName4)
                End If
            End If
            If Not dichs.ContainsKey(Listbal(i).ProjTypeCode5) And Listbal(i).ProjTypeCode5 <> "" Then
                dichs.Add(Listbal(i).ProjTypeCode5, New Dictionary(Of String, String))
                If Listbal(i).ProjCode5 <> "" Then
                    dichs.Item(Listbal(i).ProjTypeCode5).Add(Listbal(i).ProjCode5, Listbal(i).ProjName5)
                End If
            Else
                If (Listbal(i).ProjTypeCode5 <> "" AndAlso Not dichs(Listbal(i).ProjTypeCode5).ContainsKey(Listbal(i).ProjCode5)) And Listbal(i).ProjCode5 <> "" Then
                    dichs(Listbal(i).ProjTypeCode5).Add(Listbal(i).ProjCode5, Listbal(i).ProjName5)
                End If
            End If
            If Not dichs.ContainsKey(Listbal(i).ProjTypeCode6) And Listbal(i).ProjTypeCode6 <> "" Then
                dichs.Add(Listbal(i).ProjTypeCode6, New Dictionary(Of String, String))
                If Listbal(i).ProjTypeCode6 <> "" Then
                    dichs.Item(Listbal(i).ProjTypeCode6).Add(Listbal(i).ProjCode6, Listbal(i).ProjName6)
                End If
            Else
                If (Listbal(i).ProjTypeCode6 <> "" AndAlso Not dichs(Listbal(i).ProjTypeCode6).ContainsKey(Listbal(i).ProjCode6)) And Listbal(i).ProjCode6 <> "" Then
                    dichs(Listbal(i).ProjTypeCode6).Add(Listbal(i).ProjCode6, Listbal(i).ProjName6)
                End If
            End If
        Next


        ' The type name column repeats the type code, since the balances carry no type names.
        dtTemp = New DataTable("ProjectType")
        dtTemp.Columns.Add("ProjTypeCode", GetType(String))
        dtTemp.Columns.Add("ProjTypeName", GetType(String))

        For Each key As String In dichs.Keys
            drTemp = dtTemp.NewRow()
            drTemp.Item(0) = key
            drTemp.Item(1) = key
            dtTemp.Rows.Add(drTemp)
        Next

        strTempFile = System.IO.Path.GetTempFileName
        dtTemp.WriteXml(strTempFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(strTempFile)
        dtTemp.Clear()


        Return True
    End Function

    ''' <summary>
    ''' Sends the account list as a flat chart: every account at level 1, marked detail, with no
    ''' parent. The category comes from getKMLB with the system name in strkjzd, and item types
    ''' follow listcode order.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        'AcctCode = 科目编码
        'AcctName = 科目名称
        'AcctCate = 科目类别 0=资产,1=负债,2=权益,3=成本,4=损益,5=表外
        'AcctDC = 科目方向 -1=贷,1=借
        'AcctProjCount = 核算维度
        'AcctProjTypeCode1 = 辅助核算类型编码1
        'AcctProjTypeCode2 = 辅助核算类型编码2
        'AcctProjTypeCode3 = 辅助核算类型编码3
        'AcctProjTypeCode4 = 辅助核算类型编码4
        'AcctProjTypeCode5 = 辅助核算类型编码5
        'AcctProjTypeCode6 = 辅助核算类型编码6
        'AcctIsDetail = 是否明细
        'AcctLevel = 科目级次
        'AcctParent = 父科目编码
        Dim drTemp As DataRow
        Dim dtTemp As DataTable
        Dim strTempFile As String = ""
        Dim kmlb As Integer
        dtTemp = New DataTable("Account")
        dtTemp.Columns.Add("AcctCode", GetType(String))
        dtTemp.Columns.Add("AcctName", GetType(String))
        dtTemp.Columns.Add("AcctCate", GetType(String))
        dtTemp.Columns.Add("AcctDC", GetType(String))
        dtTemp.Columns.Add("AcctProjCount", GetType(String))
        dtTemp.Columns.Add("AcctProjTypeCode1", GetType(String))
        dtTemp.Columns.Add("AcctProjTypeCode2", GetType(String))
        dtTemp.Columns.Add("AcctProjTypeCode3", GetType(String))
        dtTemp.Columns.Add("AcctProjTypeCode4", GetType(String))
        dtTemp.Columns.Add("AcctProjTypeCode5", GetType(String))
        dtTemp.Columns.Add("AcctProjTypeCode6", GetType(String))
        dtTemp.Columns.Add("AcctIsDetail", GetType(String))
        dtTemp.Columns.Add("AcctLevel", GetType(String))
        dtTemp.Columns.Add("AcctParent", GetType(String))

        dtTemp.Columns.Add("FX_SFSLHS", GetType(String))
        dtTemp.Columns.Add("FX_SLHSUnit", GetType(String))
        dtTemp.Columns.Add("FX_SFQMTH", GetType(String))
        dtTemp.Columns.Add("FX_WBBZ", GetType(String))

        Dim Listacct As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For i As Integer = 0 To Listacct.Count - 1
            drTemp = dtTemp.NewRow()
            drTemp.Item("AcctCode") = Listacct(i).AcctCode
            ' With strkjzd 2013小企业, code 5001 gives category 5. With 2007会计准则, code 3001 gives 6.
            drTemp.Item("AcctCate") = getKMLB(strkjzd, Listacct(i).AcctCode)
            drTemp.Item("AcctName") = Listacct(i).AcctName
            ' Any direction text other than 贷, including a blank one, is sent as debit 1.
            drTemp.Item("AcctDC") = IIf(Listacct(i).AcctDC = "贷", "-1", "1")
            ' Accounts without 辅助核算 have listcode Nothing, so they get no AcctProjCount or type
            ' columns.
            If Not Listacct(i).listcode Is Nothing Then
                drTemp.Item("AcctProjCount") = Listacct(i).listcode.Length
                If Listacct(i).listcode.Length > 0 Then
                    drTemp.Item("AcctProjTypeCode1") = Listacct(i).listcode(0)
                End If
                If Listacct(i).listcode.Length > 1 Then
                    drTemp.Item("AcctProjTypeCode2") = Listacct(i).listcode(1)
                End If
                If Listacct(i).listcode.Length > 2 Then
                    drTemp.Item("AcctProjTypeCode3") = Listacct(i).listcode(2)
                End If
                If Listacct(i).listcode.Length > 3 Then
                    drTemp.Item("AcctProjTypeCode4") = Listacct(i).listcode(3)
                End If
                If Listacct(i).listcode.Length > 4 Then
                    drTemp.Item("AcctProjTypeCode5") = Listacct(i).listcode(4)
                End If
                If Listacct(i).listcode.Length > 5 Then
                    drTemp.Item("AcctProjTypeCode6") = Listacct(i).listcode(5)
                End If
            End If
            drTemp.Item("AcctParent") = ""
            drTemp.Item("AcctLevel") = "1"
            drTemp.Item("AcctIsDetail") = "1"
            ' The quantity flag is 1 when the unit is non-blank after trimming. FX_SFQMTH is sent
            ' as 0 for every account.
            drTemp.Item("FX_SFSLHS") = IIf(Listacct(i).sldw.Trim = "", 0, 1)
            drTemp.Item("FX_SLHSUnit") = Listacct(i).sldw.Trim
            drTemp.Item("FX_SFQMTH") = 0
            drTemp.Item("FX_WBBZ") = Listacct(i).wb
            dtTemp.Rows.Add(drTemp)
        Next

        strTempFile = System.IO.Path.GetTempFileName
        dtTemp.WriteXml(strTempFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(strTempFile)
        dtTemp.Clear()

        Return True
    End Function

    ''' <summary>
    ''' Finds the BalList index of the currency account named by a ledger's 科目 text, or returns -1.
    ''' The text is split on '.', and its last part must equal a balance's strName. That balance's
    ''' account must have a currency, and its name must occur in the text. The first part, read as
    ''' an account name, must give a code that begins the balance's code. Example: with A named by
    ''' code 1002, A.B matches a balance named B with code 100201 whose account has wb set.
    ''' </summary>
    Private Function GetBlance(ByVal name As String) As Integer
        Dim re As Integer = -1
        Dim blname() As String = name.Trim.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)
        Dim balAccount As String = ""
        Dim listBal As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For x As Integer = 0 To listBal.Count - 1

            If listBal(x).strName = blname(blname.Length - 1) Then
                Dim sAcct As Account = Me.GetKMMC(listBal.Item(x).AcctCode)
                If sAcct.AcctCode = "" Then Continue For
                If sAcct.wb = "" Then Continue For
                If Not name.Contains(sAcct.AcctName) Then Continue For
                balAccount = Me.GetKMDM(blname(0))
                If balAccount = "" Then Continue For
                If listBal(x).AcctCode.StartsWith(balAccount) Then
                    re = x
                    Exit For
                End If
            End If
        Next
        Return re
    End Function

    ''' <summary>
    ''' Works like GetOutAccount, but when no code matches it returns a new default Account rather
    ''' than Nothing. GetBlance tests the returned AcctCode against "".
    ''' </summary>
    Private Function GetKMMC(ByVal code As String) As Account
        Dim listAcct As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        Dim re As New Account
        For Each item In listAcct
            If item.AcctCode = code Then
                re = item
                Exit For
            End If
        Next
        Return re
    End Function

    ''' <summary>
    ''' Returns the code of the first account whose name equals name exactly, or "" when none does.
    ''' With two accounts of the same name, the earlier one in the list wins.
    ''' </summary>
    Private Function GetKMDM(ByVal name As String) As String
        Dim re As String = ""
        Dim listAcct As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For Each item In listAcct
            If item.AcctName = name Then
                re = item.AcctCode
                Exit For
            End If
        Next
        Return re
    End Function

    ''' <summary>
    ''' Cuts a code to the length of the level above it, where lenList holds the code length of each
    ''' level in order. With {4, 6, 8}, 100201 has length 6, which equals lenList(1), so it gives
    ''' 1002. A first-level code, a length not in the list, an empty code or an empty list gives "".
    ''' </summary>
    Private Function GetParentCode(ByVal lenList As List(Of Integer), ByVal sAcctCode As String) As String
        Dim strCode As String = ""
        If sAcctCode = "" Then
            Return strCode
        End If

        If lenList Is Nothing OrElse lenList.Count < 1 Then
            Return strCode
        End If

        For i As Integer = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(i) Then
                strCode = sAcctCode.Substring(0, lenList(i - 1))
                Exit For
            End If
        Next

        Return strCode
    End Function
    ''' <summary>
    ''' Sends one row per Balance with its item codes, signed opening amounts, and year-to-date
    ''' totals before the period. Each balance's account must be in the account list so its amounts
    ''' can be signed; otherwise the transfer throws.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        'AcctCode = 科目编码
        'ProjCode1 = 项目编码1
        'ProjCode2 = 项目编码2
        'ProjCode3 = 项目编码3
        'ProjCode4 = 项目编码4
        'ProjCode5 = 项目编码5
        'ProjCode6 = 项目编码6
        'BegBal = 期初余额
        'BegQty = 期初数量
        'FX_CurNO = 币种
        'FX_CurName = 币种名称
        'FX_BAmount_s = 期初外币
        'FX_LJ_JF = 累计借方
        'FX_LJ_DF = 累计贷方
        'FX_LJ_JF_WB = 外币累计借方
        'FX_LJ_DF_WB = 外币累计贷方
        'FX_LJ_JF_SL = 数量累计借方
        'FX_LJ_DF_SL = 数量累计贷方
        Dim drTemp As DataRow
        Dim dtTemp As DataTable
        Dim strTempFile As String = ""
        Dim BLlist As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        dtTemp = New DataTable("Balance")
        dtTemp.Columns.Add("AcctCode", GetType(String))
        dtTemp.Columns.Add("ProjCode1", GetType(String))
        dtTemp.Columns.Add("ProjCode2", GetType(String))
        dtTemp.Columns.Add("ProjCode3", GetType(String))
        dtTemp.Columns.Add("ProjCode4", GetType(String))
        dtTemp.Columns.Add("ProjCode5", GetType(String))
        dtTemp.Columns.Add("ProjCode6", GetType(String))
        dtTemp.Columns.Add("BegBal", GetType(String))
        dtTemp.Columns.Add("BegQty", GetType(String))
        dtTemp.Columns.Add("FX_CurNO", GetType(String))
        dtTemp.Columns.Add("FX_CurName", GetType(String))
        dtTemp.Columns.Add("FX_BAmount_s", GetType(String))
        dtTemp.Columns.Add("FX_LJ_JF", GetType(String))
        dtTemp.Columns.Add("FX_LJ_DF", GetType(String))
        dtTemp.Columns.Add("FX_LJ_JF_WB", GetType(String))
        dtTemp.Columns.Add("FX_LJ_DF_WB", GetType(String))
        dtTemp.Columns.Add("FX_LJ_JF_SL", GetType(String))
        dtTemp.Columns.Add("FX_LJ_DF_SL", GetType(String))

        For i As Integer = 0 To BLlist.Count - 1
            drTemp = dtTemp.NewRow()
            drTemp.Item("AcctCode") = BLlist(i).AcctCode
            drTemp.Item("ProjCode1") = BLlist(i).ProjCode1
            drTemp.Item("ProjCode2") = BLlist(i).ProjCode2
            drTemp.Item("ProjCode3") = BLlist(i).ProjCode3
            drTemp.Item("ProjCode4") = BLlist(i).ProjCode4
            drTemp.Item("ProjCode5") = BLlist(i).ProjCode5
            drTemp.Item("ProjCode6") = BLlist(i).ProjCode6
            Dim R As Account = Me.GetOutAccount(BLlist(i).AcctCode)
            If R.AcctCode = "" Then
                Throw New Exception("在科目表中未找到科目[" & BLlist(i).AcctCode & "],无法初始化科目方向！")
            End If
            ' The opening balance is net debit, signed by direction. A 贷 account with B_D 0 and
            ' B_C 300 gives 300. A 借 account with B_D 200 and B_C 50 gives 150. Any direction
            ' other than 贷, a blank one too, counts as debit, as TransferAccount sends it.
            drTemp.Item("BegBal") = (BLlist(i).B_D - BLlist(i).B_C) * (IIf(R.AcctDC = "贷", -1, 1))
            drTemp.Item("BegQty") = BLlist(i).B_Num
            drTemp.Item("FX_CurNO") = BLlist(i).FX_Acct_WBBZ
            drTemp.Item("FX_CurName") = BLlist(i).FX_Acct_WBBZ
            ' The foreign opening amount uses the same sign rule, so a 贷 account with B_WB_D 0 and
            ' B_WB_C 40 gives 40.
            drTemp.Item("FX_BAmount_s") = (BLlist(i).B_WB_D - BLlist(i).B_WB_C) * (IIf(R.AcctDC = "贷", -1, 1))
            ' These three pairs are the year-to-date debit and credit before the current period,
            ' in amount, in currency and in quantity. AddBalRow, AddReadForeigncurrencyRow and
            ' AddReadQtyBallRow compute them.
            drTemp.Item("FX_LJ_JF") = BLlist(i).FX_BAL_LJJF
            drTemp.Item("FX_LJ_DF") = BLlist(i).FX_BAL_LJDF
            drTemp.Item("FX_LJ_JF_WB") = BLlist(i).FX_BAL_WBLJJF
            drTemp.Item("FX_LJ_DF_WB") = BLlist(i).FX_BAL_WBLJDF
            drTemp.Item("FX_LJ_JF_SL") = BLlist(i).FX_BAL_SLLJJF
            drTemp.Item("FX_LJ_DF_SL") = BLlist(i).FX_BAL_SLLJDF
            dtTemp.Rows.Add(drTemp)
        Next

        strTempFile = System.IO.Path.GetTempFileName
        dtTemp.WriteXml(strTempFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(strTempFile)
        dtTemp.Clear()

        Return True
    End Function


    ''' <summary>
    ''' Builds no table and passes an empty path to TranData, returning its result.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    ''' <summary>
    ''' Sends one row per voucher line in VchList order. The period is the month text of the date,
    ''' the group is blank and the number is VchNO. Quantity goes to one side only. The currency
    ''' fields carry what the ledger readers filled in, and stay 0 or blank otherwise.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        'MakeDate = 凭证日期
        'IntPeriod = 期间
        'VchGroup = 凭证字
        'GroupNum = 凭证号
        'AttachmentCount = 附件数
        'AcctCode = 科目编码
        'ProjCode1 = 项目编码1
        'ProjCode2 = 项目编码2
        'ProjCode3 = 项目编码3
        'ProjCode4 = 项目编码4
        'ProjCode5 = 项目编码5
        'ProjCode6 = 项目编码6
        'Summary = 摘要
        'DebitBal = 借方
        'CreditBal = 贷方
        'DebitQty = 数量借
        'CreditQty = 数量贷
        'MakeUser = 制单人
        'FX_CurNO = 币种代码
        'FX_CurName = 币种名称
        'FX_Price = 外币单价
        'FX_Rate = 汇率
        'FX_UnitID = 单位
        'FX_Amount_s = 外币金额
        Dim drTemp As DataRow
        Dim dtTemp As DataTable
        Dim strTempFile As String = ""
        dtTemp = New DataTable("Voucher")
        dtTemp.Columns.Add("Flag", GetType(String))
        dtTemp.Columns.Add("MakeDate", GetType(String))
        dtTemp.Columns.Add("IntPeriod", GetType(String))
        dtTemp.Columns.Add("VchGroup", GetType(String))
        dtTemp.Columns.Add("GroupNum", GetType(String))
        dtTemp.Columns.Add("AttachmentCount", GetType(String))
        dtTemp.Columns.Add("AcctCode", GetType(String))
        dtTemp.Columns.Add("ProjCode1", GetType(String))
        dtTemp.Columns.Add("ProjCode2", GetType(String))
        dtTemp.Columns.Add("ProjCode3", GetType(String))
        dtTemp.Columns.Add("ProjCode4", GetType(String))
        dtTemp.Columns.Add("ProjCode5", GetType(String))
        dtTemp.Columns.Add("ProjCode6", GetType(String))
        dtTemp.Columns.Add("Summary", GetType(String))
        dtTemp.Columns.Add("DebitBal", GetType(String))
        dtTemp.Columns.Add("CreditBal", GetType(String))
        dtTemp.Columns.Add("DebitQty", GetType(String))
        dtTemp.Columns.Add("CreditQty", GetType(String))
        dtTemp.Columns.Add("MakeUser", GetType(String))
        dtTemp.Columns.Add("FX_CurNO", GetType(String))
        dtTemp.Columns.Add("FX_CurName", GetType(String))
        dtTemp.Columns.Add("FX_Price", GetType(String))
        dtTemp.Columns.Add("FX_Rate", GetType(String))
        dtTemp.Columns.Add("FX_UnitID", GetType(String))
        dtTemp.Columns.Add("FX_Amount_s", GetType(String))
        Dim listvch As List(Of Vch) = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
        For i As Integer = 0 To listvch.Count - 1
            drTemp = dtTemp.NewRow()
            drTemp.Item("Flag") = ""
            drTemp.Item("MakeDate") = listvch(i).VchDate
            ' Takes characters 5 and 6 of the date, so <year>-03-dd gives 03, kept as text with
            ' its leading zero.
            drTemp.Item("IntPeriod") = listvch(i).VchDate.Substring(5, 2)
            drTemp.Item("VchGroup") = ""
            drTemp.Item("GroupNum") = listvch(i).VchNO
            drTemp.Item("AttachmentCount") = listvch(i).AttachCount
            drTemp.Item("AcctCode") = listvch(i).AcctCode
            drTemp.Item("Summary") = listvch(i).Summary
            drTemp.Item("DebitBal") = listvch(i).Debit
            drTemp.Item("CreditBal") = listvch(i).Credit
            ' The quantity side follows the credit amount. Credit 0 with Num 5 gives DebitQty 5
            ' and CreditQty 0, and any nonzero Credit puts the 5 on CreditQty.
            drTemp.Item("DebitQty") = IIf(listvch(i).Credit = 0, listvch(i).Num, 0)
            drTemp.Item("CreditQty") = IIf(listvch(i).Credit = 0, 0, listvch(i).Num)
            drTemp.Item("MakeUser") = listvch(i).Person1
            drTemp.Item("ProjCode1") = listvch(i).ProjCode1
            drTemp.Item("ProjCode2") = listvch(i).ProjCode2
            drTemp.Item("ProjCode3") = listvch(i).ProjCode3
            drTemp.Item("ProjCode4") = listvch(i).ProjCode4
            drTemp.Item("ProjCode5") = listvch(i).ProjCode5
            drTemp.Item("ProjCode6") = listvch(i).ProjCode6
            drTemp.Item("FX_CurNO") = listvch(i).ForCode
            drTemp.Item("FX_CurName") = listvch(i).ForCode
            drTemp.Item("FX_Price") = listvch(i).Price
            drTemp.Item("FX_Rate") = listvch(i).Exchange
            drTemp.Item("FX_UnitID") = listvch(i).Unit
            drTemp.Item("FX_Amount_s") = listvch(i).ForAmount
            dtTemp.Rows.Add(drTemp)
        Next

        strTempFile = System.IO.Path.GetTempFileName
        dtTemp.WriteXml(strTempFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(strTempFile)
        dtTemp.Clear()

        Return True
    End Function

    ''' <summary>
    ''' The listed fields are not built here. Like the other inventory, wage and asset-category
    ''' transfers that follow, this method passes an empty path to TranData.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        'IC_CateNO = 存货类别代码
        'IC_CateName = 存货类别名称
        'IC_ParentNO = 上级代码  
        'IC_Level =  级次
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        'IC_TypeCode = 分类编码
        'IC_TypeName = 分类名称
        'IC_TypeIsUse = 是否禁用
        Dim strTempFile As String = ""
        strTempFile = ""
        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        'IC_ItemCode =  项目编码
        'IC_ItemName =  项目名称
        'IC_BarCode =  商品编码
        'IC_CateNO =  存货类别代码
        'IC_CateName =  存货类别名称
        'IC_ItemType =  项目分类
        'IC_ItemProp =  项目属性
        'IC_ItemProp2 =  项目属性2  
        'IC_ItemProp3 =  项目属性3
        'IC_ItemProp4 =  项目属性4
        'IC_ItemProp5 =  项目属性5
        'IC_ItemProp6 =  项目属性6
        'IC_ItemProp7 =  项目属性7
        'IC_ItemProp8 =  项目属性8
        'IC_ZSUnit = 主销计量单位
        'IC_ZSScale = 主销单位换算率
        'IC_DHUnit = 大货单位
        'IC_DHScale = 大货单位换算率
        'IC_CGHUnit = 采购换货单据
        'IC_CGUnit = 采购单位
        'IC_CGRenUnit = 采购最大公约数单位
        'IC_CGRenScale = 采购最大公约数换算率
        'IC_MinPrice = 成本价
        'IC_MinSalPrice = 最低售价
        'IC_HighBuyPrice = 最高采购价
        'IC_BuyPrice = 参考采购价
        'IC_SalePrice = 批发价
        'IC_RetailPrice = 零售价
        'IC_DHSalePrice = 大货批发价
        'IC_VIPPrice = 会员价
        'IC_DHRetailPrice = 大货零售价
        'IC_Dis = 折扣率
        'IC_DHSaleDis = 大货批发折扣率
        'IC_GiftPrice = 赠送单价
        'IC_DHGiftPrice = 大货赠送单价
        'IC_OrderPrice = 订货价
        'IC_QtyLowerLimit = 安全量下限
        'IC_SalQtyLowerLimit = 零售下限
        'IC_SalQtyUpperLimit = 零售上限
        'IC_BegQty = 期初数量
        'IC_BegBalQty = 期初余额数量
        'IC_BegBal = 期初余额金额
        'IC_BegCostPrice = 期初成本单价
        'IC_Location = 仓位
        'IC_DefStock = 默认仓库
        'IC_DefProvider =  默认供应商
        'IC_IsBatchNo =  是否批号管理
        'IC_IsValidityDate =  是否有效期
        'IC_DefValidityDays =  有效期天数
        'IC_AlarmValidityRate =  有效期警告比例(%)
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        'IC_StockNO =  仓库编号
        'IC_Name =  仓库名称
        'IC_Department =  所属部门
        'IC_Attention =  负责人
        'IC_Manager =  经管人员
        'IC_Tell =  联系电话
        'IC_Address =  仓库地址
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        'IC_BusTypeNO =  单据编码
        'IC_BusTypeName =  单据名称
        'IC_RdFlag =   进、出库标志
        'IC_InTypeNO = 入库类型
        'IC_OutTypeNO =  出库类型
        'IC_VchGroup =  凭证字
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        'FX_ITEM_CODE =  期初编号
        'FX_ITEM_EndTime =  期初日期
        'FX_ITEM_STOCK =  仓库编号
        'FX_ITEM_CARD =  存货代码
        'FX_ITEM_PROV =  供应商代码
        'FX_ITEM_PROV_NAME =  供应商名称
        'FX_ITEM_BATCH =  存货批号
        'FX_ITEM_MAINTAIN =  保质期
        'FX_ITEM_MAX_EX_DATE =  最迟有效期
        'FX_ITEM_BAL_NUM =  期初数量
        'FX_ITEM_BAL_PPRICE =  期初单价
        'FX_ITEM_BAL_CJ =  期初金额
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        'IC_BusTypeNO =  单据编码
        'IC_BusNO =  单据编号
        'IC_BusDate =  单据日期
        'IC_TFDate =  转出日期
        'IC_OutStock =  转出仓库
        'IC_InStock =  转入仓库
        'IC_Mode =  出库方式
        'IC_ModeName =  出库类型
        'IC_InMode =  入库方式
        'IC_InTypeName =  入库类型
        'IC_Operator =  经办人
        'IC_RecAcct =  对方科目
        'IC_OperAcct =  经办人科目
        'IC_Process =  部门编码
        'IC_ProcessName =  部门名称
        'IC_Provider =  供应商编码
        'IC_ProviderName =  供应商名称
        'IC_BuyProv =  实际供应商
        'IC_BuyProvName =  实际供应商名称
        'IC_Currency =  币种
        'IC_Exchange =  汇率
        'IC_Ticket =  票号
        'IC_TranProvider =  物流公司编码
        'IC_TranProviderName =  物流公司
        'IC_FKRate =  发货折扣率
        'IC_FKAmount =  发货折扣额
        'IC_HPFKRate =  货品折扣率
        'IC_HPFKAmount =  货品折扣额
        'IC_ElseFee =  其他费用
        'IC_Amount =  发票金额
        'IC_Tax =  税金
        'IC_Attention =  备注
        'IC_SalesMan =  业务员
        'IC_ArIntent =  意向客户
        'IC_BaseBusNO = 源单号
        'IC_BaseBusTypeNO = 源单据编码
        'IC_CodeName = 源单据名称
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        'IC_BusTypeNO =  单据编码
        'IC_BusNO =  单据编号
        'IC_BusEntryID =  单据行号
        'IC_BusEntrySide =  单据分录
        'IC_GoodsNO =  商品编码
        'IC_GoodsName =  商品名称
        'IC_Model =  规格
        'IC_Unit =  单位
        'IC_Qty =  购入数量
        'IC_ActualQty =  实收数量
        'IC_ZSQty =  数量
        'IC_Scale =  *比例
        'IC_ConvFactor =  转换因子
        'IC_CHUnit =  采购换货单位
        'IC_Price =  购进单价
        'IC_Cost =  成本金额
        'IC_Prefab = 赠品
        'IC_Discount =  折扣率
        'IC_DisAmount =  折扣额
        'IC_Amount =  金额
        'IC_RecProject =  收款科目
        'IC_RecAcct =  收款科目名称
        'IC_StockCode =  仓库
        'IC_BatchNO =  批号
        'IC_ProValidDate =  保质期
        'IC_ValidDate =  最迟有效期
        'IC_SerialNO =  序列号
        'IC_Dep =  入库部门编码
        'IC_DepName =  入库部门名称
        'IC_Operator =  经办人编码
        'IC_OperName =  经办人姓名
        'IC_Attention =  摘要
        'FX_Import_State = 进出口状态
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        'IC_BusTypeNO =  单据编码 
        'IC_BusNO =  单据编号
        'IC_BusEntryID =  单据行号
        'IC_BusEntrySide =  单据分录
        'IC_GoodsNO =  商品编码
        'IC_GoodsName =  商品名称
        'IC_Model =  规格
        'IC_Unit =  单位
        'IC_Qty =  销售数量
        'IC_Num =  数量
        'IC_ActualQty =  实发数量
        'IC_DHQty =  大货数量
        'IC_GiftQty =  赠送数量
        'IC_ZSQty =  主销售数量
        'IC_CHQty =  已发货数量
        'FX_Import_Qty =  返货数量
        'IC_Scale =  *比例
        'IC_ConvFactor =  转换因子
        'IC_Cost =  成本
        'IC_Price =  单价
        'IC_Prefab = 赠品
        'IC_DisPrice =  折扣单价
        'IC_Discount =  折扣率
        'IC_DisAmount =  折扣额
        'IC_Amount =  金额
        'IC_RecProject =  收款科目
        'IC_RecAcct =  收款科目名称
        'IC_StockCode =  仓库
        'IC_BatchNO =  批号
        'IC_ProValidDate =  保质期
        'IC_ValidDate =  最迟有效期
        'IC_SerialNO =  序列号
        'IC_Dep =  部门编码
        'IC_DepName =  部门名称
        'IC_Operator =  经办人编码
        'IC_OperName =  经办人姓名
        'IC_Attention =  摘要
        'FX_Import_State = 进出口状态
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        'WageYear = 年
        'WagePeriod = 月
        'WageRowType = 行次
        'WageName = 行标题
        'WageAmount = 金额
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        'FA_CateCode = 固定资产类别编码 
        'FA_CateName = 固定资产类别名称
        'FA_IsDepre =  是否计提折旧
        'FA_CateParentCode = 父类编码
        'FA_CateLevel =  级次  
        Dim strTempFile As String = ""

        Return Me.CurrentTransfer.TranData(strTempFile)
    End Function

    ''' <summary>
    ''' Sends one card per FA in FAList. The card number and code both take FACode, and the
    ''' category, model and unit are blank. The two account columns keep only the code part of FYKM
    ''' and ZJKM.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim drTemp As DataRow
        Dim dtTemp As DataTable
        Dim strTempFile As String = ""
        dtTemp = New DataTable("FACard")
        dtTemp.Columns.Add("FACate", GetType(String))
        dtTemp.Columns.Add("FACardNO", GetType(String))
        dtTemp.Columns.Add("FACode", GetType(String))
        dtTemp.Columns.Add("FAName", GetType(String))
        dtTemp.Columns.Add("FAModel", GetType(String))
        dtTemp.Columns.Add("FAUnit", GetType(String))
        dtTemp.Columns.Add("FAQty", GetType(String))
        dtTemp.Columns.Add("FADate", GetType(String))
        dtTemp.Columns.Add("FADeprMethod", GetType(String))
        dtTemp.Columns.Add("FAYear", GetType(String))
        dtTemp.Columns.Add("FAOrgValue", GetType(String))
        dtTemp.Columns.Add("FASumDepr", GetType(String))
        dtTemp.Columns.Add("FARate", GetType(String))

        dtTemp.Columns.Add("FX_WUseMonths", GetType(String))
        dtTemp.Columns.Add("FX_DeprMonths", GetType(String))
        dtTemp.Columns.Add("FX_AssetValue", GetType(String))
        dtTemp.Columns.Add("FX_AssetDecPreValueT", GetType(String))
        dtTemp.Columns.Add("FX_AssetCheckAcct", GetType(String))
        dtTemp.Columns.Add("FX_DeprSumCheckAcctv", GetType(String))
        dtTemp.Columns.Add("FX_AMiuValueRead", GetType(String))

        Dim listFa As List(Of FA) = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        For i As Integer = 0 To listFa.Count - 1
            drTemp = dtTemp.NewRow()
            drTemp.Item("FACate") = ""
            drTemp.Item("FACardNO") = listFa(i).FACode
            drTemp.Item("FACode") = listFa(i).FACode
            drTemp.Item("FAName") = listFa(i).FAName
            drTemp.Item("FAModel") = ""
            drTemp.Item("FAUnit") = ""
            drTemp.Item("FAQty") = "0"
            drTemp.Item("FADate") = listFa(i).FADate
            drTemp.Item("FADeprMethod") = listFa(i).FADeprMethod
            drTemp.Item("FAYear") = listFa(i).FAYear
            drTemp.Item("FAOrgValue") = listFa(i).FAOrgValue
            drTemp.Item("FASumDepr") = listFa(i).QMLJZJ
            drTemp.Item("FARate") = listFa(i).FARate
            drTemp.Item("FX_WUseMonths") = listFa(i).FADeprMethod
            drTemp.Item("FX_DeprMonths") = "0"
            drTemp.Item("FX_AssetValue") = listFa(i).JZ
            drTemp.Item("FX_AssetDecPreValueT") = "0"
            ' Takes the text before the first space, so 1601 X gives 1601. A value without a space
            ' is sent whole.
            If listFa(i).FYKM.IndexOf(" ") > -1 Then
                drTemp.Item("FX_AssetCheckAcct") = Split(listFa(i).FYKM, " ")(0)
            Else
                drTemp.Item("FX_AssetCheckAcct") = listFa(i).FYKM
            End If
            If listFa(i).ZJKM.IndexOf(" ") > -1 Then
                drTemp.Item("FX_DeprSumCheckAcctv") = Split(listFa(i).ZJKM, " ")(0)
            Else
                drTemp.Item("FX_DeprSumCheckAcctv") = listFa(i).ZJKM
            End If
            drTemp.Item("FX_AMiuValueRead") = ""
            dtTemp.Rows.Add(drTemp)
        Next

        strTempFile = System.IO.Path.GetTempFileName
        dtTemp.WriteXml(strTempFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(strTempFile)
        dtTemp.Clear()

        Return True

    End Function

    ''' <summary>
    ''' Sends one depreciation row per FA, using its IntPeriod as the period and MonthZJ as that
    ''' period's depreciation. The voucher group and number are blank.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim drTemp As DataRow
        Dim dtTemp As DataTable
        Dim strTempFile As String = ""
        dtTemp = New DataTable("FADepreciation")
        dtTemp.Columns.Add("FAPeriod", GetType(String))
        dtTemp.Columns.Add("FADate", GetType(String))
        dtTemp.Columns.Add("FACardNo", GetType(String))
        dtTemp.Columns.Add("FABegOrgValue", GetType(String))
        dtTemp.Columns.Add("FACurRate", GetType(String))
        dtTemp.Columns.Add("FACurDepr", GetType(String))
        dtTemp.Columns.Add("FAGroup", GetType(String))
        dtTemp.Columns.Add("FAGroupNum", GetType(String))
        Dim listFa As List(Of FA) = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        For i As Integer = 0 To listFa.Count - 1
            drTemp = dtTemp.NewRow()
            drTemp.Item("FAPeriod") = listFa(i).IntPeriod
            drTemp.Item("FADate") = listFa(i).FADate
            drTemp.Item("FACardNo") = listFa(i).FACode
            drTemp.Item("FABegOrgValue") = listFa(i).FAOrgValue
            drTemp.Item("FACurRate") = listFa(i).FARate
            drTemp.Item("FACurDepr") = listFa(i).MonthZJ
            drTemp.Item("FAGroup") = ""
            drTemp.Item("FAGroupNum") = ""
            dtTemp.Rows.Add(drTemp)
        Next

        strTempFile = System.IO.Path.GetTempFileName
        dtTemp.WriteXml(strTempFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(strTempFile)
        dtTemp.Clear()

        Return True

    End Function

#End Region

#Region " 数据结构 "

    ''' <summary>
    ''' One balance line with up to six auxiliary items. It comes either from the balance sheet or
    ''' from AddVchRow for an account seen only in vouchers. Amounts are kept as debit and credit
    ''' pairs, and TransferBalance nets and signs them by account direction.
    ''' </summary>
    Public Structure Balance
        Public IntPeriod As Integer
        Public AcctCode As String
        Public AcctName As String
        Public strName As String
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
        ''' <summary>
        ''' Opening debit and credit, read from the 期初余额 column and the column to its right.
        ''' </summary>
        Public B_D As Double
        Public B_C As Double
        ''' <summary>
        ''' Current-period debit and credit, read from 本期发生额 and the column to its right.
        ''' </summary>
        Public D As Double
        Public C As Double
        Public E_D As Double
        Public E_C As Double
        ''' <summary>
        ''' Year-to-date debit and credit, read from 本年累计发生额 and the next column.
        ''' </summary>
        Public Y_D As Double
        Public Y_C As Double
        ''' <summary>
        ''' Opening amounts in currency, set from a ledger's 期初余额 row.
        ''' </summary>
        Public B_WB_D As Double
        Public B_WB_C As Double
        ''' <summary>
        ''' Opening quantity, as debit minus credit.
        ''' </summary>
        Public B_Num As Double
        Public FX_Acct_SFSLHS As Integer
        Public FX_Acct_SLHSDW As String
        Public FX_Acct_SFQMTH As Integer
        Public FX_Acct_WBBZ As String
        Public FX_BAL_YBQC As Double
        ''' <summary>
        ''' Year-to-date amounts before the current period, computed as year total minus period
        ''' total. This pair is in amount, and the pairs below are in currency and quantity.
        ''' </summary>
        Public FX_BAL_LJJF As Double
        Public FX_BAL_LJDF As Double
        Public FX_BAL_WBLJJF As Double
        Public FX_BAL_WBLJDF As Double
        Public FX_BAL_SLLJJF As Double
        Public FX_BAL_SLLJDF As Double
        ''' <summary>
        ''' Set only through the constructor. New Balance without arguments leaves it at iBal, its 0
        ''' value.
        ''' </summary>
        Private _AcctFrom As WB_Excel.AcctFrom
        Public ReadOnly Property AcctFrom As WB_Excel.AcctFrom
            Get
                Return _AcctFrom
            End Get
        End Property
        Public Sub New(ByVal _v As WB_Excel.AcctFrom)
            _AcctFrom = _v
        End Sub
    End Structure

    ''' <summary>
    ''' One entry of the account list. wb holds at most one currency and sldw the quantity unit,
    ''' each blank when absent. listcode holds the auxiliary types split from fzhs, or Nothing when
    ''' fzhs is blank.
    ''' </summary>
    Public Structure Account
        Public AcctCode As String
        Public AcctName As String
        Public AcctDC As String
        Public fzhs As String
        Public wb As String
        Public sldw As String
        Public listcode1 As List(Of String)
        Public listcode As String()
        Public diclb As Dictionary(Of String, Integer)
    End Structure

    ''' <summary>
    ''' Origin of a Balance. iBal is the default for a Balance made with New Balance, and iVch marks
    ''' one added by AddVchRow.
    ''' </summary>
    Public Enum AcctFrom As Integer
        iBal = 0
        iVch = 1
        iQty = 2
        iWB = 3
    End Enum

    ''' <summary>
    ''' Element type of the FAList kept in each row's ExpPara, read by the two FA transfers.
    ''' </summary>
    Public Structure FA
        Public IntPeriod As Integer
        Public FACode As String
        Public FAName As String
        Public FADate As String
        Public FAOrgValue As Double
        Public FAYear As Integer
        Public FADeprMethod As String
        Public FARate As Double
        Public QCLJZJ As Double
        Public JZ As Double
        Public MonthZJ As Double
        Public QMLJZJ As Double
        Public FYKM As String
        Public ZJKM As String
        Public RLDate As String
    End Structure

    ''' <summary>
    ''' Element type of the list kept under ForeigncurrencyList in each row's ExpPara.
    ''' </summary>
    Public Structure Foreigncurrency
        Public IntPeriod As Integer
        Public KMDM As String
        Public KMMC As String
        Public BZ As String
        Public QCJFYB As Double
        Public QCJFBWB As Double
        Public QCDFYB As Double
        Public QCDFBWB As Double
        Public BQJFYB As Double
        Public BQJFBWB As Double
        Public BQDFYB As Double
        Public BQDFBWB As Double
        Public BNJFYBLJ As Double
        Public BNJFBWBLJ As Double
        Public BNDFYBLJ As Double
        Public BNDFBNWLJ As Double
        Public QMJFYB As Double
        Public QMJFBWB As Double
        Public QMDFYB As Double
        Public QMDFBWB As Double
    End Structure

    ''' <summary>
    ''' Element type of the list kept under QtyBalList in each row's ExpPara.
    ''' </summary>
    Public Structure QtyBal
        Public IntPeriod As Integer
        Public KMDM As String
        Public KMMC As String
        Public JLDW As String
        Public QCSL As Double
        Public QCDJ As Double
        Public QCJF As Double
        Public QCDF As Double
        Public BQRKSL As Double
        Public BQRKJE As Double
        Public BQCKSL As Double
        Public BQCKJE As Double
        Public BNRKSL As Double
        Public BNRKJE As Double
        Public BNCKSL As Double
        Public BNCKJE As Double
        Public QMSL As Double
        Public QMDJ As Double
        Public QMJF As Double
        Public QMDF As Double
    End Structure

    ''' <summary>
    ''' One voucher line. Date, number and people come from the voucher's head row, and amounts and
    ''' account from the line itself. AddReadQtyBallRow sets the unit, quantity and price, and
    ''' AddReadForeigncurrencyRow sets the currency, foreign amount and rate.
    ''' </summary>
    Public Structure Vch
        ''' <summary>
        ''' The number without its group, taken as the part of 凭证字号 after the space.
        ''' </summary>
        Public VchNO As String
        ''' <summary>
        ''' The date as text. Its characters 5 and 6 are taken as the month, both for
        ''' AcctInfo_CurrentMonth and for the voucher period.
        ''' </summary>
        Public VchDate As String
        Public AttachCount As Integer
        Public Summary As String
        Public AcctCode As String
        Public AcctName As String
        Public Debit As Double
        Public Credit As Double
        Public ProjTypeCode1 As String
        Public ProjName1 As String
        Public ProjCode1 As String
        Public ProjTypeCode2 As String
        Public ProjName2 As String
        Public ProjCode2 As String
        Public ProjTypeCode3 As String
        Public ProjName3 As String
        Public ProjCode3 As String
        Public ProjTypeCode4 As String
        Public ProjName4 As String
        Public ProjCode4 As String
        Public ProjTypeCode5 As String
        Public ProjName5 As String
        Public ProjCode5 As String
        Public ProjTypeCode6 As String
        Public ProjName6 As String
        Public ProjCode6 As String
        ''' <summary>
        ''' Quantity of the line. TransferVoucher puts it on the debit or the credit side depending
        ''' on whether Credit is 0.
        ''' </summary>
        Public Num As Double
        Public Unit As String
        Public Price As Double
        Public ForCode As String
        Public ForAmount As Double
        Public Exchange As Double
        ''' <summary>
        ''' The 制单人 and 審核人 cells of the head row. Person1 is sent as MakeUser.
        ''' </summary>
        Public Person1 As String
        Public Person2 As String
    End Structure

#End Region

End Class
