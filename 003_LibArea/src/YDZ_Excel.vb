' Imports balances, the chart of accounts, vouchers, and foreign-currency and quantity details for
' one or more account sets from .xls workbooks opened through the Excel OLE provider, then writes
' each kind of data as an XML file for the transfer layer. GetAccounts scans the balance workbooks
' and reads company, year and starting month from their file names. It creates one FinRowItem per
' company and year, with empty lists in ExpPara. CustomizeDataRow fills those lists for the
' current row in a fixed order: accounts, balances and vouchers first, then the foreign-currency
' and quantity details that patch the vouchers and balances already read. The Transfer methods
' turn the lists into DataTables, save them to temporary files and pass the paths to
' CurrentTransfer.TranData.
Imports Std
Imports System.IO
Imports System.Data

''' <summary>
''' Each reader finds its columns the same way. It fills a dictionary with keys set to -1, then
''' scans rows 0 to 10 and records the first column whose trimmed text equals a fixed header. The
''' scan stops once the last key of interest is found. Data rows are then taken from index 2, or
''' from index 1 for vouchers.
''' </summary>
Public Class YDZ_Excel
    Inherits LibFinCollect

    ''' <summary>
    ''' Starting period of the current account set; GetPeriods overwrites it from the row's
    ''' StartPeriod on every call before using it.
    ''' </summary>
    Private startP As Integer = 1
    ''' <summary>
    ''' Keys into each FinRowItem's ExpPara. GetAccounts creates one list per key, and the Read and
    ''' Transfer methods fetch the lists by these same names, so a changed value must stay in step
    ''' everywhere.
    ''' </summary>
    Private Const VchList As String = "VchList"
    Private Const BalList As String = "BalList"
    Private Const FAList As String = "FAList"
    Private Const TotalAccountCode As String = "TotalAccountCode" '用于标识已统计科目（处理时发现余额中没有科目，而凭证中有，方向平衡丢失）
    Private Const AccountList As String = "AccountList"
    Private Const ForeigncurrencyList As String = "ForeigncurrencyList"
    Private Const QtyBalList As String = "QtyBalList"
    ''' <summary>
    ''' Sheet names, with the trailing $ the provider gives worksheets, that ReadAccount accepts as
    ''' account-category sheets. The list is filled in GetAccounts, so ReadAccount finds no sheets
    ''' on an instance where GetAccounts has not run.
    ''' </summary>
    Dim LBlist As New List(Of String)
    ''' <summary>
    ''' Maps a project type code to a dictionary of project code to project name.
    ''' TransferProjectType builds it from the balance rows and TransferProject reads it.
    ''' </summary>
    Dim dichs As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Selects the Excel OLE provider with an empty user and password, and adds an .xls filter for
    ''' file selection. The readers treat ConnectParamter.DataBase as a ';'-separated list of file
    ''' paths.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ExcelOle
        CurrentMainConfig.ConnectParamter.User = ""
        CurrentMainConfig.ConnectParamter.Password = ""
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "*.xls", True))
    End Sub

    ''' <summary>
    ''' Returns False unconditionally, and InstallResults returns an empty list; the account sets
    ''' are built in GetAccounts from the chosen files.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return New List(Of SearchParameter)
    End Function

    ''' <summary>
    ''' Builds one FinRowItem for each distinct company and year found among the balance workbooks.
    ''' A file counts only if its name without extension contains 科目余额表#, 年 and 月. Inside such a
    ''' file, only sheets whose names contain 科目余额表 and that return at least five rows are used.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim res As New List(Of FinRowItem)
        '同一个账套，可能有多个工作表，为防止导入重复，记录相同账套的数据（名称和年度，有可能其它项目相同）
        Dim ExistsNames As New List(Of String)
        Dim oRow As FinRowItem
        Dim StrComName As String = ""
        ' With HDR=NO the first sheet row is ordinary data, so header texts are found by scanning
        ' rows and columns are addressed by index. IMEX=1 asks the provider to read mixed-type
        ' columns as text. Each file is then opened through CreateProviderFrom, with the database
        ' replaced by that file's path.
        Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, Me.CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")
        Dim slist() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        ' Category sheet names for ReadAccount. The text before $ later becomes the account
        ' category that TransferAccount maps to a number.
        LBlist.AddRange(New String() {"资产$", "负债$", "权益$", "成本$", "损益$"})
        Dim FileName As String
        ' Each ';'-separated path is tested on its own, and a file whose name fails the test is
        ' skipped before any connection is made to it.
        For m = 0 To slist.Length - 1
            FileName = Extend.FileOperator.GetFileNameWOExt(slist(m))
            If Not FileName.Contains("科目余额表#") Or Not FileName.Contains("年") Or Not FileName.Contains("月") Then
                Continue For
            End If
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, slist(m))
            Dim st As DataTable = Core.SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If Core.Common.CheckEmpty(st) Then
                Continue For
            End If
            For n As Integer = 0 To st.Rows.Count - 1
                Dim s As String = CStr(st.Rows(n)("TABLE_NAME"))
                If Not s.Contains("科目余额表") Then
                    Continue For
                End If
                ' Only the first ten rows are fetched, which is enough to show the sheet has the
                ' five rows the next check needs; ReadBal reads the whole sheet again later.
                Me.CurrentMainConfig.MainConn.CommandText = "select Top 10 * from [" & s & "]"
                Dim dt As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable()
                If Core.Common.CheckEmpty(dt) OrElse dt.Rows.Count < 5 Then
                    Continue For
                End If
                StrComName = ""
                Dim iYear As Integer = 0
                Dim ye As Integer = 0
                ' Take a file named 科目余额表#X公司#2019年03月. Splitting on # gives 科目余额表, X公司 and
                ' 2019年03月, so the company is X公司. Characters 0-3 of the third part give year 2019
                ' and characters 5-6 give month 3. The name therefore needs a four-digit year, one
                ' character, then a two-digit month.
                StrComName = FileName.Split("#")(1)
                iYear = Core.Common.FormatValue(FileName.Split(New String() {"#"}, StringSplitOptions.RemoveEmptyEntries)(2).Trim().Substring(0, 4), Core.Enums.iDataFormat.iInteger, Nothing, -1)
                ye = Core.Common.FormatValue(FileName.Split(New String() {"#"}, StringSplitOptions.RemoveEmptyEntries)(2).Trim().Substring(5, 2), Core.Enums.iDataFormat.iInteger, Nothing, -1)
                If iYear = 0 Or StrComName = "" Then
                    Continue For
                End If
                ' The key is company plus year, without the month. A second workbook for the same
                ' company and year, such as the month 04 file after the 03 one, therefore adds no
                ' set, and the month of the first file read becomes StartPeriod.
                If ExistsNames.Contains(StrComName & CStr(iYear)) Then
                    Continue For
                Else
                    ExistsNames.Add(StrComName & CStr(iYear))
                End If
                ' The month is kept in the row's ExpPara, so GetPeriods uses the month of the set
                ' being processed.
                oRow = New FinRowItem()
                oRow.ExpPara.Add("StartPeriod", ye)
                oRow.Code = ""
                oRow.Name = StrComName
                oRow.CompanyName = StrComName
                ' Each set gets its own lists, so the data read for one set never mixes with
                ' another set's data.
                oRow.ExpPara.Add(VchList, New List(Of Vch))
                oRow.ExpPara.Add(BalList, New List(Of Balance))
                oRow.ExpPara.Add(FAList, New List(Of FA))
                oRow.ExpPara.Add(TotalAccountCode, New List(Of String))
                oRow.ExpPara.Add(AccountList, New List(Of Account))
                oRow.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
                oRow.ExpPara.Add(QtyBalList, New List(Of QtyBal))
                ' CustomizeDataRow later sets YearEnd to 0 on the row it fills.
                oRow.YearEnd = 1
                oRow.Year = iYear
                res.Add(oRow)
            Next
        Next
        ' An empty result raises an error instead of returning an empty list, so the user is told
        ' that no balance sheet was found or that its format is wrong.
        If res.Count = 0 Then Throw New Exception("读取账套信息失败，选择文件中未发现科目余额表或格式有误！")
        Return res
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Each set covers exactly one year, the one read from its file name.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim res As New List(Of Integer)
        res.Add(CurrentRowItem.Year)
        Return res
    End Function

    ''' <summary>
    ''' Lists the periods from the set's starting month up to 12, and a stored 0 becomes 1. A file
    ''' month of 03 gives 3 through 12, which is ten periods; a StartPeriod above 12 gives an empty
    ''' list.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim res As New List(Of Integer)
        startP = CType(CurrentRowItem.ExpPara("StartPeriod"), Integer)
        If startP = 0 Then startP = 1
        For i As Integer = startP To 12
            res.Add(i)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Sets the current and start-of-use month to 1 of the row's year, then loads all data. The
    ''' read order matters: balances and vouchers look accounts up, and ReadVch checks the
    ''' TotalAccountCode list that ReadBal fills so it does not add duplicate balances. The
    ''' foreign-currency and quantity readers change vouchers and balances that must already exist.
    ''' AddVchRow raises AcctInfo_CurrentMonth to the latest voucher month.
    ''' </summary>
    Protected Overrides Sub CustomizeDataRow(ByRef r As Std.FinRowItem)
        MyBase.CustomizeDataRow(r)
        r.YearEnd = 0 '不是年结帐套
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = r.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = r.Year
        ReadAccount()
        ReadBal()
        ReadVch()
        ReadForeigncurrency()
        ReadQtyBall()
        ' This check runs after all the readers, so an empty account list is reported here only if
        ' no earlier reader has already thrown.
        If CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Count = 0 Then
            Throw New Exception("选择文件中未发现科目表或格式有误！")
        End If
    End Sub

    ''' <summary>
    ''' Reads the balance sheet that belongs to the current set. Files are filtered as in
    ''' GetAccounts, and a sheet is used only when the company and year in its file name match
    ''' CurrentRowItem; the file month becomes the balance period. Only one sheet is processed. The
    ''' method returns once that sheet's rows are added, and also when required headers are missing.
    ''' </summary>
    Private Sub ReadBal()
        Dim StrComName As String = ""
        Dim Dict As New Dictionary(Of String, Integer)
        Dim ExistsNames As New List(Of String)
        Dim slist() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        Dim sTables As String
        For iData = 0 To slist.Length - 1
            Dim FileName As String
            FileName = Extend.FileOperator.GetFileNameWOExt(slist(iData))
            If Not FileName.Contains("科目余额表#") Or Not FileName.Contains("年") Or Not FileName.Contains("月") Then
                Continue For
            End If
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, slist(iData))
            Dim stbList As DataTable = Core.SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If Core.Common.CheckEmpty(stbList) Then
                Continue For
            End If
            For iTable As Integer = 0 To stbList.Rows.Count - 1
                sTables = CStr(stbList.Rows(iTable)("TABLE_NAME"))
                If Not sTables.Contains("科目余额表") Then
                    Continue For
                End If
                Me.CurrentMainConfig.MainConn.CommandText = "select  * from [" & sTables & "]"
                Dim dtTemp As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable()
                If Core.Common.CheckEmpty(dtTemp) OrElse dtTemp.Rows.Count < 5 Then
                    Continue For
                End If
                StrComName = ""
                Dim iYear As Integer = 0
                Dim icolumnName As Integer = 0
                StrComName = FileName.Split("#")(1)
                iYear = Core.Common.FormatValue(FileName.Split(New String() {"#"}, StringSplitOptions.RemoveEmptyEntries)(2).Trim().Substring(0, 4), Core.Enums.iDataFormat.iInteger, Nothing, -1)
                icolumnName = Core.Common.FormatValue(FileName.Split(New String() {"#"}, StringSplitOptions.RemoveEmptyEntries)(2).Trim().Substring(5, 2), Core.Enums.iDataFormat.iInteger, Nothing, -1)
                If iYear = 0 Or StrComName = "" Then
                    Continue For
                End If
                ' Sheets for other companies or years are skipped here, which lets one pass over
                ' all selected files serve each FinRowItem in turn.
                If StrComName <> CurrentRowItem.CompanyName OrElse iYear <> CurrentRowItem.Year Then Continue For
                If ExistsNames.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year.ToString() & "/" & icolumnName) Then
                    Continue For
                Else
                    ExistsNames.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year.ToString() & "/" & icolumnName)
                End If
                Dict = New Dictionary(Of String, Integer)
                Dict.Add("AcctCode", -1)
                Dict.Add("AcctName", -1)
                Dict.Add("qmye", -1)
                Dict.Add("qc", -1)
                Dict.Add("bqfse", -1)
                Dict.Add("bnljfse", -1)

                ' Headers are searched in rows 0 to 10. The scan stops at the row after the one
                ' where 本年累计发生额 was found, so every header must be in that row or above it. For
                ' each key, the first matching column wins.
                For iczd As Integer = 0 To dtTemp.Rows.Count - 1
                    Dim StrColumnName As String
                    If iczd > 10 Then Exit For '表头项目都在10行内
                    If Not Dict("bnljfse") = -1 Then Exit For
                    For iColumn = 0 To dtTemp.Columns.Count - 1
                        StrColumnName = Core.Common.FormatValue(dtTemp.Rows(iczd)(iColumn), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim()
                        If StrColumnName = "科目编码" And Dict("AcctCode") = -1 Then Dict("AcctCode") = iColumn
                        If StrColumnName = "科目名称" And Dict("AcctName") = -1 Then Dict("AcctName") = iColumn
                        ' Each amount header covers a debit column at its own index and a credit
                        ' column right after it; AddBalRow reads the index and index + 1.
                        If StrColumnName = "期末余额" And Dict("qmye") = -1 Then Dict("qmye") = iColumn
                        If StrColumnName = "期初余额" And Dict("qc") = -1 Then Dict("qc") = iColumn
                        If StrColumnName = "本期发生额" And Dict("bqfse") = -1 Then Dict("bqfse") = iColumn
                        If StrColumnName = "本年累计发生额" And Dict("bnljfse") = -1 Then Dict("bnljfse") = iColumn
                    Next
                Next
                ' Missing headers end the whole read with Exit Sub rather than skipping this
                ' sheet, which leaves BalList empty for this set.
                If Dict("AcctCode") = -1 OrElse Dict("AcctName") = -1 Then Exit Sub
                If Dict("qc") = -1 OrElse Dict("qmye") = -1 OrElse Dict("bqfse") = -1 OrElse Dict("bnljfse") = -1 Then Exit Sub
                ' Rows 0 and 1 are taken as headers. A repeated header row is dropped in AddBalRow
                ' by its 科目编码 or 科目编号 cell.
                For iczd As Integer = 2 To dtTemp.Rows.Count - 1
                    AddBalRow(Dict, icolumnName, dtTemp.Rows(iczd))
                Next
                Exit Sub
            Next
        Next
    End Sub
    ''' <summary>
    ''' Turns one balance-sheet row into a Balance and appends it to BalList; rows with an empty
    ''' code or name are dropped. A code that contains _ also carries project values. The part
    ''' before the first _ is the account, the later parts of the code are project codes, and the
    ''' matching parts of the name are the project names.
    ''' </summary>
    Private Sub AddBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As System.Data.DataRow)
        Dim item As New Balance()
        If Core.Common.FormatValue(dr(dictIndex("AcctCode")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" OrElse Core.Common.FormatValue(dr(dictIndex("AcctName")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Then Exit Sub
        If Core.Common.FormatValue(dr(dictIndex("AcctCode")), Core.Enums.iDataFormat.iString, Nothing, -1) = "科目编号" OrElse Core.Common.FormatValue(dr(dictIndex("AcctCode")), Core.Enums.iDataFormat.iString, Nothing, -1) = "科目编码" Then
            Exit Sub
        End If
        item.IntPeriod = iPeriod
        item.AcctCode = Core.Common.FormatValue(dr(dictIndex("AcctCode")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.AcctName = Core.Common.FormatValue(dr(dictIndex("AcctName")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.ProjTypeCode1 = ""
        item.ProjName1 = ""
        item.ProjCode1 = ""
        item.ProjTypeCode2 = ""
        item.ProjName2 = ""
        item.ProjCode2 = ""
        item.ProjTypeCode3 = ""
        item.ProjName3 = ""
        item.ProjCode3 = ""
        item.ProjTypeCode4 = ""
        item.ProjName4 = ""
        item.ProjCode4 = ""
        item.ProjTypeCode5 = ""
        item.ProjName5 = ""
        item.ProjCode5 = ""
        item.ProjTypeCode6 = ""
        item.ProjName6 = ""
        item.ProjCode6 = ""
        ' With code 1122_C01_D01 and name 应收账款_华东_销售部, the account is 1122, ProjCode1 is C01 named
        ' 华东, and ProjCode2 is D01 named 销售部. Slot n takes listcode(n - 1) as its type, and
        ' listcode follows the order of the account's 辅助核算 text. The name must split into at least
        ' as many parts as the code, and the account must have as many types as there are project
        ' parts.
        If item.AcctCode.IndexOf("_") > -1 Then
            Dim acctn As String() = item.AcctName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            Dim acct As String() = item.AcctCode.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            ' The lookup uses the raw text before the first _, so the account must exist in
            ' AccountList under exactly that code.
            Dim oout As Account = GetOutAccount(item.AcctCode.Substring(0, item.AcctCode.IndexOf("_")))
            If acct.Length > 1 Then
                item.ProjTypeCode1 = oout.listcode(0)
                item.ProjCode1 = acct(1)
                item.ProjName1 = acctn(1)
            End If
            If acct.Length > 2 Then
                item.ProjTypeCode2 = oout.listcode(1)
                item.ProjCode2 = acct(2)
                item.ProjName2 = acctn(2)
            End If
            If acct.Length > 3 Then
                item.ProjTypeCode3 = oout.listcode(2)
                item.ProjCode3 = acct(3)
                item.ProjName3 = acctn(3)
            End If
            If acct.Length > 4 Then
                item.ProjTypeCode4 = oout.listcode(3)
                item.ProjCode4 = acct(4)
                item.ProjName4 = acctn(4)
            End If
            If acct.Length > 5 Then
                item.ProjTypeCode5 = oout.listcode(4)
                item.ProjCode5 = acct(5)
                item.ProjName5 = acctn(5)
            End If
            If acct.Length > 6 Then
                item.ProjTypeCode6 = oout.listcode(5)
                item.ProjCode6 = acct(6)
                item.ProjName6 = acctn(6)
            End If
            item.AcctCode = acct(0)
            item.AcctName = acctn(0)
        End If

        ' Every amount field is zeroed first and only the values read from the row below replace
        ' them, so fields such as FX_BAL_YBQC stay 0.
        item.B_D = 0
        item.B_C = 0
        item.FX_BAL_LJJF = 0
        item.FX_BAL_LJDF = 0
        item.FX_BAL_YBQC = 0
        item.FX_BAL_WBLJJF = 0
        item.FX_BAL_WBLJDF = 0
        item.FX_BAL_SLLJDF = 0
        item.FX_BAL_SLLJJF = 0
        item.D = 0
        item.C = 0
        item.E_D = 0
        item.E_C = 0
        item.Y_C = 0
        item.Y_D = 0
        item.B_D = Core.Common.FormatValue(dr(dictIndex("qc")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        item.B_C = Core.Common.FormatValue(dr(dictIndex("qc") + 1), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        item.D = Core.Common.FormatValue(dr(dictIndex("bqfse")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        item.C = Core.Common.FormatValue(dr(dictIndex("bqfse") + 1), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        item.E_D = Core.Common.FormatValue(dr(dictIndex("qmye")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        item.E_C = Core.Common.FormatValue(dr(dictIndex("qmye") + 1), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        item.Y_D = Core.Common.FormatValue(dr(dictIndex("bnljfse")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        item.Y_C = Core.Common.FormatValue(dr(dictIndex("bnljfse") + 1), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
        ' Year-to-date totals before this period are the year's cumulative amount minus this
        ' period's amount. With 本年累计 debit 500 and 本期 debit 120, the earlier debit total is 380.
        item.FX_BAL_LJJF = item.Y_D - item.D
        item.FX_BAL_LJDF = item.Y_C - item.C
        item.FX_Acct_SFQMTH = 0
        item.FX_Acct_SFSLHS = 0
        item.B_Num = 0 '数量
        ' A missing account gives the default Account, whose Nothing strings compare equal to ""
        ' in Visual Basic, so both flags stay 0.
        Dim outAccount As Account = GetOutAccount(item.AcctCode)
        item.FX_Acct_SLHSDW = outAccount.sldw
        If Not outAccount.sldw = "" Then item.FX_Acct_SFSLHS = 1
        item.FX_Acct_WBBZ = outAccount.wb
        If Not item.FX_Acct_WBBZ = "" Then item.FX_Acct_SFQMTH = 1
        ' The account code, with any project parts removed, is recorded once. AddVchRow then adds
        ' no second, voucher-based balance for an account the balance sheet already covers.
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(item.AcctCode) Then
            CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(item.AcctCode)
        End If
        CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(item)
    End Sub
    ''' <summary>
    ''' Loads the chart of accounts from every selected file whose full path contains 科目表, reading
    ''' only the sheets named in LBlist, so the sheet name decides each account's category. A sheet
    ''' needs at least four rows and all six headers: 编码, 名称, 余额方向, 辅助核算, 外币 and 数量. A sheet missing
    ''' any of them is skipped and the next sheet is tried.
    ''' </summary>
    Private Sub ReadAccount()
        Dim chDataEngine As Core.DataProvider
        Dim Dict As New Dictionary(Of String, Integer)
        Dim StrComName As String = ""
        Dim slist() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For iData = 0 To slist.Length - 1
            If slist(iData).Contains("科目表") = False Then Continue For
            chDataEngine = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, slist(iData))
            Dim t As DataTable = Core.SQLOperator.GetTables(chDataEngine, "")
            If Core.Common.CheckEmpty(t) Then Continue For
            For n As Integer = 0 To t.Rows.Count - 1
                Dim s As String = CStr(t.Rows(n)("TABLE_NAME"))
                If LBlist.Contains(s) = False Then Continue For
                chDataEngine.CommandText = "select * from [" & s & "]"
                Dim dtTemp As DataTable = chDataEngine.GetDataTable()
                If Core.Common.CheckEmpty(dtTemp) OrElse dtTemp.Rows.Count < 4 Then Continue For
                Dict = New Dictionary(Of String, Integer)
                Dict.Add("AcctCode", -1)
                Dict.Add("AcctName", -1)
                Dict.Add("AcctDC", -1)
                Dict.Add("FZHS", -1)
                Dict.Add("WB", -1)
                Dict.Add("SLDW", -1)
                For iczd As Integer = 0 To dtTemp.Rows.Count - 1
                    Dim StrColumnName As String
                    If iczd > 10 Then Exit For '表头项目都在10行内
                    ' Scanning stops at the row after the one where 余额方向 is found, so the other
                    ' five headers must be in that row or above it.
                    If Not Dict("AcctDC") = -1 Then Exit For
                    For iColumn = 0 To dtTemp.Columns.Count - 1
                        StrColumnName = Core.Common.FormatValue(dtTemp.Rows(iczd)(iColumn), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim()

                        If StrColumnName = "编码" And Dict("AcctCode") = -1 Then Dict("AcctCode") = iColumn
                        If StrColumnName = "名称" And Dict("AcctName") = -1 Then Dict("AcctName") = iColumn
                        If StrColumnName = "余额方向" And Dict("AcctDC") = -1 Then Dict("AcctDC") = iColumn
                        If StrColumnName = "辅助核算" And Dict("FZHS") = -1 Then Dict("FZHS") = iColumn
                        If StrColumnName = "外币" And Dict("WB") = -1 Then Dict("WB") = iColumn
                        If StrColumnName = "数量" And Dict("SLDW") = -1 Then Dict("SLDW") = iColumn

                    Next

                Next
                If Dict("AcctCode") = -1 Then Continue For
                If Dict("AcctName") = -1 Then Continue For
                If Dict("AcctDC") = -1 Then Continue For
                If Dict("FZHS") = -1 Then Continue For
                If Dict("WB") = -1 Then Continue For
                If Dict("SLDW") = -1 Then Continue For
                For iczd As Integer = 2 To dtTemp.Rows.Count - 1
                    ' The $ that the provider adds to sheet names is removed here, so 资产$ gives
                    ' the category 资产.
                    AddAccountRow(Dict, dtTemp.Rows(iczd), s.Replace("$", "").Trim())
                Next
            Next

        Next
    End Sub
    ''' <summary>
    ''' Appends one Account built from a chart row, skipping rows with an empty code or name and
    ''' rows whose code cell contains 编码. The 辅助核算 text, split on /, gives three views of the
    ''' auxiliary types. listcode keeps the file order, diclb maps each type to its file position,
    ''' and listcode1 uses a fixed order.
    ''' </summary>
    Private Sub AddAccountRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As System.Data.DataRow, ByVal strLB As String)
        Dim item As New Account()
        item.listcode = New List(Of String)
        item.listcode1 = New List(Of String)
        item.diclb = New Dictionary(Of String, Integer)
        If Core.Common.FormatValue(dr(dictIndex("AcctCode")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" OrElse Core.Common.FormatValue(dr(dictIndex("AcctName")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Then Exit Sub
        If Core.Common.FormatValue(dr(dictIndex("AcctCode")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().IndexOf("编码") > -1 Then
            Exit Sub
        End If
        item.AcctCode = Core.Common.FormatValue(dr(dictIndex("AcctCode")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.AcctName = Core.Common.FormatValue(dr(dictIndex("AcctName")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.AcctDC = Core.Common.FormatValue(dr(dictIndex("AcctDC")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.fzhs = Core.Common.FormatValue(dr(dictIndex("FZHS")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.wb = Core.Common.FormatValue(dr(dictIndex("WB")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.sldw = Core.Common.FormatValue(dr(dictIndex("SLDW")), Core.Enums.iDataFormat.iString, Nothing, -1)
        item.AcctLB = Core.Common.FormatValue(strLB, Core.Enums.iDataFormat.iString, Nothing, -1)

        item.listcode = New List(Of String)
        ' For 辅助核算 部门/客户, listcode is 部门, 客户 and item.diclb holds 部门 0 and 客户 1. The local ranks
        ' are 1 and 0, which sort to 0, 1, so listcode1 is 客户, 部门. A type outside the six known
        ' names gets rank 6 and is placed after them. A type repeated in the text makes
        ' item.diclb.Add throw.
        If Not item.fzhs = "" Then
            Dim LB() As String = {"客户", "部门", "存货", "项目", "供应商", "职员"}
            Dim diclb As New Dictionary(Of String, Integer)
            diclb.Add("客户", 0)
            diclb.Add("部门", 1)
            diclb.Add("存货", 2)
            diclb.Add("项目", 3)
            diclb.Add("供应商", 4)
            diclb.Add("职员", 5)

            Dim aocode As String() = Split(item.fzhs, "/")
            Dim lenlist As New List(Of Integer)
            For n = 0 To aocode.Length - 1
                item.listcode.Add(aocode(n))
                ' item.diclb records each type's file position. AddVchRow uses it to choose which
                ' of the six project slots a type fills, matching the listcode index that
                ' AddBalRow and TransferAccount use.
                item.diclb.Add(aocode(n), n)

                If Not diclb.ContainsKey(aocode(n)) Then
                    diclb.Add(aocode(n), 6)
                    If Not lenlist.Contains(6) Then lenlist.Add(6)
                Else
                    If Not lenlist.Contains(diclb(aocode(n))) Then lenlist.Add(diclb(aocode(n)))
                End If
            Next
            ' listcode1 is built by walking the sorted ranks and adding every local key that holds
            ' each rank. For ranks 0 to 5 that is one known type; for rank 6 it is every unknown
            ' type of this account.
            lenlist.Sort()
            For m = 0 To lenlist.Count - 1
                For Each s As String In diclb.Keys
                    If diclb(s) = lenlist(m) Then
                        item.listcode1.Add(s)
                    End If
                Next
            Next
        End If

        CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Add(item)
    End Sub
    ''' <summary>
    ''' Reads foreign-currency ledgers from files whose name contains 外币核算明细账. A sheet is tied to an
    ''' account by the first token of its name after splitting on apostrophes and spaces, so '1002
    ''' 银行存款$' maps to 1002. A token that matches no account gives no data, because
    ''' AddReadForeigncurrencyRow returns at once for it. The required headers are 日期, 凭证字号, 摘要, 币别,
    ''' 借方金额 and 贷方金额.
    ''' </summary>
    Private Sub ReadForeigncurrency()
        Dim ExistsNames As New List(Of String)
        Dim Dict As New Dictionary(Of String, Integer)
        Dim chDataEngine As Core.DataProvider
        Dim slist() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For iData = 0 To slist.Length - 1
            Dim FileName As String
            FileName = IO.Path.GetFileNameWithoutExtension(slist(iData))
            If FileName.IndexOf("外币核算明细账") = -1 Then Continue For
            chDataEngine = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, slist(iData))
            Dim sTableList As DataTable = Core.SQLOperator.GetTables(chDataEngine, "")
            If Core.Common.CheckEmpty(sTableList) Then Continue For
            Dim ssTable As String
            For iTable As Integer = 0 To sTableList.Rows.Count - 1
                ssTable = CStr(sTableList.Rows(iTable)("TABLE_NAME"))
                Dim outacct As Account = GetOutAccount(ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim())
                If Core.Common.CheckEmpty(outacct) Then Continue For
                chDataEngine.CommandText = "select * from [" & ssTable & "]"
                Dim dtTemp As DataTable = chDataEngine.GetDataTable()
                If Core.Common.CheckEmpty(dtTemp) Then Continue For
                ' The key holds company, year and account code, so a later sheet of an account
                ' already read, in this file or the next, is skipped.
                If ExistsNames.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim()) Then Continue For
                ExistsNames.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim())
                Dict = New Dictionary(Of String, Integer)
                Dict.Add("RQ", -1)
                Dict.Add("PZZH", -1)
                Dict.Add("ZY", -1)
                Dict.Add("BB", -1)
                Dict.Add("JFJE", -1)
                Dict.Add("DFJE", -1)
                For iczd As Integer = 0 To dtTemp.Rows.Count - 1
                    Dim StrColumnName As String
                    If iczd > 10 Then Exit For '表头项目都在10行内
                    If Not Dict("DFJE") = -1 Then Exit For
                    For iColumn = 0 To dtTemp.Columns.Count - 1
                        StrColumnName = Core.Common.FormatValue(dtTemp.Rows(iczd)(iColumn), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim()

                        If StrColumnName = "日期" And Dict("RQ") = -1 Then Dict("RQ") = iColumn
                        If StrColumnName = "凭证字号" And Dict("PZZH") = -1 Then Dict("PZZH") = iColumn
                        If StrColumnName = "摘要" And Dict("ZY") = -1 Then Dict("ZY") = iColumn
                        If StrColumnName = "币别" And Dict("BB") = -1 Then Dict("BB") = iColumn
                        If StrColumnName = "借方金额" And Dict("JFJE") = -1 Then Dict("JFJE") = iColumn
                        If StrColumnName = "贷方金额" And Dict("DFJE") = -1 Then Dict("DFJE") = iColumn
                    Next
                Next
                ' Unlike in ReadAccount, a missing header ends the whole method, so no later sheet
                ' or file is read for this set.
                If Dict("RQ") = -1 Then Exit Sub
                If Dict("PZZH") = -1 Then Exit Sub
                If Dict("BB") = -1 Then Exit Sub
                If Dict("JFJE") = -1 Then Exit Sub
                If Dict("DFJE") = -1 Then Exit Sub
                If Dict("ZY") = -1 Then Exit Sub
                AddReadForeigncurrencyRow(Dict, dtTemp, ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim())
            Next

        Next
    End Sub
    ''' <summary>
    ''' Copies one account's foreign-currency ledger into the vouchers and the account's balance. A
    ''' voucher row, one whose 凭证字号 contains -, sets currency, rate and foreign amount on the first
    ''' VchList entry with the same date text, voucher number and account. A summary row has no
    ''' voucher number and a date containing the set's year; these rows give the opening, period and
    ''' year totals.
    ''' </summary>
    Private Sub AddReadForeigncurrencyRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dt As DataTable, ByVal code As String)
        Dim sDate As String = ""
        Dim sPZ As String = ""
        Dim bal As Balance = New Balance()
        Dim vch3 As Vch = New Vch()
        Dim vchItems As List(Of Vch) = New List(Of Vch)
        Dim ip As Integer
        Dim iBal As Integer
        Dim outAcct As Account = GetOutAccount(code)
        If outAcct.AcctCode = "" Then Exit Sub
        Dim dqc As Double = 0
        Dim Cqc As Double = 0
        Dim dBQBQL As Double = 0
        Dim Cjq As Double = 0
        Dim dBNLL As Double = 0
        Dim cBNLL As Double = 0

        For iBalRow As Integer = 2 To dt.Rows.Count - 1
            ' Reading starts at row 2. Rows without a summary or date, and a repeated header row,
            ' are ignored.
            If Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("ZY")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" OrElse Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("RQ")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Then Continue For
            If Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1) = "凭证字号" Then Continue For
            sDate = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("RQ")), Core.Enums.iDataFormat.iString, Nothing, -1)
            ' For 凭证字号 记-12 the number is 12, the same text AddVchRow stored as VchNO. The date
            ' must also match VchDate as text, so both sheets must format dates the same way.
            If (Not Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "") And Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Contains("-") Then
                sPZ = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Split(New Char() {CType("-", Char)})(1).Trim()
                vchItems = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
                vch3 = New Vch()
                ' Vch is a structure, so vch3 is a copy, and the changes reach the list only
                ' through the assignment back to vchItems(ip). When no entry matches, vch3 stays a
                ' new Vch whose AcctCode is Nothing and the row is skipped.
                For ip = 0 To vchItems.Count - 1
                    If vchItems(ip).VchDate = sDate And vchItems(ip).VchNO = sPZ And vchItems(ip).AcctCode = code Then
                        vch3 = vchItems(ip)
                        Exit For
                    End If
                Next
                If Not vch3.AcctCode = code Then Continue For
                ' The foreign amount is the debit amount when it is non-zero, else the credit
                ' amount, so the line's side is not recorded here.
                vch3.ForAmount = IIf(Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1) <> 0, Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1), Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1))
                If Not Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("BB")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Contains("/") Then Continue For
                ' 币别 is expected as code/rate, so USD/6.9 gives ForCode USD and Exchange 6.9; a
                ' value without / skips the row.
                vch3.ForCode = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("BB")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Split(New Char() {CType("/", Char)})(0)
                vch3.Exchange = Core.Common.FormatValue(Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("BB")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Split(New Char() {CType("/", Char)})(1), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                vchItems(ip) = vch3
                CurrentRowItem.ExpPara(VchList) = vchItems
            End If
            ' 期初余额, 本期合计 and 本年累计 are summary lines. If one appears more than once, the last one
            ' read wins.
            If Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" And Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("RQ")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Contains(CurrentRowItem.Year.ToString()) Then
                Dim str As String = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("ZY")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim()
                If str = "期初余额" Then
                    dqc = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                    Cqc = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                ElseIf str = "本期合计" Then
                    dBQBQL = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                    Cjq = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                ElseIf str = "本年累计" Then
                    dBNLL = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                    cBNLL = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DFJE")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                End If
            End If
        Next
        Dim balItems As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        ' Only the first balance with this account code receives the data, so when the balance
        ' sheet splits an account by project, the other rows keep zero foreign values. Balance is
        ' a structure, so the copy is written back by index.
        For iBal = 0 To balItems.Count - 1
            If balItems(iBal).AcctCode = code Then
                bal = balItems(iBal)
                Exit For
            End If
        Next
        If Not bal.AcctCode = "" Then
            bal.B_WB_D = dqc
            bal.B_WB_C = Cqc
            bal.FX_Acct_WBBZ = outAcct.wb
            bal.FX_Acct_SFQMTH = 1
            ' Foreign year-to-date amounts before the period work like the local ones: a 本年累计
            ' debit of 800 less a 本期合计 debit of 200 gives 600.
            bal.FX_BAL_WBLJJF = dBNLL - dBQBQL
            bal.FX_BAL_WBLJDF = cBNLL - Cjq
            balItems(iBal) = bal
            CurrentRowItem.ExpPara(BalList) = balItems
        End If
    End Sub
    ''' <summary>
    ''' Reads quantity-and-amount ledgers from files whose name contains 数量金额明细账, mapping sheets to
    ''' accounts the same way ReadForeigncurrency does. The required headers are 日期, 凭证字号, 摘要, 借方
    ''' and 贷方, and as there, a missing header ends the whole method.
    ''' </summary>
    Private Sub ReadQtyBall()
        Dim ExistsNames As New List(Of String)
        Dim Dict As New Dictionary(Of String, Integer)
        Dim chDataEngine As Core.DataProvider
        Dim slist() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For iData = 0 To slist.Length - 1
            Dim FileName As String
            FileName = IO.Path.GetFileNameWithoutExtension(slist(iData))
            If FileName.IndexOf("数量金额明细账") = -1 Then Continue For
            chDataEngine = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, slist(iData))
            Dim sTableList As DataTable = Core.SQLOperator.GetTables(chDataEngine, "")
            If Core.Common.CheckEmpty(sTableList) Then Continue For
            Dim ssTable As String
            For iTable As Integer = 0 To sTableList.Rows.Count - 1
                ssTable = CStr(sTableList.Rows(iTable)("TABLE_NAME"))
                Dim outacct As Account = GetOutAccount(ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim())
                If Core.Common.CheckEmpty(outacct) Then Continue For
                chDataEngine.CommandText = "select * from [" & ssTable & "]"
                Dim dtTemp As DataTable = chDataEngine.GetDataTable()
                If Core.Common.CheckEmpty(dtTemp) Then Continue For
                ' As in ReadForeigncurrency, the key includes the account code, so only the first
                ' sheet of each account that gets this far is read.
                If ExistsNames.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim()) Then Continue For
                ExistsNames.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim())
                Dict = New Dictionary(Of String, Integer)
                Dict.Add("RQ", -1)
                Dict.Add("PZZH", -1)
                Dict.Add("ZY", -1)
                Dict.Add("JF", -1)
                Dict.Add("DF", -1)
                For iczd As Integer = 0 To dtTemp.Rows.Count - 1
                    Dim StrColumnName As String
                    If iczd > 10 Then Exit For '表头项目都在10行内
                    If Not Dict("DF") = -1 Then Exit For
                    For iColumn = 0 To dtTemp.Columns.Count - 1
                        StrColumnName = Core.Common.FormatValue(dtTemp.Rows(iczd)(iColumn), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim()
                        If StrColumnName = "日期" And Dict("RQ") = -1 Then Dict("RQ") = iColumn
                        If StrColumnName = "凭证字号" And Dict("PZZH") = -1 Then Dict("PZZH") = iColumn
                        If StrColumnName = "摘要" And Dict("ZY") = -1 Then Dict("ZY") = iColumn
                        If StrColumnName = "借方" And Dict("JF") = -1 Then Dict("JF") = iColumn
                        If StrColumnName = "贷方" And Dict("DF") = -1 Then Dict("DF") = iColumn
                    Next
                Next
                If Dict("RQ") = -1 Then Exit Sub
                If Dict("PZZH") = -1 Then Exit Sub
                If Dict("JF") = -1 Then Exit Sub
                If Dict("DF") = -1 Then Exit Sub
                If Dict("ZY") = -1 Then Exit Sub
                AddReadQtyBallRow(Dict, dtTemp, ssTable.Split(New String() {"'", " "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim())
            Next

        Next
    End Sub
    ''' <summary>
    ''' Walks the rows as AddReadForeigncurrencyRow does but fills quantities. Each 借方 or 贷方 header
    ''' covers a quantity column at its index and a price column right after it. A voucher row takes
    ''' Num from the debit quantity when it is non-zero, else from the credit quantity. Price comes
    ''' from the next columns in the same way, and the unit comes from the account.
    ''' </summary>
    Private Sub AddReadQtyBallRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dt As DataTable, ByVal code As String)
        Dim sDate As String = ""
        Dim sPZ As String = ""
        Dim bal As Balance = New Balance()
        Dim vch3 As Vch = New Vch()
        Dim vchItems As List(Of Vch) = New List(Of Vch)
        Dim ip As Integer
        Dim iBal As Integer
        Dim outAcct As Account = GetOutAccount(code)
        ' An unknown account code leaves the vouchers and balances unchanged.
        If outAcct.AcctCode = "" Then Exit Sub
        Dim dqc As Double = 0
        Dim Cqc As Double = 0
        Dim dBQBQL As Double = 0
        Dim Cjq As Double = 0
        Dim dBNLL As Double = 0
        Dim cBNLL As Double = 0

        For iBalRow As Integer = 2 To dt.Rows.Count - 1
            If Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("ZY")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" OrElse Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("RQ")), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Then Continue For
            If Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1) = "凭证字号" Then Continue For
            sDate = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("RQ")), Core.Enums.iDataFormat.iString, Nothing, -1)
            If (Not Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "") And Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Contains("-") Then
                sPZ = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Split(New Char() {CType("-", Char)})(1).Trim()
                vchItems = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
                vch3 = New Vch()
                For ip = 0 To vchItems.Count - 1
                    If vchItems(ip).VchDate = sDate And vchItems(ip).VchNO = sPZ And vchItems(ip).AcctCode = code Then
                        vch3 = vchItems(ip)
                        Exit For
                    End If
                Next
                If Not vch3.AcctCode = code Then Continue For
                vch3.Unit = outAcct.sldw
                vch3.Num = IIf(Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1) <> 0, Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1), Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1))
                vch3.Price = IIf(Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JF") + 1), Core.Enums.iDataFormat.iDecimal, Nothing, -1) <> 0, Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JF") + 1), Core.Enums.iDataFormat.iDecimal, Nothing, -1), Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DF") + 1), Core.Enums.iDataFormat.iDecimal, Nothing, -1))
                vchItems(ip) = vch3
                CurrentRowItem.ExpPara(VchList) = vchItems
            End If
            If Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("PZZH")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" And Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("RQ")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Contains(CurrentRowItem.Year.ToString()) Then
                Dim str As String = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("ZY")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim()
                If str = "期初余额" Then
                    dqc = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                    Cqc = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                ElseIf str = "本期合计" Then
                    dBQBQL = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                    Cjq = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                ElseIf str = "本年累计" Then
                    dBNLL = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("JF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                    cBNLL = Core.Common.FormatValue(dt.Rows(iBalRow)(dictIndex("DF")), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
                End If
            End If
        Next
        Dim balItems As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For iBal = 0 To balItems.Count - 1
            If balItems(iBal).AcctCode = code Then
                bal = balItems(iBal)
                Exit For
            End If
        Next
        If Not bal.AcctCode = "" Then
            ' The opening quantity is the 期初余额 debit quantity minus its credit quantity, so 120
            ' and 20 give 100. The quantities before the period are the year totals less the
            ' period totals.
            bal.B_Num = dqc - Cqc
            bal.FX_Acct_SLHSDW = outAcct.sldw
            bal.FX_Acct_SFSLHS = 1
            bal.FX_BAL_SLLJJF = dBNLL - dBQBQL
            bal.FX_BAL_SLLJDF = cBNLL - Cjq
            balItems(iBal) = bal
            CurrentRowItem.ExpPara(BalList) = balItems
        End If
    End Sub
    ''' <summary>
    ''' Reads voucher lists from files whose full path matches *凭证列表*, and from sheets whose names
    ''' match it too. All nine headers must appear in rows 0 to 10, or the sheet is skipped; the
    ''' scan ends after the row holding 附件. A row starts a voucher only when its summary, date,
    ''' voucher number and account are all filled. Continuation lines fail that test here and are
    ''' read by AddVchRow.
    ''' </summary>
    Private Sub ReadVch()
        Dim chdata As Core.DataProvider
        Dim exiestnames As New List(Of String)
        Dim dict As New Dictionary(Of String, Integer)
        Dim ColumnName As String
        Dim slist() As String = Strings.Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        For iItmes = 0 To slist.Length - 1
            If Not slist(iItmes) Like "*凭证列表*" Then Continue For
            chdata = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, slist(iItmes))

            Dim table As DataTable = Core.SQLOperator.GetTables(chdata, "")
            If Core.Common.CheckEmpty(table) Then Continue For

            For n As Integer = 0 To table.Rows.Count - 1
                Dim s As String = CStr(table.Rows(n)("TABLE_NAME"))
                If Not s Like "*凭证列表*" Then Continue For
                chdata.CommandText = "select * from [" & s & "]"
                Dim dtTemp As DataTable = chdata.GetDataTable()
                If Core.Common.CheckEmpty(dtTemp) OrElse dtTemp.Rows.Count < 3 Then Continue For
                dict = New Dictionary(Of String, Integer)
                dict.Add("rq", -1)
                dict.Add("pzzh", -1)
                dict.Add("zy", -1)
                dict.Add("km", -1)
                dict.Add("jfje", -1)
                dict.Add("dfje", -1)
                dict.Add("zdr", -1)
                dict.Add("shr", -1)
                dict.Add("fj", -1)
                For iczd As Integer = 0 To dtTemp.Rows.Count - 1
                    If iczd > 10 Then Exit For '表头项目都在10行内
                    If Not dict("fj") = -1 Then Exit For
                    For iColumn = 0 To dtTemp.Columns.Count - 1
                        ColumnName = Core.Common.FormatValue(dtTemp.Rows(iczd)(iColumn), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim()
                        If ColumnName.Trim() = "摘要" And dict("zy") = -1 Then dict("zy") = iColumn
                        If ColumnName.Trim() = "科目" And dict("km") = -1 Then dict("km") = iColumn
                        If ColumnName.Trim() = "借方金额" And dict("jfje") = -1 Then dict("jfje") = iColumn
                        If ColumnName.Trim() = "货方金额" And dict("dfje") = -1 Then dict("dfje") = iColumn
                        If ColumnName.Trim() = "日期" And dict("rq") = -1 Then dict("rq") = iColumn
                        If ColumnName.Trim() = "凭证字号" And dict("pzzh") = -1 Then dict("pzzh") = iColumn
                        If ColumnName.Trim() = "制单人" And dict("zdr") = -1 Then dict("zdr") = iColumn
                        If ColumnName.Trim() = "审核人" And dict("shr") = -1 Then dict("shr") = iColumn
                        If ColumnName.Trim() = "附件" And dict("fj") = -1 Then dict("fj") = iColumn
                    Next
                Next
                If dict("zy") = -1 Then Continue For
                If dict("km") = -1 Then Continue For
                If dict("jfje") = -1 Then Continue For
                If dict("dfje") = -1 Then Continue For
                If dict("rq") = -1 Then Continue For
                If dict("pzzh") = -1 Then Continue For
                If dict("zdr") = -1 Then Continue For
                If dict("shr") = -1 Then Continue For
                If dict("fj") = -1 Then Continue For

                exiestnames.Add(s)
                For iczd As Integer = 1 To dtTemp.Rows.Count - 1
                    If Core.Common.FormatValue(dtTemp.Rows(iczd)(dict("zy")).ToString().Trim(), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Or Core.Common.FormatValue(dtTemp.Rows(iczd)(dict("rq")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" Or Core.Common.FormatValue(dtTemp.Rows(iczd)(dict("pzzh")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" Or Core.Common.FormatValue(dtTemp.Rows(iczd)(dict("km")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" Then
                    Else
                        AddVchRow(iczd, dict, dtTemp)
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds every line of one voucher, starting at the given row. The first row's date, number,
    ''' attachment count and people apply to all lines, while summary, account and amounts come from
    ''' each line. Vch is a structure, so each Add stores a separate copy even though vchItem is
    ''' reused.
    ''' </summary>
    Private Sub AddVchRow(ByVal iIndex As Integer, ByVal dictIndex As Dictionary(Of String, Integer), ByVal dtTemp As DataTable)
        Dim vchItem As Vch = New Vch()
        ' This repeats ReadVch's test but exits only when date and number are both empty; ReadVch
        ' has already required both to be filled.
        If Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("zy")).ToString().Trim(), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Or (Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("rq")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" And Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("pzzh")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "") Or Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("km")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" Then Exit Sub
        vchItem.VchDate = Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("rq")), Core.Enums.iDataFormat.iString, Nothing, -1)
        vchItem.AttachCount = Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("fj")), Core.Enums.iDataFormat.iInteger, Nothing, -1)
        ' The voucher number is the text after the first -, so 记-12 gives 12; the 凭证字号 must
        ' therefore contain -.
        vchItem.VchNO = Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("pzzh")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Split(New Char() {CType("-", Char)})(1).Trim()
        vchItem.Person1 = Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("zdr")), Core.Enums.iDataFormat.iString, Nothing, -1)
        vchItem.Person2 = Core.Common.FormatValue(dtTemp.Rows(iIndex)(dictIndex("shr")), Core.Enums.iDataFormat.iString, Nothing, -1)
        ' The month is characters 5 and 6 of the date text, so 2019-03-15 gives 3. Starting from
        ' the 1 set in CustomizeDataRow, AcctInfo_CurrentMonth ends as the largest month among all
        ' vouchers.
        Dim imonth As Integer = Core.Common.FormatValue(vchItem.VchDate.Substring(5, 2), Core.Enums.iDataFormat.iInteger, Nothing, -1)
        CurrentRowItem.AcctInfo_CurrentMonth = IIf(imonth > CurrentRowItem.AcctInfo_CurrentMonth, imonth, CurrentRowItem.AcctInfo_CurrentMonth)
        Dim iChild As Integer = iIndex
        Do While True
            Dim dicFZHS As New Dictionary(Of String, String())
            vchItem.Summary = Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("zy")).ToString().Trim(), Core.Enums.iDataFormat.iString, Nothing, -1)
            vchItem.AcctCode = Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("km")).ToString().Trim(), Core.Enums.iDataFormat.iString, Nothing, -1)
            ' AcctName first takes the summary text and is overwritten with the account's name
            ' once the account is found.
            vchItem.AcctName = Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("zy")).ToString().Trim(), Core.Enums.iDataFormat.iString, Nothing, -1)
            vchItem.Debit = Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("jfje")).ToString().Trim(), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
            vchItem.Credit = Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("dfje")).ToString().Trim(), Core.Enums.iDataFormat.iDecimal, Nothing, -1)
            vchItem.Num = 0
            vchItem.Unit = ""
            vchItem.Price = 0
            vchItem.ForAmount = 0
            vchItem.ForCode = ""
            vchItem.Exchange = 0
            vchItem.ProjTypeCode1 = ""
            vchItem.ProjName1 = ""
            vchItem.ProjCode1 = ""
            vchItem.ProjTypeCode2 = ""
            vchItem.ProjName2 = ""
            vchItem.ProjCode2 = ""
            vchItem.ProjTypeCode3 = ""
            vchItem.ProjName3 = ""
            vchItem.ProjCode3 = ""
            vchItem.ProjTypeCode4 = ""
            vchItem.ProjName4 = ""
            vchItem.ProjCode4 = ""
            vchItem.ProjTypeCode5 = ""
            vchItem.ProjName5 = ""
            vchItem.ProjCode5 = ""
            vchItem.ProjTypeCode6 = ""
            vchItem.ProjName6 = ""
            vchItem.ProjCode6 = ""
            ' The 科目 cell must hold at least two space-separated parts: the account code, then the
            ' account text with project parts joined by _. For 1122 应收账款_C01华东_D01销售部, the account
            ' is 1122 and the parts are 应收账款, C01华东 and D01销售部.
            Dim oout As Account = GetOutAccount(vchItem.AcctCode.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim())
            Dim strproj() As String = vchItem.AcctCode.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)(1).Trim().Split(New Char() {CType("_", Char)})
            If oout.AcctCode Is Nothing Then
                Throw New Exception("选择文件中发现" & vchItem.AcctCode.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim() & "丢失或科目表格式有误！")
            End If
            ' The last listcode1.Count parts are paired in order with listcode1, so the projects
            ' must come at the end of the cell in the fixed order 客户, 部门, 存货, 项目, 供应商, 职员. With
            ' the types 客户 and 部门, C01华东 goes to 客户 and D01销售部 goes to 部门.
            If oout.listcode1.Count > 0 Then
                Dim ii As Integer = 0
                For m = strproj.Length - oout.listcode1.Count To strproj.Length - 1

                    ' IncludeChinese gives the 1-based position of the first character in its
                    ' tested range; the code is the text before it and the name is the rest. If
                    ' that character is the fourth, the code is C01. A part with no such character
                    ' leaves its type out, but ii still advances, so the later parts keep their
                    ' pairing.
                    If Not Me.IncludeChinese(strproj(m)) = -1 Then
                        Dim sss As String() = {strproj(m).Trim().Substring(0, Me.IncludeChinese(strproj(m)) - 1), strproj(m).Replace(strproj(m).Trim().Substring(0, Me.IncludeChinese(strproj(m)) - 1), "").Trim()}

                        dicFZHS.Add(oout.listcode1(ii), sss)
                    End If
                    ii = ii + 1
                Next
            End If
            For Each innerc As String In dicFZHS.Keys
                ' The slot follows the type's position in the account's 辅助核算 text, not its
                ' listcode1 order, and positions above 5 fill no slot.
                Select Case oout.diclb(innerc)

                    Case 0
                        vchItem.ProjTypeCode1 = innerc
                        vchItem.ProjName1 = dicFZHS(innerc)(1)
                        vchItem.ProjCode1 = dicFZHS(innerc)(0)
                    Case 1
                        vchItem.ProjTypeCode2 = innerc
                        vchItem.ProjName2 = dicFZHS(innerc)(1)
                        vchItem.ProjCode2 = dicFZHS(innerc)(0)
                    Case 2
                        vchItem.ProjTypeCode3 = innerc
                        vchItem.ProjName3 = dicFZHS(innerc)(1)
                        vchItem.ProjCode3 = dicFZHS(innerc)(0)
                    Case 3
                        vchItem.ProjTypeCode4 = innerc
                        vchItem.ProjName4 = dicFZHS(innerc)(1)
                        vchItem.ProjCode4 = dicFZHS(innerc)(0)
                    Case 4
                        vchItem.ProjTypeCode5 = innerc
                        vchItem.ProjName5 = dicFZHS(innerc)(1)
                        vchItem.ProjCode5 = dicFZHS(innerc)(0)
                    Case 5
                        vchItem.ProjTypeCode6 = innerc
                        vchItem.ProjName6 = dicFZHS(innerc)(1)
                        vchItem.ProjCode6 = dicFZHS(innerc)(0)
                End Select
            Next
            ' The account code and name are replaced by the chart's values, so the voucher keeps
            ' only the code before the space.
            vchItem.AcctCode = oout.AcctCode
            vchItem.AcctName = oout.AcctName
            vchItem.Unit = oout.sldw
            ' An account missing from the balance sheet gets one balance row here. The row is
            ' marked as coming from vouchers, has period 0 and zero opening and closing amounts,
            ' and carries this line's debit, credit and projects. Later lines for the same account
            ' add nothing, because its code is now in TotalAccountCode.
            If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(vchItem.AcctCode) Then

                Dim bal As Balance = New Balance(AcctFrom.iVch)
                bal.IntPeriod = 0
                bal.AcctCode = vchItem.AcctCode
                bal.AcctName = vchItem.AcctName
                bal.B_D = 0
                bal.B_C = 0
                bal.D = vchItem.Debit
                bal.C = vchItem.Credit
                bal.E_D = 0
                bal.E_C = 0
                bal.ProjTypeCode1 = vchItem.ProjTypeCode1
                bal.ProjCode1 = vchItem.ProjCode1
                bal.ProjName1 = vchItem.ProjName1
                bal.ProjTypeCode2 = vchItem.ProjTypeCode2
                bal.ProjCode2 = vchItem.ProjCode2
                bal.ProjName2 = vchItem.ProjName2
                bal.ProjTypeCode3 = vchItem.ProjTypeCode3
                bal.ProjCode3 = vchItem.ProjCode3
                bal.ProjName3 = vchItem.ProjName3
                bal.ProjTypeCode4 = vchItem.ProjTypeCode4
                bal.ProjCode4 = vchItem.ProjCode4
                bal.ProjName4 = vchItem.ProjName4
                bal.ProjTypeCode5 = vchItem.ProjTypeCode5
                bal.ProjCode5 = vchItem.ProjCode5
                bal.ProjName5 = vchItem.ProjName5
                bal.ProjTypeCode6 = vchItem.ProjTypeCode6
                bal.ProjCode6 = vchItem.ProjCode6
                bal.ProjName6 = vchItem.ProjName6
                If Not vchItem.Unit = "" Then
                    bal.FX_Acct_SFSLHS = 1
                    bal.FX_Acct_SLHSDW = vchItem.Unit
                End If
                CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bal)
                CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bal.AcctCode)
            End If

            CType(CurrentRowItem.ExpPara(VchList), List(Of Vch)).Add(vchItem)
            iChild = iChild + 1
            If iChild > dtTemp.Rows.Count() - 1 Then Exit Sub
            ' A row continues the voucher only if its summary and account are filled and its date
            ' and voucher number are both empty. A filled date or number starts a new voucher,
            ' which ReadVch passes in separately.
            If Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("zy")).ToString().Trim(), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Or (Not Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("rq")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "") Or (Not Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("pzzh")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "") Or Core.Common.FormatValue(dtTemp.Rows(iChild)(dictIndex("km")), Core.Enums.iDataFormat.iString, Nothing, -1).ToString().Trim() = "" Then Exit Sub
        Loop
    End Sub
    ''' <summary>
    ''' Returns the 1-based position of the first character whose AscW value lies strictly between
    ''' 19967 and 40870, or between -40870 and -19967. It returns -1 when no character does,
    ''' including for an empty string.
    ''' </summary>
    Public Function IncludeChinese(ByVal s As String) As Integer 'StrPoint是汉字起始位,recount是汉字的字数
        Dim k As Char
        Dim StrPoint As Integer = -1
        Dim recount As Long = 0
        For i As Integer = 1 To Len(s) Step 1
            k = CChar(Mid(s, i, 1))
            If (AscW(k) > -40870 And AscW(k) < -19967) Or (AscW(k) < 40870 And AscW(k) > 19967) Then
                recount = recount + 1
                StrPoint = i
                Exit For
            End If
        Next
        Return StrPoint
    End Function

    ''' <summary>
    ''' Searches the current set's AccountList in order for an exact code match and returns the
    ''' first hit. Account is a structure, so a miss returns its default value, with every string
    ''' and list Nothing. Callers detect a miss with AcctCode = "", which Visual Basic treats as
    ''' true for Nothing, or with Is Nothing.
    ''' </summary>
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account
        Dim l As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For i As Integer = 0 To l.Count - 1
            If l(i).AcctCode = sAcctCode Then GetOutAccount = l(i) : Exit Function
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Both the definition data and the period SQL come from the base class; this class only passes
    ''' them to TranData.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(MyBase.GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Return Me.CurrentTransfer.TranData(MyBase.GetPeriodSQL())
    End Function

    ''' <summary>
    ''' Writes every project in dichs as a level-1 detail item with no parent, one row per type and
    ''' code pair. The table is saved as XML with its schema to a temporary file, and that file's
    ''' path goes to TranData.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sFile As String = ""
        Dim dt As New DataTable("Project")
        dt.Columns.Add("ProjTypeCode", GetType(String))
        dt.Columns.Add("ProjCode", GetType(String))
        dt.Columns.Add("ProjName", GetType(String))
        dt.Columns.Add("ProjParentCode", GetType(String))
        dt.Columns.Add("ProjLevel", GetType(String))
        dt.Columns.Add("ProjIsDetail", GetType(String))
        Dim row As DataRow
        For Each str As String In dichs.Keys
            For Each key As String In dichs(str).Keys
                row = dt.NewRow()
                row("ProjTypeCode") = str
                row("ProjCode") = key
                row("ProjName") = dichs(str)(key)
                row("ProjParentCode") = ""
                row("ProjLevel") = "1"
                row("ProjIsDetail") = "1"
                dt.Rows.Add(row)
            Next
        Next
        ' Path.GetTempFileName creates an empty file with a unique name, and WriteXml then writes
        ' the table and its schema into it. dt.Clear afterwards empties only the rows held in
        ' memory.
        sFile = Path.GetTempFileName()
        dt.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sFile)
        dt.Clear()
        Return True
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sFile As String = ""
        ' Only balance rows feed the project lists. A project seen only in vouchers appears here
        ' only through the balance row AddVchRow created for its account. dichs is an instance
        ' field, so it is emptied first and holds the current account set only. TransferProject
        ' reads it, so this method must run first. The first name seen for a code is kept.
        dichs.Clear()
        Dim listbal = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For L = 0 To listbal.Count - 1
            ' Each of the six slots is handled the same way. A new type is added, with its code if
            ' the code is non-empty. A known type gains the code only if the code is absent, and
            ' empty types are ignored.
            If Not dichs.ContainsKey(listbal(L).ProjTypeCode1) And Not (listbal(L).ProjTypeCode1 = "") Then
                dichs.Add(listbal(L).ProjTypeCode1, New Dictionary(Of String, String))
                If Not listbal(L).ProjCode1 = "" Then
                    dichs(listbal(L).ProjTypeCode1).Add(listbal(L).ProjCode1, listbal(L).ProjName1)
                End If
            ElseIf (listbal(L).ProjTypeCode1 <> "" AndAlso Not dichs(listbal(L).ProjTypeCode1).ContainsKey(listbal(L).ProjCode1)) And Not (listbal(L).ProjCode1 = "") Then
                dichs(listbal(L).ProjTypeCode1).Add(listbal(L).ProjCode1, listbal(L).ProjName1)
            End If
            If Not dichs.ContainsKey(listbal(L).ProjTypeCode2) And Not (listbal(L).ProjTypeCode2 = "") Then
                dichs.Add(listbal(L).ProjTypeCode2, New Dictionary(Of String, String))
                If Not listbal(L).ProjCode2 = "" Then
                    dichs(listbal(L).ProjTypeCode2).Add(listbal(L).ProjCode2, listbal(L).ProjName2)
                End If
            ElseIf (listbal(L).ProjTypeCode2 <> "" AndAlso Not dichs(listbal(L).ProjTypeCode2).ContainsKey(listbal(L).ProjCode2)) And Not (listbal(L).ProjCode2 = "") Then
                dichs(listbal(L).ProjTypeCode2).Add(listbal(L).ProjCode2, listbal(L).ProjName2)
            End If
            If Not dichs.ContainsKey(listbal(L).ProjTypeCode3) And Not (listbal(L).ProjTypeCode3 = "") Then
                dichs.Add(listbal(L).ProjTypeCode3, New Dictionary(Of String, String))
                If Not listbal(L).ProjCode3 = "" Then
                    dichs(listbal(L).ProjTypeCode3).Add(listbal(L).ProjCode3, listbal(L).ProjName3)
                End If
            ElseIf (listbal(L).ProjTypeCode3 <> "" AndAlso Not dichs(listbal(L).ProjTypeCode3).ContainsKey(listbal(L).ProjCode3)) And Not (listbal(L).ProjCode3 = "") Then
                dichs(listbal(L).ProjTypeCode3).Add(listbal(L).ProjCode3, listbal(L).ProjName3)
            End If

            If Not dichs.ContainsKey(listbal(L).ProjTypeCode4) And Not (listbal(L).ProjTypeCode4 = "") Then
                dichs.Add(listbal(L).ProjTypeCode4, New Dictionary(Of String, String))
                If Not listbal(L).ProjCode4 = "" Then
                    dichs(listbal(L).ProjTypeCode4).Add(listbal(L).ProjCode4, listbal(L).ProjName4)
                End If
            ElseIf (listbal(L).ProjTypeCode4 <> "" AndAlso Not dichs(listbal(L).ProjTypeCode4).ContainsKey(listbal(L).ProjCode4)) And Not (listbal(L).ProjCode4 = "") Then
                dichs(listbal(L).ProjTypeCode4).Add(listbal(L).ProjCode4, listbal(L).ProjName4)
            End If

            If Not dichs.ContainsKey(listbal(L).ProjTypeCode5) And Not (listbal(L).ProjTypeCode5 = "") Then
                dichs.Add(listbal(L).ProjTypeCode5, New Dictionary(Of String, String))
                If Not listbal(L).ProjCode5 = "" Then
                    dichs(listbal(L).ProjTypeCode5).Add(listbal(L).ProjCode5, listbal(L).ProjName5)
                End If
            ElseIf (listbal(L).ProjTypeCode5 <> "" AndAlso Not dichs(listbal(L).ProjTypeCode5).ContainsKey(listbal(L).ProjCode5)) And Not (listbal(L).ProjCode5 = "") Then
                dichs(listbal(L).ProjTypeCode5).Add(listbal(L).ProjCode5, listbal(L).ProjName5)
            End If

            If Not dichs.ContainsKey(listbal(L).ProjTypeCode6) And Not (listbal(L).ProjTypeCode6 = "") Then
                dichs.Add(listbal(L).ProjTypeCode6, New Dictionary(Of String, String))
                If Not listbal(L).ProjCode6 = "" Then
                    dichs(listbal(L).ProjTypeCode6).Add(listbal(L).ProjCode6, listbal(L).ProjName6)
                End If
            ElseIf (listbal(L).ProjTypeCode6 <> "" AndAlso Not dichs(listbal(L).ProjTypeCode6).ContainsKey(listbal(L).ProjCode6)) And Not (listbal(L).ProjCode6 = "") Then
                dichs(listbal(L).ProjTypeCode6).Add(listbal(L).ProjCode6, listbal(L).ProjName6)
            End If
        Next
        Dim dt As New DataTable("ProjectType")
        dt.Columns.Add("ProjTypeCode", GetType(String))
        dt.Columns.Add("ProjTypeName", GetType(String))
        Dim row As DataRow
        ' There is no separate type name, so the type code serves as both code and name.
        For Each s As String In dichs.Keys
            row = dt.NewRow()
            row(0) = s
            row(1) = s
            dt.Rows.Add(row)
        Next

        sFile = Path.GetTempFileName()
        dt.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sFile)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Writes the chart as a flat list in which every account is level 1, a detail account, and
    ''' without a parent. The category comes from the sheet the account was read from, and any other
    ''' value throws and stops the transfer. Direction is -1 for 贷 and 1 for any other text,
    ''' including an empty cell.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sFile As String = ""
        Dim dt As New DataTable("Account")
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
        Dim listacct = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        Dim row As DataRow
        For i As Integer = 0 To listacct.Count - 1
            row = dt.NewRow()
            row("AcctCode") = listacct(i).AcctCode
            ' 资产 maps to 1, and so on up to 损益 at 5, with 共同 at 6.
            Select Case listacct(i).AcctLB
                Case "资产" : row("AcctCate") = 1
                Case "负债" : row("AcctCate") = 2
                Case "权益" : row("AcctCate") = 3
                Case "成本" : row("AcctCate") = 4
                Case "损益" : row("AcctCate") = 5
                Case "共同" : row("AcctCate") = 6
                Case Else : Throw New Exception(listacct(i).AcctCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
            End Select
            row("AcctName") = listacct(i).AcctName
            row("AcctDC") = IIf(listacct(i).AcctDC = "贷", "-1", "1")
            ' The project type columns follow listcode, the account's 辅助核算 order, which is also
            ' the order of the project slots in balances and vouchers. Types beyond the sixth are
            ' counted but not written.
            row("AcctProjCount") = listacct(i).listcode.Count
            If (listacct(i).listcode.Count > 0) Then row("AcctProjTypeCode1") = listacct(i).listcode(0)
            If (listacct(i).listcode.Count > 1) Then row("AcctProjTypeCode2") = listacct(i).listcode(1)
            If (listacct(i).listcode.Count > 2) Then row("AcctProjTypeCode3") = listacct(i).listcode(2)
            If (listacct(i).listcode.Count > 3) Then row("AcctProjTypeCode4") = listacct(i).listcode(3)
            If (listacct(i).listcode.Count > 4) Then row("AcctProjTypeCode5") = listacct(i).listcode(4)
            If (listacct(i).listcode.Count > 5) Then row("AcctProjTypeCode6") = listacct(i).listcode(5)

            row("AcctParent") = "" '父节点
            row("AcctLevel") = "1" '级次
            row("AcctIsDetail") = "1" '是否末级
            ' Quantity accounting is on when the 数量 cell held a unit; FX_SFQMTH is written as 0
            ' for every account.
            row("FX_SFSLHS") = IIf(listacct(i).sldw.Trim = "", 0, 1)
            row("FX_SLHSUnit") = listacct(i).sldw.Trim '数量核算单位
            row("FX_SFQMTH") = 0
            row("FX_WBBZ") = listacct(i).wb

            dt.Rows.Add(row)
        Next
        sFile = Path.GetTempFileName()
        dt.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sFile)
        dt.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Returns the prefix one level up, given the code length of each level in ascending order.
    ''' With lengths 4, 6 and 8, the code 112201 gives 1122. An empty code, a code of the first
    ''' length, or a code of an unlisted length gives an empty string.
    ''' </summary>
    Private Function GetParentCode(ByVal lenList As System.Collections.Generic.List(Of Integer), ByVal sAcctCode As String) As String
        Dim strparent = ""
        If sAcctCode = "" Then Return strparent
        If lenList Is Nothing OrElse lenList.Count < 1 Then GoTo TransLength
        For iLen As Integer = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(iLen) Then
                strparent = sAcctCode.Substring(0, lenList(iLen - 1))
                Exit For
            End If
        Next
TransLength:        Return strparent
    End Function
    ''' <summary>
    ''' Writes one row per balance with signed opening amounts, and throws if the account is not in
    ''' the chart. The opening balance is positive on the account's normal side. For a 借 account it
    ''' is B_D, or -B_C when B_C is non-zero; for other accounts it is B_C, or -B_D. When both sides
    ''' are non-zero, only the credit side is used.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sFile As String = ""
        Dim dt As New DataTable("Balance")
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
        Dim listbal = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        Dim row As DataRow
        Dim outacct As Account
        For i As Integer = 0 To listbal.Count - 1
            row = dt.NewRow()
            row("AcctCode") = listbal(i).AcctCode
            row("ProjCode1") = listbal(i).ProjCode1
            row("ProjCode2") = listbal(i).ProjCode2
            row("ProjCode3") = listbal(i).ProjCode3
            row("ProjCode4") = listbal(i).ProjCode4
            row("ProjCode5") = listbal(i).ProjCode5
            row("ProjCode6") = listbal(i).ProjCode6
            outacct = Me.GetOutAccount(listbal(i).AcctCode)
            If outacct.AcctCode = "" Then Throw New Exception("在科目表中未找到科目[" & listbal(i).AcctCode & "],无法初始化科目方向！")
            ' A 借 account with 300 in B_C gives -300, and a 贷 account with 50 in B_D gives -50.
            If Not listbal(i).B_C = 0 Then
                If (outacct.AcctDC = "借") Then
                    row("BegBal") = listbal(i).B_C * -1
                Else
                    row("BegBal") = listbal(i).B_C
                End If
            Else
                If (outacct.AcctDC = "借") Then
                    row("BegBal") = listbal(i).B_D
                Else
                    row("BegBal") = listbal(i).B_D * -1
                End If
            End If

            ' Accounts without quantity or foreign details keep the zeros and blanks AddBalRow
            ' set, so these columns are 0 or empty for them.
            row("BegQty") = listbal(i).B_Num
            row("FX_CurNO") = listbal(i).FX_Acct_WBBZ
            row("FX_CurName") = listbal(i).FX_Acct_WBBZ
            ' The foreign opening amount follows the same sign rule as BegBal, and the currency
            ' code also serves as the currency name.
            If Not listbal(i).B_WB_C = 0 Then
                If (outacct.AcctDC = "借") Then
                    row("FX_BAmount_s") = listbal(i).B_WB_C * -1
                Else
                    row("FX_BAmount_s") = listbal(i).B_WB_C
                End If
            Else
                If (outacct.AcctDC = "借") Then
                    row("FX_BAmount_s") = listbal(i).B_WB_D
                Else
                    row("FX_BAmount_s") = listbal(i).B_WB_D * -1
                End If
            End If
            row("FX_LJ_JF") = listbal(i).FX_BAL_LJJF
            row("FX_LJ_DF") = listbal(i).FX_BAL_LJDF
            row("FX_LJ_JF_WB") = listbal(i).FX_BAL_WBLJJF
            row("FX_LJ_DF_WB") = listbal(i).FX_BAL_WBLJDF
            row("FX_LJ_JF_SL") = listbal(i).FX_BAL_SLLJJF
            row("FX_LJ_DF_SL") = listbal(i).FX_BAL_SLLJDF

            dt.Rows.Add(row)
        Next
        sFile = Path.GetTempFileName()
        dt.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sFile)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Passes an empty path to TranData and returns its result; the inventory, wage and fixed-asset
    ''' category methods below do the same.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sFile As String = ""

        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    ''' <summary>
    ''' Writes one row per voucher line. The period is characters 5 and 6 of the date text, so
    ''' 2019-03-15 gives 03; the voucher group is left empty and the number goes to GroupNum. The
    ''' quantity goes to the debit side when the credit amount is 0, else to the credit side. For
    ''' example, Credit 0 and Num 5 give DebitQty 5 and CreditQty 0.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sFile As String = ""
        Dim dt As New DataTable("Voucher")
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

        Dim listvch = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
        Dim row As DataRow
        For i As Integer = 0 To listvch.Count - 1
            row = dt.NewRow()
            row("Flag") = ""
            row("MakeDate") = listvch(i).VchDate
            row("IntPeriod") = listvch(i).VchDate.Substring(5, 2)
            row("VchGroup") = ""
            row("GroupNum") = listvch(i).VchNO
            row("AttachmentCount") = listvch(i).AttachCount
            row("AcctCode") = listvch(i).AcctCode
            row("Summary") = listvch(i).Summary
            row("DebitBal") = listvch(i).Debit
            row("CreditBal") = listvch(i).Credit
            row("DebitQty") = IIf(listvch(i).Credit = 0, listvch(i).Num, 0)
            row("CreditQty") = IIf(listvch(i).Credit = 0, 0, listvch(i).Num)
            row("MakeUser") = listvch(i).Person1
            row("ProjCode1") = listvch(i).ProjCode1
            row("ProjCode2") = listvch(i).ProjCode2
            row("ProjCode3") = listvch(i).ProjCode3
            row("ProjCode4") = listvch(i).ProjCode4
            row("ProjCode5") = listvch(i).ProjCode5
            row("ProjCode6") = listvch(i).ProjCode6
            row("FX_CurNO") = listvch(i).ForCode
            row("FX_CurName") = listvch(i).ForCode
            row("FX_Price") = listvch(i).Price
            row("FX_Rate") = listvch(i).Exchange
            row("FX_UnitID") = listvch(i).Unit
            row("FX_Amount_s") = listvch(i).ForAmount
            dt.Rows.Add(row)
        Next

        sFile = Path.GetTempFileName()
        dt.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sFile)
        dt.Clear()
        Return True
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sFile As String = ""
        sFile = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sFile As String = ""
        Return Me.CurrentTransfer.TranData(sFile)
    End Function

    ''' <summary>
    ''' Writes one card per FA entry, using FACode as both card number and code; FX_WUseMonths
    ''' receives FADeprMethod as it stands. Both account fields keep only their first
    ''' space-separated part, so 1602 累计折旧 gives 1602.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sFile As String = ""
        Dim dt As New DataTable("FACard")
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

        Dim listfa = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        Dim row As DataRow
        For i As Integer = 0 To listfa.Count - 1
            row = dt.NewRow()
            row("FACate") = ""
            row("FACardNO") = listfa(i).FACode
            row("FACode") = listfa(i).FACode
            row("FAName") = listfa(i).FAName
            row("FAModel") = ""
            row("FAUnit") = ""
            row("FAQty") = "0"
            row("FADate") = listfa(i).FADate
            row("FADeprMethod") = listfa(i).FADeprMethod
            row("FAYear") = listfa(i).FAYear
            row("FAOrgValue") = listfa(i).FAOrgValue
            row("FASumDepr") = listfa(i).QMLJZJ
            row("FARate") = listfa(i).FARate
            row("FX_WUseMonths") = listfa(i).FADeprMethod
            row("FX_DeprMonths") = "0"
            row("FX_AssetValue") = listfa(i).JZ
            row("FX_AssetDecPreValueT") = "0"
            If listfa(i).FYKM.IndexOf(" ") > -1 Then
                row("FX_AssetCheckAcct") = Split(listfa(i).FYKM, " ")(0)
            Else
                row("FX_AssetCheckAcct") = listfa(i).FYKM
            End If
            If listfa(i).ZJKM.IndexOf(" ") > -1 Then
                row("FX_DeprSumCheckAcctv") = Split(listfa(i).ZJKM, " ")(0)
            Else
                row("FX_DeprSumCheckAcctv") = listfa(i).ZJKM
            End If
            row("FX_AMiuValueRead") = ""
            dt.Rows.Add(row)
        Next
        sFile = Path.GetTempFileName()
        dt.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sFile)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Writes one depreciation row per FA entry, keyed by FACode, with its period, original value,
    ''' rate and monthly depreciation.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sFile As String = ""
        Dim dt As New DataTable("FADepreciation")
        dt.Columns.Add("FAPeriod", GetType(String))
        dt.Columns.Add("FADate", GetType(String))
        dt.Columns.Add("FACardNo", GetType(String))
        dt.Columns.Add("FABegOrgValue", GetType(String))
        dt.Columns.Add("FACurRate", GetType(String))
        dt.Columns.Add("FACurDepr", GetType(String))
        dt.Columns.Add("FAGroup", GetType(String))
        dt.Columns.Add("FAGroupNum", GetType(String))
        Dim listfa = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        Dim row As DataRow
        For i As Integer = 0 To listfa.Count - 1
            row = dt.NewRow()
            row("FAPeriod") = listfa(i).IntPeriod
            row("FADate") = listfa(i).FADate
            row("FACardNo") = listfa(i).FACode
            row("FABegOrgValue") = listfa(i).FAOrgValue
            row("FACurRate") = listfa(i).FARate
            row("FACurDepr") = listfa(i).MonthZJ
            row("FAGroup") = ""
            row("FAGroupNum") = ""
            dt.Rows.Add(row)

        Next
        sFile = Path.GetTempFileName()
        dt.WriteXml(sFile, XmlWriteMode.WriteSchema)
        Me.CurrentTransfer.TranData(sFile)
        dt.Clear()
        Return True
    End Function
    ''' <summary>
    ''' The origin of a Balance. The Balance constructor stores it, and New Balance() without an
    ''' argument leaves it at iBal (0); AddVchRow uses iVch for the balances it creates.
    ''' </summary>
    Public Enum AcctFrom : iBal = 0 : iVch = 1 : iQty = 2 : iWB = 3 : End Enum
    ''' <summary>
    ''' One balance line for an account and up to six projects. The B_ fields hold opening debit and
    ''' credit, D and C the period amounts, E_ the closing amounts and Y_ the year's cumulative
    ''' amounts, as AddBalRow fills them. Code that changes a list element must assign it back,
    ''' because this is a structure.
    ''' </summary>
    Public Structure Balance
        Public ReadOnly Property AcctFrom() As YDZ_Excel.AcctFrom
            Get
                Return _AcctFrom
            End Get
        End Property
        Public Sub New(ByVal _v As YDZ_Excel.AcctFrom)
            Me._AcctFrom = _v
        End Sub
        Private _AcctFrom As YDZ_Excel.AcctFrom
        Public IntPeriod As Integer
        Public AcctCode As String
        Public AcctName As String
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
        Public Y_D As Double
        Public Y_C As Double
        Public B_WB_D As Double '外 币
        Public B_WB_C As Double '外 币
        Public B_Num As Double '数 量
        Public FX_Acct_SFSLHS As Integer
        Public FX_Acct_SLHSDW As String
        Public FX_Acct_SFQMTH As Integer
        Public FX_Acct_WBBZ As String
        Public FX_BAL_YBQC As Double
        Public FX_BAL_LJJF As Double
        Public FX_BAL_LJDF As Double
        Public FX_BAL_WBLJJF As Double
        Public FX_BAL_WBLJDF As Double
        Public FX_BAL_SLLJJF As Double
        Public FX_BAL_SLLJDF As Double

    End Structure

    ''' <summary>
    ''' listcode keeps the auxiliary types in 辅助核算 order, and listcode1 keeps them in the fixed
    ''' 客户-to-职员 order with any others last. diclb maps each type to its listcode position, and
    ''' AcctLB is the category sheet name. All of these are Nothing in a default Account.
    ''' </summary>
    Public Structure Account
        Public AcctCode As String
        Public AcctName As String
        Public AcctDC As String
        Public AcctLB As String
        Public fzhs As String
        Public wb As String
        Public sldw As String
        Public listcode1 As List(Of String)
        Public listcode As List(Of String)
        Public diclb As Dictionary(Of String, Integer)

    End Structure
    ''' <summary>
    ''' Fixed-asset values that TransferFA_Card and TransferFA_Depreciation map to their output
    ''' columns.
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
        Public FYKM As String  '科目
        Public ZJKM As String  '科目
        Public RLDate As String
    End Structure
    Public Structure Foreigncurrency
        Public IntPeriod As Integer
        Public KMDM As String '科目代码
        Public KMMC As String '科目名称
        Public BZ As String '币种
        Public QCJFYB As Double '期初借方原币
        Public QCJFBWB As Double  '期初借方本位币
        Public QCDFYB As Double '期初贷方原币
        Public QCDFBWB As Double '期初贷方本位币
        Public BQJFYB As Double '本期借方原币
        Public BQJFBWB As Double  '本期借方本位币
        Public BQDFYB As Double '本期贷方原币
        Public BQDFBWB As Double '本期贷方本位币
        Public BNJFYBLJ As Double '本年借方原币累计
        Public BNJFBWBLJ As Double  '本年借方本位币累计
        Public BNDFYBLJ As Double '本年贷方原币累计
        Public BNDFBNWLJ As Double '本年贷方本位币累计
        Public QMJFYB As Double '期末借方原币
        Public QMJFBWB As Double  '期末借方本位币
        Public QMDFYB As Double '期末贷方原币
        Public QMDFBWB As Double '期末贷方本位币
    End Structure
    Public Structure QtyBal
        Public IntPeriod As Integer
        Public KMDM As String '科目代码
        Public KMMC As String '科目名称
        Public JLDW As String '计量单位
        Public QCSL As Double '期初数量
        Public QCDJ As Double  '期初单价
        Public QCJF As Double '期初借方金额
        Public QCDF As Double '期初贷方金额 
        Public BQRKSL As Double  '本期入库数量
        Public BQRKJE As Double '本期入库金额 
        Public BQCKSL As Double '本期出库数量 
        Public BQCKJE As Double '本期出库金额
        Public BNRKSL As Double '本年累计入库数量
        Public BNRKJE As Double '本年累计入库金额
        Public BNCKSL As Double '本年累计出库数量
        Public BNCKJE As Double '本年累计出库金额
        Public QMSL As Double  '期末数量
        Public QMDJ As Double  '单价
        Public QMJF As Double '期末借方金额
        Public QMDF As Double '期末贷方金额
    End Structure
    ''' <summary>
    ''' One voucher line. VchDate is the sheet's date text and VchNO is the text after - in 凭证字号;
    ''' the foreign-currency and quantity readers find a line by matching both of these and
    ''' AcctCode. A line taken from VchList is a copy until it is assigned back.
    ''' </summary>
    Public Structure Vch
        Public VchNO As String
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
        Public Num As Double
        Public Unit As String
        Public Price As Double
        Public ForCode As String
        Public ForAmount As Double
        Public Exchange As Double
        Public Person1 As String
        Public Person2 As String
    End Structure

End Class
