' Reads Excel workbooks of balance sheets, account lists, foreign-currency and quantity balance
' sheets and voucher lists, and turns them into the XML tables the LibFinCollect base passes to
' CurrentTransfer.TranData. GetAccounts scans every selected file once and builds one FinRowItem
' per company and year, each holding empty lists in ExpPara under the key constants.
' CustomizeDataRow then fills those lists for the current item in a fixed order: balances,
' vouchers, accounts, foreign currency, quantities. Later readers can therefore merge into, or
' skip, Balance rows that earlier ones created, and TotalAccountCode records which codes already
' have one. The project, account, balance and voucher transfers read only those lists and write
' each table, with its schema, to a temporary XML file. The inventory, wage and asset transfers
' pass an empty file name or return True directly.
Imports System.Collections.Generic
Imports Std
Imports Extend
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Collections
Imports System.Linq
Imports Core
Imports Core.Enums.iDataFormat
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' 旧恒升/上海旧版
''' </summary>
''' <remarks></remarks>
Public Class HSZ_Excel
    Inherits LibFinCollect

    ''' <summary>
    ''' Holds the first period GetPeriods returned. It is rewritten from the current entry's
    ''' "StartPeriod" on every call, so the starting value of 1 matters only until GetPeriods first
    ''' runs.
    ''' </summary>
    Dim startP As Integer = 1


#Region "tp"
    ''' <summary>
    ''' Keys for the per-entry lists kept in FinRowItem.ExpPara. The readers and Transfer methods
    ''' cast each stored object back to the List type GetAccounts created under that key, so a key
    ''' and its element type must stay paired.
    ''' </summary>
    Const VchList As String = "VchList"
    Const BalList As String = "BalList"
    Const FAList As String = "FAList"
    Const TotalAccountCode As String = "TotalAccountCode"
    Const AccountList As String = "AccountList"
    Const ForeigncurrencyList As String = "ForeigncurrencyList"
    Const QtyBalList As String = "QtyBalList"

#End Region

#Region "本地连接设置"
    ''' <summary>
    ''' Sets up an Excel connection with no credentials and an *.xls file filter.
    ''' ConnectParamter.DataBase later holds one or more paths separated by ";", and every reader
    ''' splits them and opens each file in turn.
    ''' </summary>
    Protected Overrides Sub Initial()
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Excel
        Me.CurrentMainConfig.ConnectParamter.User = ""
        Me.CurrentMainConfig.ConnectParamter.Password = ""
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "*.xls", True))
    End Sub
#End Region

#Region "数据库全部数据查询"
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of SearchParameter)
        Return New List(Of SearchParameter)()
    End Function

    ''' <summary>
    ''' Builds one FinRowItem per distinct company name and year found in balance sheets across all
    ''' selected files. A sheet qualifies when its name contains 余额 but neither 数量 nor 外币, its TOP
    ''' 10 query returns at least five rows, and its top rows name the preparing unit. Each entry
    ''' starts with empty lists in ExpPara that CustomizeDataRow fills later. When no sheet
    ''' qualifies, an exception is raised instead of returning an empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of FinRowItem)
        Dim dt As DataTable
        Dim lstRptForList As New List(Of FinRowItem)
        Dim strTableList As New List(Of String)
        Dim dr As FinRowItem
        Dim tbName As String
        Dim companyName As String = ""
        ' HDR=NO makes the driver return a sheet's title and header rows as ordinary data rows,
        ' which is why every reader scans the first rows for label text instead of using column
        ' names. IMEX=1 makes mixed-type columns come back as text.
        Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, Me.CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")
        Dim arrFiles = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To arrFiles.Length - 1
            ' MainConn is reassigned for each file in turn, so after the loop it refers to the
            ' last file. The Read methods derive their own per-file providers from it rather than
            ' querying it directly.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, arrFiles(i))
            dt = Core.SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If Not Core.Common.CheckEmpty(dt) Then
                For j As Integer = 0 To dt.Rows.Count - 1
                    tbName = dt.Rows(j)("TABLE_NAME")
                    If Not tbName Like "*余额*" Then Continue For
                    ' Quantity and foreign-currency balance sheets also contain 余额 in their names.
                    ' They are excluded here and are read only by ReadQtyBall and
                    ' ReadForeigncurrency, which select files by file name instead.
                    If tbName.IndexOf("数量") > -1 OrElse tbName.IndexOf("外币") > -1 Then Continue For
                    ' A closing bracket in the sheet name is doubled so the bracketed identifier
                    ' stays intact. Only ten rows are fetched because only the title area is
                    ' inspected.
                    Me.CurrentMainConfig.MainConn.CommandText = "select Top 10 * from [" & tbName.Replace("]", "]]") & "]"
                    Dim dtQc As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable()
                    If Common.CheckEmpty(dtQc) = True OrElse dtQc.Rows.Count < 5 Then Continue For

                    Dim y As Integer = 0
                    Dim p As Integer = 0
                    companyName = ""

                    For m As Integer = 0 To dtQc.Rows.Count - 1
                        ' Only rows 0 to 5 are searched for title fields. The first cell
                        ' containing 编制单位 gives the company name, and the first cell containing
                        ' both 年 and 月 gives the year and period.
                        If m > 5 Then Exit For
                        For n As Integer = 0 To dtQc.Columns.Count - 1
                            Dim o As String = Common.FormatValue(dtQc.Rows(m)(n), Core.Enums.iDataFormat.iText)
                            If companyName = "" AndAlso o.IndexOf("编制单位") > -1 Then
                                ' Only the prefix written with an ASCII colon is removed. Whatever
                                ' text remains is the company name that ReadBal, ReadAccount and
                                ' the other readers must later match exactly against
                                ' CurrentRowItem.CompanyName.
                                companyName = o.Replace("编制单位:", "").Trim
                            End If
                            If y = 0 AndAlso o.IndexOf("年") > -1 AndAlso o.IndexOf("月") > -1 Then
                                ' Year and period are taken by fixed position, characters 3-6 and
                                ' 8-9. For 期间：2019年03月, Val gives y = 2019 and p = 3. If those
                                ' characters are not digits, Val returns 0 and the file-name
                                ' fallback below is tried; a matching text shorter than ten
                                ' characters makes Substring throw.
                                y = Val(o.Substring(3, 4))
                                p = Val(o.Substring(8, 2))
                            End If
                        Next
                    Next
                    ' A sheet without a preparing-unit cell is skipped entirely, even when a year
                    ' could be found.
                    If companyName = "" Then Continue For
                    If y = 0 Then
                        Dim sFile As String = System.IO.Path.GetFileNameWithoutExtension(arrFiles(i))
                        ' Fallback year from the file name, using the four characters right after
                        ' 余额表_. For 科目余额表_2019 the marker starts at index 2, the length 10 meets 2
                        ' + 8, and Substring(6, 4) gives 2019. The implicit conversion to Integer
                        ' needs those characters to be numeric.
                        If sFile.IndexOf("余额表_") > -1 AndAlso sFile.Length >= sFile.IndexOf("余额表_") + 8 Then
                            y = sFile.Substring(sFile.IndexOf("余额表_") + 4, 4)
                        End If
                    End If
                    If y = 0 Then Continue For
                    ' The key is the company name joined directly to the year. Several balance
                    ' sheets for different periods of the same company and year therefore produce
                    ' one entry, whose StartPeriod is the p of the first sheet met.
                    If strTableList.Contains(companyName & y) Then Continue For
                    strTableList.Add(companyName & y)
                    ' The period is kept in the entry's ExpPara, so GetPeriods uses the period of
                    ' the entry being processed.
                    dr = New FinRowItem()
                    ' p is 0 when no year-month cell was found and the year came from the file
                    ' name. GetPeriods treats 0 as period 1.
                    dr.ExpPara.Add("StartPeriod", p)
                    dr.Code = ""
                    dr.Name = companyName
                    dr.CompanyName = companyName
                    dr.ExpPara.Add(VchList, New List(Of Vch))
                    dr.ExpPara.Add(BalList, New List(Of Balance))
                    dr.ExpPara.Add(TotalAccountCode, New List(Of String))
                    dr.ExpPara.Add(AccountList, New List(Of Account))
                    dr.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
                    dr.ExpPara.Add(QtyBalList, New List(Of QtyBal))
                    ' ReadVch sets this to True when a voucher sheet has a currency column, and
                    ' AddVchRow reads it to choose the column layout.
                    dr.ExpPara.Add("iswaibihesuan", False)
                    ' YearEnd is 1 only while entries are being listed; CustomizeDataRow sets it
                    ' to 0 for the entry being processed.
                    dr.YearEnd = 1
                    dr.Year = y
                    lstRptForList.Add(dr)
                Next
            End If
        Next

        ' The whole listing fails when no qualifying balance sheet was found in any selected file.
        If lstRptForList.Count = 0 Then Throw New Exception("读取账套信息失败，选择文件中未发现科目余额表或格式有误！")
        Return lstRptForList
    End Function
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' Each entry covers exactly one year: the one found in its balance-sheet title or file name.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim lst As New List(Of Integer)
        lst.Add(CurrentRowItem.Year)
        Return lst
    End Function
    ''' <summary>
    ''' Lists the periods from the entry's StartPeriod through 12. StartPeriod 3 gives 3, 4, …, 12
    ''' (ten values), and StartPeriod 0 gives 1 to 12. The first value is also left in startP.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim lst As New List(Of Integer)
        startP = CType(CurrentRowItem.ExpPara("StartPeriod"), Integer)
        If startP = 0 Then startP = 1
        For i As Integer = startP To 12
            lst.Add(i)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Loads all data for the current entry, and the order matters. ReadBal adds a Balance per
    ''' balance row and records each code in TotalAccountCode. ReadVch then adds a Balance only for
    ''' codes not yet seen. ReadForeigncurrency and ReadQtyBall either add new Balance rows or merge
    ''' their figures into the first existing row with the same code. ReadAccount supplies the
    ''' directions and categories that the Transfer methods look up.
    ''' </summary>
    Protected Overrides Sub CustomizeDataRow(ByRef r As FinRowItem)
        MyBase.CustomizeDataRow(r)
        ' AcctInfo_CurrentMonth starts at 1, and AddVchRow raises it to the latest voucher month
        ' it sees.
        r.YearEnd = 0
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = r.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = r.Year
        ReadBal()
        ReadVch()
        ReadAccount()
        ReadForeigncurrency()
        ReadQtyBall()
        ' An empty account list is fatal, since TransferAccount and TransferBalance throw for any
        ' code they cannot find in it.
        If CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Count = 0 Then Throw New Exception("选择文件中未发现科目表或格式有误！")
    End Sub
#End Region

#Region "单个公司数据读取"
#Region "余额表"

    ''' <summary>
    ''' Loads one balance sheet for the current entry. Qualifying sheets use the same name filter as
    ''' GetAccounts, have their titles parsed again, and count only if company name and year match
    ''' the current entry. The first matching sheet is loaded if its header has all ten required
    ''' labels, and the method then returns. If a label is missing, the method returns with nothing
    ''' loaded and later sheets are not tried.
    ''' </summary>
    Private Sub ReadBal()
        Dim dictIndex As Dictionary(Of String, Integer)
        Dim dt, dtqc As DataTable
        Dim lstCheck As New List(Of String)
        Dim tbName As String
        Dim companyName As String = ""
        dictIndex = New Dictionary(Of String, Integer)()
        Dim arrFiles = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To arrFiles.Length - 1
            ' Each file gets its own provider derived from MainConn, so MainConn itself keeps
            ' pointing where GetAccounts left it.
            Dim dp As DataProvider = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, arrFiles(i))
            dt = Core.SQLOperator.GetTables(dp, "")
            If Not Core.Common.CheckEmpty(dt) Then
                For j As Integer = 0 To dt.Rows.Count - 1
                    tbName = dt.Rows(j)("TABLE_NAME")
                    If Not tbName Like "*余额*" Then Continue For
                    If tbName.IndexOf("数量") > -1 OrElse tbName.IndexOf("外币") > -1 Then Continue For
                    dp.CommandText = "select * from [" & tbName.Replace("]", "]]") & "]"
                    dtqc = dp.GetDataTable()
                    ' At least four rows are needed, title rows plus a header, because header
                    ' labels are searched from row 2 onward.
                    If Common.CheckEmpty(dtqc) = True OrElse dtqc.Rows.Count < 4 Then Continue For
                    Dim y As Integer = 0
                    Dim p As Integer = 0
                    companyName = ""
                    For m As Integer = 0 To dtqc.Rows.Count - 1
                        If m > 5 Then Exit For
                        For n As Integer = 0 To dtqc.Columns.Count - 1
                            Dim o As String = Common.FormatValue(dtqc.Rows(m)(n), Core.Enums.iDataFormat.iText)
                            If companyName = "" AndAlso o.IndexOf("编制单位") > -1 Then
                                companyName = o.Replace("编制单位:", "").Trim
                            End If
                            If y = 0 AndAlso o.IndexOf("年") > -1 AndAlso o.IndexOf("月") > -1 Then
                                y = Val(o.Substring(3, 4))
                                p = Val(o.Substring(8, 2))
                            End If
                        Next
                    Next
                    If companyName = "" Then Continue For
                    If y = 0 Then
                        Dim sFile As String = System.IO.Path.GetFileNameWithoutExtension(arrFiles(i))
                        If sFile.IndexOf("余额表_") > -1 AndAlso sFile.Length >= sFile.IndexOf("余额表_") + 8 Then
                            y = sFile.Substring(sFile.IndexOf("余额表_") + 4, 4)
                        End If
                    End If
                    If y = 0 Then Continue For
                    ' Matching is exact on both company and year; an entry for 2019 ignores a
                    ' sheet of the same company titled for 2020.
                    If companyName <> CurrentRowItem.CompanyName OrElse y <> CurrentRowItem.Year Then Continue For
                    ' The key has the form company/year/period, so a second sheet for the same
                    ' company, year and period is skipped.
                    If lstCheck.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & p) Then Continue For
                    lstCheck.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & p)
                    ' Each position starts at -1, meaning not found. Each amount label sits over a
                    ' pair of columns: debit in the label's column, credit in the next. A 期初余额
                    ' label in column 2 gives B_D = 2 and B_C = 3.
                    dictIndex = New Dictionary(Of String, Integer)()
                    dictIndex.Add("AcctCode", -1)
                    dictIndex.Add("AcctName", -1)
                    dictIndex.Add("B_D", -1)
                    dictIndex.Add("B_C", -1)
                    dictIndex.Add("D", -1)
                    dictIndex.Add("C", -1)
                    dictIndex.Add("E_D", -1)
                    dictIndex.Add("E_C", -1)
                    dictIndex.Add("Y_D", -1)
                    dictIndex.Add("Y_C", -1)
                    For m As Integer = 2 To dtqc.Rows.Count - 1 '科目余额数据从第三行开始读取
                        If m > 10 Then Exit For
                        ' Finding 期末余额, which also sets E_C, ends the header search; rows after
                        ' index 10 are never examined.
                        If Not dictIndex("E_C") = -1 Then Exit For
                        For n As Integer = 0 To dtqc.Columns.Count - 1 '定位科目余额列
                            Dim value As String = Common.FormatValue(dtqc.Rows(m)(n), Core.Enums.iDataFormat.iText).ToString.Trim
                            If value = "科目代码" AndAlso dictIndex("AcctCode") = -1 Then
                                dictIndex("AcctCode") = n
                            End If
                            If value = "科目名称" AndAlso dictIndex("AcctName") = -1 Then
                                dictIndex("AcctName") = n
                            End If
                            If value = "期初余额" AndAlso dictIndex("B_D") = -1 Then
                                dictIndex("B_D") = n
                                dictIndex("B_C") = n + 1
                            End If
                            If value = "本期发生额" AndAlso dictIndex("D") = -1 Then
                                dictIndex("D") = n
                                dictIndex("C") = n + 1
                            End If
                            If value = "期末余额" AndAlso dictIndex("E_D") = -1 Then
                                dictIndex("E_D") = n
                                dictIndex("E_C") = n + 1
                            End If
                            If value = "本年累计发生额" AndAlso dictIndex("Y_D") = -1 Then
                                dictIndex("Y_D") = n
                                dictIndex("Y_C") = n + 1
                            End If
                        Next
                    Next
                    '判断是否找到全部所需列
                    If dictIndex("AcctCode") = -1 Then Exit Sub
                    ' All ten positions are required here, including the year-to-date pair, so
                    ' when AddBalRow is called from this method Y_D and Y_C are always set.
                    If dictIndex("AcctName") = -1 Then Exit Sub
                    If dictIndex("B_D") = -1 Then Exit Sub
                    If dictIndex("B_C") = -1 Then Exit Sub
                    If dictIndex("D") = -1 Then Exit Sub
                    If dictIndex("C") = -1 Then Exit Sub
                    If dictIndex("E_D") = -1 Then Exit Sub
                    If dictIndex("E_C") = -1 Then Exit Sub
                    If dictIndex("Y_D") = -1 Then Exit Sub
                    If dictIndex("Y_C") = -1 Then Exit Sub
                    ' Rows are fed from index 2, so title and header rows reach AddBalRow too; it
                    ' discards them by their empty or label text.
                    For m As Integer = 2 To dtqc.Rows.Count - 1
                        AddBalRow(dictIndex, p, dtqc.Rows(m))
                    Next
                    ' Stops after the first loaded sheet, so at most one period's balances are
                    ' read per entry.
                    Exit Sub
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns one balance-sheet row into a Balance, appends it to the entry's BalList and registers
    ''' its code in TotalAccountCode once. Rows with an empty code or name, and repeated header
    ''' rows, are dropped. A code containing "-" is split into an account code and one or two
    ''' project codes. The year-to-date amounts are reduced by the current period's amounts to give
    ''' the totals accumulated before it.
    ''' </summary>
    Private Sub AddBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        Dim br As Balance
        br = New Balance()
        If Common.FormatValue(dr(dictIndex("AcctCode")), iText) = "" OrElse Common.FormatValue(dr(dictIndex("AcctName")), iText) = "" Then Exit Sub
        ' This is an exact match on the header label, so a header row repeated inside the data is
        ' dropped here.
        If Common.FormatValue(dr(dictIndex("AcctCode")), iText) = "科目代码" Then Exit Sub
        br.IntPeriod = iPeriod
        br.AcctCode = Common.FormatValue(dr(dictIndex("AcctCode")), iText)
        br.AcctName = Common.FormatValue(dr(dictIndex("AcctName")), iText)
        br.B_D = Common.FormatValue(dr(dictIndex("B_D")), iDouble)
        br.B_C = Common.FormatValue(dr(dictIndex("B_C")), iDouble)
        br.D = Common.FormatValue(dr(dictIndex("D")), iDouble)
        br.C = Common.FormatValue(dr(dictIndex("C")), iDouble)
        br.E_D = Common.FormatValue(dr(dictIndex("E_D")), iDouble)
        br.E_C = Common.FormatValue(dr(dictIndex("E_C")), iDouble)
        If Not dictIndex("Y_D") = -1 Then br.Y_D = Common.FormatValue(dr(dictIndex("Y_D")), iDouble)
        If Not dictIndex("Y_C") = -1 Then br.Y_C = Common.FormatValue(dr(dictIndex("Y_C")), iDouble)

        ' Project rows: the part before the first "-" becomes the account code, and the account
        ' name is blanked. With two parts, 1122-XM01 gives ProjCode1 = XM01 because the suffix
        ' contains XM, while 1122-C01 gives ProjCode2 = C01. In both cases the name column becomes
        ' the project name.
        If br.AcctCode.IndexOf("-") > -1 Then
            Dim arr() As String = Common.FormatValue(dr(dictIndex("AcctCode")), iText).Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
            br.AcctCode = Common.FormatValue(arr(0), iText)
            br.AcctName = ""
            If arr.Length = 2 Then
                If Common.FormatValue(arr(1), iText).ToString.Contains("XM") Then
                    br.ProjCode1 = Common.FormatValue(arr(1), iText)
                    br.ProjName1 = Common.FormatValue(dr(dictIndex("AcctName")), iText)
                Else
                    br.ProjCode2 = Common.FormatValue(arr(1), iText)
                    br.ProjName2 = Common.FormatValue(dr(dictIndex("AcctName")), iText)
                End If
            End If
            ' With three parts, as in 1122-XM01-C01, the name column must hold two names joined by
            ' "_". The first goes to ProjName1 and the second to ProjName2; a name without "_"
            ' yields one element, and index 1 then throws.
            If arr.Length = 3 Then
                br.ProjCode1 = Common.FormatValue(arr(1), iText)
                br.ProjName1 = Common.FormatValue(dr(dictIndex("AcctName")), iText).ToString.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)(0)
                br.ProjCode2 = Common.FormatValue(arr(2), iText)
                br.ProjName2 = Common.FormatValue(dr(dictIndex("AcctName")), iText).ToString.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)(1)
            End If

        End If

        br.FX_Acct_SFQMTH = 0
        br.FX_Acct_SFSLHS = 0
        br.FX_Acct_SLHSDW = ""
        br.FX_Acct_WBBZ = ""
        ' Accumulated amount before this period is the year-to-date debit minus this period's
        ' debit: Y_D 500 and D 120 give FX_BAL_LJJF 380. The credit side is computed the same way.
        If Not dictIndex("Y_D") = -1 Then br.FX_BAL_LJJF = br.Y_D - br.D Else br.FX_BAL_LJJF = 0
        If Not dictIndex("Y_C") = -1 Then br.FX_BAL_LJDF = br.Y_C - br.C Else br.FX_BAL_LJDF = 0
        br.FX_BAL_YBQC = 0
        br.FX_BAL_WBLJJF = 0
        br.FX_BAL_WBLJDF = 0
        br.FX_BAL_SLLJDF = 0
        br.FX_BAL_SLLJJF = 0
        ' TotalAccountCode holds each code once while BalList keeps every row, so an account with
        ' project rows appears once in the former and several times in the latter.
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(br.AcctCode) Then
            CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(br.AcctCode)
        End If
        CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(br)
    End Sub
#End Region

#Region "会计科目表"
    ''' <summary>
    ''' Loads the account list used for category and direction lookups. It takes the first sheet
    ''' whose name contains 科目名称, which has at least four rows, all four header labels and a company
    ''' name equal to the current entry's. Every row of that sheet goes to AddAccountRow, and the
    ''' method returns.
    ''' </summary>
    Private Sub ReadAccount()
        Dim dictIndex As New Dictionary(Of String, Integer)
        Dim dt, dtqc As DataTable
        Dim tbName As String
        Dim companyName As String = ""

        Dim arrFiles = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To arrFiles.Length - 1
            Dim dp As DataProvider = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, arrFiles(i))
            dt = Core.SQLOperator.GetTables(dp, "")
            If Not Core.Common.CheckEmpty(dt) Then
                For j As Integer = 0 To dt.Rows.Count - 1
                    tbName = dt.Rows(j)("TABLE_NAME")
                    If Not tbName Like "*科目名称*" Then Continue For
                    dp.CommandText = "select * from [" & tbName.Replace("]", "]]") & "]"
                    dtqc = dp.GetDataTable()
                    If Common.CheckEmpty(dtqc) = True OrElse dtqc.Rows.Count < 4 Then Continue For

                    dictIndex = New Dictionary(Of String, Integer)()
                    dictIndex.Add("AcctCode", -1)
                    dictIndex.Add("AcctName", -1)
                    dictIndex.Add("AcctDC", -1)
                    dictIndex.Add("AcctLB", -1)
                    For m As Integer = 0 To dtqc.Rows.Count - 1
                        ' The header search covers rows 0 to 10 and stops after the row in which
                        ' the 余额方向 column is found, so labels that appear only in later rows are
                        ' not seen.
                        If m > 10 OrElse Not dictIndex("AcctDC") = -1 Then Exit For
                        For n As Integer = 0 To dtqc.Columns.Count - 1 '定位科目表列
                            Dim value As String = Common.FormatValue(dtqc.Rows(m)(n), Core.Enums.iDataFormat.iText).ToString.Trim
                            If value = "科目代码" AndAlso dictIndex("AcctCode") = -1 Then
                                ' The company name is read from the cell just above the 科目代码
                                ' label, in the same column; when the label is in row 0, no name
                                ' is read for this sheet.
                                If m > 0 Then companyName = Common.FormatValue(dtqc.Rows(m - 1)(n), Core.Enums.iDataFormat.iText).ToString.Trim
                                dictIndex("AcctCode") = n
                            End If
                            If value = "科目名称" AndAlso dictIndex("AcctName") = -1 Then
                                dictIndex("AcctName") = n
                            End If
                            If value = "类别" AndAlso dictIndex("AcctLB") = -1 Then
                                dictIndex("AcctLB") = n
                            End If
                            If value = "余额方向" AndAlso dictIndex("AcctDC") = -1 Then
                                dictIndex("AcctDC") = n
                            End If
                        Next
                    Next
                    ' A sheet for another company, or with incomplete header labels, is skipped
                    ' and the next sheet is tried, unlike ReadBal, which returns.
                    If companyName <> CurrentRowItem.CompanyName Then Continue For
                    If dictIndex("AcctCode") = -1 Then Continue For
                    If dictIndex("AcctName") = -1 Then Continue For
                    If dictIndex("AcctDC") = -1 Then Continue For
                    If dictIndex("AcctLB") = -1 Then Continue For

                    ' All rows from index 0 are passed, including title and header rows;
                    ' AddAccountRow drops those.
                    For m As Integer = 0 To dtqc.Rows.Count - 1 '科目读取数据行
                        AddAccountRow(dictIndex, dtqc.Rows(m))
                    Next
                    Exit Sub
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends one Account to the entry's AccountList. Rows with an empty code or name, and any row
    ''' whose code cell contains 科目代码, are dropped. Direction (AcctDC) and category (AcctLB) are
    ''' stored as the sheet's text, which TransferAccount and TransferBalance compare with 借, 贷 and
    ''' the six category names.
    ''' </summary>
    Private Sub AddAccountRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow)
        Dim ac As Account
        ac = New Account()
        If Common.FormatValue(dr(dictIndex("AcctCode")), iText) = "" OrElse Common.FormatValue(dr(dictIndex("AcctName")), iText) = "" Then Exit Sub
        If Common.FormatValue(dr(dictIndex("AcctCode")), iText).ToString.IndexOf("科目代码") > -1 Then Exit Sub
        ac.AcctCode = Common.FormatValue(dr(dictIndex("AcctCode")), iText)
        ac.AcctName = Common.FormatValue(dr(dictIndex("AcctName")), iText)
        ac.AcctDC = Common.FormatValue(dr(dictIndex("AcctDC")), iText)
        ac.AcctLB = Common.FormatValue(dr(dictIndex("AcctLB")), iText)
        CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Add(ac)
    End Sub

#End Region

    ''' <summary>
    ''' Reads foreign-currency balances. Only files whose name contains 外币余额表 are opened, and every
    ''' sheet in such a file is considered whatever its name. Title parsing and company/year
    ''' matching follow ReadBal. The first matching sheet is loaded through
    ''' AddReadForeigncurrencyRow if it has the six required headers; either way the method then
    ''' ends.
    ''' </summary>
    Private Sub ReadForeigncurrency()
        Dim dictIndex As Dictionary(Of String, Integer)
        Dim dt, dtqc As DataTable
        Dim lstCheck As New List(Of String)
        Dim tbName As String
        Dim companyName As String = ""
        dictIndex = New Dictionary(Of String, Integer)()
        Dim arrFiles = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To arrFiles.Length - 1
            Dim sfileName As String = Path.GetFileNameWithoutExtension(arrFiles(i))
            If sfileName.IndexOf("外币余额表") = -1 Then Continue For
            Dim dp As DataProvider = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, arrFiles(i))
            dt = Core.SQLOperator.GetTables(dp, "")
            If Common.CheckEmpty(dt) Then Continue For
            For j As Integer = 0 To dt.Rows.Count - 1
                tbName = dt.Rows(j)("TABLE_NAME")
                dp.CommandText = "select * from [" & tbName.Replace("]", "]]") & "]"
                dtqc = dp.GetDataTable()
                If Common.CheckEmpty(dtqc) = True OrElse dtqc.Rows.Count < 4 Then Continue For
                Dim y As Integer = 0
                Dim p As Integer = 0
                companyName = ""

                For m As Integer = 0 To dtqc.Rows.Count - 1
                    If m > 5 Then Exit For
                    For n As Integer = 0 To dtqc.Columns.Count - 1
                        Dim o As String = Common.FormatValue(dtqc.Rows(m)(n), Core.Enums.iDataFormat.iText)
                        If companyName = "" AndAlso o.IndexOf("编制单位") > -1 Then
                            companyName = o.Replace("编制单位:", "").Trim
                        End If
                        If y = 0 AndAlso o.IndexOf("年") > -1 AndAlso o.IndexOf("月") > -1 Then
                            y = Val(o.Substring(3, 4))
                            p = Val(o.Substring(8, 2))
                        End If
                    Next
                Next
                If companyName = "" Then Continue For
                If y = 0 Then
                    Dim sFile As String = System.IO.Path.GetFileNameWithoutExtension(arrFiles(i))
                    ' The file-name fallback skips the six characters of 外币余额表_. For 外币余额表_2019
                    ' the index is 0, the length 10 meets 0 + 10, and Substring(6, 4) gives 2019.
                    If sFile.IndexOf("外币余额表_") > -1 AndAlso sFile.Length >= sFile.IndexOf("外币余额表_") + 10 Then
                        y = sFile.Substring(sFile.IndexOf("外币余额表_") + 6, 4)
                    End If
                End If
                If y = 0 Then Continue For
                If companyName <> CurrentRowItem.CompanyName OrElse y <> CurrentRowItem.Year Then Continue For
                If lstCheck.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & p) Then Continue For
                lstCheck.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & p)
                ' Each amount label here marks the first of four adjacent columns, so only the
                ' starting column is recorded; AddReadForeigncurrencyRow reads the other three by
                ' offset.
                dictIndex = New Dictionary(Of String, Integer)()
                dictIndex.Add("KMDM", -1)
                dictIndex.Add("KMMC", -1)
                dictIndex.Add("BZ", -1)
                dictIndex.Add("QCJFYB", -1)
                dictIndex.Add("BQJFYB", -1)
                dictIndex.Add("BNJFYBLJ", -1)
                dictIndex.Add("QMJFYB", -1)
                For m As Integer = 2 To dtqc.Rows.Count - 1 '科目余额数据从第三行开始读取
                    If m > 10 Then Exit For
                    If Not dictIndex("QMJFYB") = -1 Then Exit For
                    For n As Integer = 0 To dtqc.Columns.Count - 1 '定位科目余额列
                        Dim value As String = Common.FormatValue(dtqc.Rows(m)(n), Core.Enums.iDataFormat.iText).ToString.Trim
                        If value = "科目代码" AndAlso dictIndex("KMDM") = -1 Then
                            dictIndex("KMDM") = n
                        End If
                        If value = "科目名称" AndAlso dictIndex("KMMC") = -1 Then
                            dictIndex("KMMC") = n
                        End If
                        If value = "币种" AndAlso dictIndex("BZ") = -1 Then
                            dictIndex("BZ") = n
                        End If
                        If value = "期初余额" AndAlso dictIndex("QCJFYB") = -1 Then
                            dictIndex("QCJFYB") = n
                        End If
                        If value = "本期发生额" AndAlso dictIndex("BQJFYB") = -1 Then
                            dictIndex("BQJFYB") = n
                        End If
                        If value = "期末余额" AndAlso dictIndex("QMJFYB") = -1 Then
                            dictIndex("QMJFYB") = n
                        End If
                        If value = "本年累计发生额" AndAlso dictIndex("BNJFYBLJ") = -1 Then
                            dictIndex("BNJFYBLJ") = n
                        End If
                    Next
                Next
                '判断是否找到全部所需列
                If dictIndex("KMDM") = -1 Then Exit Sub
                ' 本年累计发生额 is optional; the row reader skips the year-to-date block when it was not
                ' found.
                If dictIndex("KMMC") = -1 Then Exit Sub
                If dictIndex("BZ") = -1 Then Exit Sub
                If dictIndex("QCJFYB") = -1 Then Exit Sub
                If dictIndex("BQJFYB") = -1 Then Exit Sub
                If dictIndex("QMJFYB") = -1 Then Exit Sub
                For m As Integer = 2 To dtqc.Rows.Count - 1
                    AddReadForeigncurrencyRow(dictIndex, p, dtqc.Rows(m))
                Next
                Exit Sub
            Next
        Next
    End Sub

    ''' <summary>
    ''' Converts one foreign-currency row into a Foreigncurrency record and makes sure a Balance
    ''' exists for its code. Each amount block spans four adjacent columns, read at offsets 0 to 3
    ''' into that block's JFYB, JFBWB, DFYB and DFBWB fields. A code with no Balance yet gets a new
    ''' one of origin iWB. Otherwise the first Balance with the same code has the foreign figures
    ''' merged in. Every row that passes the filters is appended to ForeigncurrencyList.
    ''' </summary>
    Private Sub AddReadForeigncurrencyRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        Dim br As Foreigncurrency
        Dim bb As Balance
        br = New Foreigncurrency()
        bb = New Balance()
        If Common.FormatValue(dr(dictIndex("KMDM")), iText) = "" OrElse Common.FormatValue(dr(dictIndex("KMMC")), iText) = "" Then Exit Sub
        If Common.FormatValue(dr(dictIndex("KMDM")), iText) = "科目代码" Then Exit Sub
        br.IntPeriod = iPeriod
        br.KMDM = Common.FormatValue(dr(dictIndex("KMDM")), iText)
        If Common.FormatValue(dr(dictIndex("KMDM")), iText).ToString.Contains("_") Then  '存在项目直接录入科目，且无明细科目的，需要截取第一段作为科目代码
            br.KMDM = Common.FormatValue(dr(dictIndex("KMDM")), iText).Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)(0)
        End If
        br.KMMC = Common.FormatValue(dr(dictIndex("KMMC")), iText)
        br.BZ = Common.FormatValue(dr(dictIndex("BZ")), iText)
        br.QCJFYB = Common.FormatValue(dr(dictIndex("QCJFYB")), iDouble)
        ' For an opening block starting in column 5, columns 5, 6, 7 and 8 give QCJFYB, QCJFBWB,
        ' QCDFYB and QCDFBWB.
        br.QCJFBWB = Common.FormatValue(dr(dictIndex("QCJFYB") + 1), iDouble)
        br.QCDFYB = Common.FormatValue(dr(dictIndex("QCJFYB") + 2), iDouble)
        br.QCDFBWB = Common.FormatValue(dr(dictIndex("QCJFYB") + 3), iDouble)
        br.BQJFYB = Common.FormatValue(dr(dictIndex("BQJFYB")), iDouble)
        br.BQJFBWB = Common.FormatValue(dr(dictIndex("BQJFYB") + 1), iDouble)
        br.BQDFYB = Common.FormatValue(dr(dictIndex("BQJFYB") + 2), iDouble)
        br.BQDFBWB = Common.FormatValue(dr(dictIndex("BQJFYB") + 3), iDouble)
        If Not dictIndex("BNJFYBLJ") = -1 Then
            br.BNJFYBLJ = Common.FormatValue(dr(dictIndex("BNJFYBLJ")), iDouble)
            br.BNJFBWBLJ = Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 1), iDouble)
            br.BNDFYBLJ = Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 2), iDouble)
            br.BNDFBNWLJ = Common.FormatValue(dr(dictIndex("BNJFYBLJ") + 3), iDouble)
        End If
        br.QMJFYB = Common.FormatValue(dr(dictIndex("QMJFYB")), iDouble)
        br.QMJFBWB = Common.FormatValue(dr(dictIndex("QMJFYB") + 1), iDouble)
        br.QMDFYB = Common.FormatValue(dr(dictIndex("QMJFYB") + 2), iDouble)
        br.QMDFBWB = Common.FormatValue(dr(dictIndex("QMJFYB") + 3), iDouble)
        ' A code not yet known gets its own Balance. The BWB amounts become the regular opening
        ' debit and credit, the YB amounts become the foreign opening amounts, and the currency
        ' text goes to FX_Acct_WBBZ.
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(br.KMDM) Then
            bb = New Balance(AcctFrom.iWB)
            bb.IntPeriod = 0
            bb.AcctCode = br.KMDM
            bb.AcctName = br.KMMC
            bb.B_D = br.QCJFBWB
            bb.B_C = br.QCDFBWB
            bb.D = 0
            bb.C = 0
            bb.E_D = 0
            bb.E_C = 0
            bb.B_Num = 0
            bb.B_WB_D = br.QCJFYB
            bb.B_WB_C = br.QCDFYB
            bb.FX_Acct_SFQMTH = 0
            bb.FX_Acct_SFSLHS = 0
            bb.FX_Acct_SLHSDW = ""
            bb.FX_Acct_WBBZ = br.BZ
            If Not dictIndex("BNJFYBLJ") = -1 Then
                ' Accumulated before this period, as in AddBalRow: year total minus this period.
                ' BNJFBWBLJ 900 and BQJFBWB 200 give FX_BAL_LJJF 700.
                bb.FX_BAL_LJJF = br.BNJFBWBLJ - br.BQJFBWB
                bb.FX_BAL_LJDF = br.BNDFBNWLJ - br.BQDFBWB
                bb.FX_BAL_WBLJJF = br.BNJFYBLJ - br.BQJFYB
                bb.FX_BAL_WBLJDF = br.BNDFYBLJ - br.BQDFYB
            Else
                bb.FX_BAL_LJJF = 0
                bb.FX_BAL_LJDF = 0
                bb.FX_BAL_WBLJJF = 0
                bb.FX_BAL_WBLJDF = 0
            End If
            ' The foreign opening amount takes the credit side when it is positive and the debit
            ' side otherwise; QCDFYB 0 and QCJFYB 150 give 150.
            bb.FX_BAL_YBQC = IIf(br.QCDFYB > 0, br.QCDFYB, br.QCJFYB)
            bb.FX_BAL_SLLJDF = 0
            bb.FX_BAL_SLLJJF = 0
            bb.ProjCode1 = ""
            bb.ProjName1 = ""
            CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bb)
            CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bb.AcctCode)
        Else
            ' Balance is a Structure, so bb receives a copy of the list element; changes reach the
            ' list only through the write-back bals(i) = bb below.
            Dim bals As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
            Dim i As Integer
            For i = 0 To bals.Count - 1
                Dim bal As Balance = bals(i)
                If bal.AcctCode = br.KMDM Then
                    bb = bals(i)
                    Exit For
                End If
            Next
            ' When no element matched, bb is still the Balance created at the top, with AcctCode
            ' Nothing; VB compares that equal to "", so nothing is written back.
            If Not bb.AcctCode = "" Then
                bb.B_WB_D = br.QCJFYB
                bb.B_WB_C = br.QCDFYB
                ' Only the foreign-currency fields are merged; the local-currency opening amounts
                ' keep the values ReadBal or AddVchRow gave them.
                bb.FX_Acct_WBBZ = br.BZ
                If Not dictIndex("BNJFYBLJ") = -1 Then
                    bb.FX_BAL_WBLJJF = br.BNJFYBLJ - br.BQJFYB
                    bb.FX_BAL_WBLJDF = br.BNDFYBLJ - br.BQDFYB
                Else
                    bb.FX_BAL_WBLJJF = 0
                    bb.FX_BAL_WBLJDF = 0
                End If
                bals(i) = bb
                CurrentRowItem.ExpPara(BalList) = bals
            End If
        End If
        CType(CurrentRowItem.ExpPara(ForeigncurrencyList), List(Of Foreigncurrency)).Add(br)
    End Sub
    ''' <summary>
    ''' Reads quantity balances with the same flow as ReadForeigncurrency. It uses only files whose
    ''' name contains 数量余额表, and the code header is labelled 科目编码. The first matching sheet is
    ''' loaded through AddReadQtyBallRow when its six required headers are present; the year-to-date
    ''' header is optional.
    ''' </summary>
    Private Sub ReadQtyBall()
        Dim dictIndex As Dictionary(Of String, Integer)
        Dim dt, dtqc As DataTable
        Dim lstCheck As New List(Of String)
        Dim tbName As String
        Dim companyName As String = ""
        dictIndex = New Dictionary(Of String, Integer)()
        Dim arrFiles = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To arrFiles.Length - 1
            Dim sfileName As String = Path.GetFileNameWithoutExtension(arrFiles(i))
            If sfileName.IndexOf("数量余额表") = -1 Then Continue For
            Dim dp As DataProvider = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, arrFiles(i))
            dt = Core.SQLOperator.GetTables(dp, "")
            If Common.CheckEmpty(dt) Then Continue For
            For j As Integer = 0 To dt.Rows.Count - 1
                tbName = dt.Rows(j)("TABLE_NAME")
                dp.CommandText = "select * from [" & tbName.Replace("]", "]]") & "]"
                dtqc = dp.GetDataTable()
                If Common.CheckEmpty(dtqc) = True OrElse dtqc.Rows.Count < 4 Then Continue For
                Dim y As Integer = 0
                Dim p As Integer = 0
                companyName = ""

                For m As Integer = 0 To dtqc.Rows.Count - 1
                    If m > 5 Then Exit For
                    For n As Integer = 0 To dtqc.Columns.Count - 1
                        Dim o As String = Common.FormatValue(dtqc.Rows(m)(n), Core.Enums.iDataFormat.iText)
                        If companyName = "" AndAlso o.IndexOf("编制单位") > -1 Then
                            ' This reader strips the prefix written with a full-width colon, while
                            ' the other readers strip the ASCII-colon form. The remaining text
                            ' must still equal CurrentRowItem.CompanyName for the sheet to be
                            ' used.
                            companyName = o.Replace("编制单位：", "").Trim
                        End If
                        If y = 0 AndAlso o.IndexOf("年") > -1 AndAlso o.IndexOf("月") > -1 Then
                            y = Val(o.Substring(3, 4))
                            p = Val(o.Substring(8, 2))
                        End If
                    Next
                Next
                If companyName = "" Then Continue For
                If y = 0 Then
                    Dim sFile As String = System.IO.Path.GetFileNameWithoutExtension(arrFiles(i))
                    ' Same fallback using 数量余额表_, six characters long, so Substring starts at the
                    ' index plus 6 and takes the four-character year.
                    If sFile.IndexOf("数量余额表_") > -1 AndAlso sFile.Length >= sFile.IndexOf("数量余额表_") + 10 Then
                        y = sFile.Substring(sFile.IndexOf("数量余额表_") + 6, 4)
                    End If
                End If
                If y = 0 Then Continue For
                If companyName <> CurrentRowItem.CompanyName OrElse y <> CurrentRowItem.Year Then Continue For
                If lstCheck.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & p) Then Continue For
                lstCheck.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & p)
                dictIndex = New Dictionary(Of String, Integer)()
                dictIndex.Add("KMDM", -1)
                dictIndex.Add("KMMC", -1)
                dictIndex.Add("JLDW", -1)
                dictIndex.Add("QCSL", -1)
                dictIndex.Add("BQRKSL", -1)
                dictIndex.Add("QMSL", -1)
                dictIndex.Add("BNRKSL", -1)
                For m As Integer = 1 To dtqc.Rows.Count - 1 '科目余额数据从第二行开始读取
                    If m > 10 Then Exit For
                    If Not dictIndex("QMSL") = -1 Then Exit For
                    For n As Integer = 0 To dtqc.Columns.Count - 1 '定位科目余额列
                        Dim value As String = Common.FormatValue(dtqc.Rows(m)(n), Core.Enums.iDataFormat.iText).ToString.Trim
                        If value = "科目编码" AndAlso dictIndex("KMDM") = -1 Then
                            dictIndex("KMDM") = n
                        End If
                        If value = "科目名称" AndAlso dictIndex("KMMC") = -1 Then
                            dictIndex("KMMC") = n
                        End If
                        If value = "单位" AndAlso dictIndex("JLDW") = -1 Then
                            dictIndex("JLDW") = n
                        End If
                        If value = "期初余额" AndAlso dictIndex("QCSL") = -1 Then
                            dictIndex("QCSL") = n
                        End If
                        If value = "本期发生额" AndAlso dictIndex("BQRKSL") = -1 Then
                            dictIndex("BQRKSL") = n
                        End If
                        If value = "期末余额" AndAlso dictIndex("QMSL") = -1 Then
                            dictIndex("QMSL") = n
                        End If
                        ' Unlike the other labels, this one is matched by containment, so a header
                        ' that starts or ends with extra text around 本年累计发生额 still counts.
                        If value.IndexOf("本年累计发生额") > -1 AndAlso dictIndex("BNRKSL") = -1 Then
                            dictIndex("BNRKSL") = n
                        End If
                    Next
                Next
                '判断是否找到全部所需列
                If dictIndex("KMDM") = -1 Then Exit Sub
                ' The unit column is required here, while the year-to-date columns are not.
                If dictIndex("KMMC") = -1 Then Exit Sub
                If dictIndex("JLDW") = -1 Then Exit Sub
                If dictIndex("QCSL") = -1 Then Exit Sub
                If dictIndex("BQRKSL") = -1 Then Exit Sub
                If dictIndex("QMSL") = -1 Then Exit Sub
                For m As Integer = 2 To dtqc.Rows.Count - 1 '科目余额表从第三行开始，前两行为表头。
                    AddReadQtyBallRow(dictIndex, p, dtqc.Rows(m))
                Next
                Exit Sub
            Next
        Next
    End Sub
    ''' <summary>
    ''' Converts one quantity-balance row into a QtyBal record and makes sure a Balance exists for
    ''' its code, marked as quantity-tracked. Each block spans four adjacent columns. The opening
    ''' and closing blocks hold quantity, unit price, debit amount and credit amount; the period and
    ''' year blocks hold in-quantity, in-amount, out-quantity and out-amount. Every row that passes
    ''' the filters is appended to QtyBalList.
    ''' </summary>
    Private Sub AddReadQtyBallRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        Dim br As QtyBal
        Dim bb As Balance
        br = New QtyBal()
        bb = New Balance()
        If Common.FormatValue(dr(dictIndex("KMDM")), iText) = "" OrElse Common.FormatValue(dr(dictIndex("KMMC")), iText) = "" Then Exit Sub
        If Common.FormatValue(dr(dictIndex("KMDM")), iText) = "科目编码" Then Exit Sub
        br.IntPeriod = iPeriod
        br.KMDM = Common.FormatValue(dr(dictIndex("KMDM")), iText)
        br.KMMC = Common.FormatValue(dr(dictIndex("KMMC")), iText)
        br.JLDW = Common.FormatValue(dr(dictIndex("JLDW")), iText)
        ' An opening block starting in column 3 reads QCSL, QCDJ, QCJF and QCDF from columns 3 to
        ' 6.
        br.QCSL = Common.FormatValue(dr(dictIndex("QCSL")), iDouble)
        br.QCDJ = Common.FormatValue(dr(dictIndex("QCSL") + 1), iDouble)
        br.QCJF = Common.FormatValue(dr(dictIndex("QCSL") + 2), iDouble)
        br.QCDF = Common.FormatValue(dr(dictIndex("QCSL") + 3), iDouble)
        br.BQRKSL = Common.FormatValue(dr(dictIndex("BQRKSL")), iDouble)
        br.BQRKJE = Common.FormatValue(dr(dictIndex("BQRKSL") + 1), iDouble)
        br.BQCKSL = Common.FormatValue(dr(dictIndex("BQRKSL") + 2), iDouble)
        br.BQCKJE = Common.FormatValue(dr(dictIndex("BQRKSL") + 3), iDouble)
        If Not dictIndex("BNRKSL") = -1 Then
            br.BNRKSL = Common.FormatValue(dr(dictIndex("BNRKSL")), iDouble)
            br.BNRKJE = Common.FormatValue(dr(dictIndex("BNRKSL") + 1), iDouble)
            br.BNCKSL = Common.FormatValue(dr(dictIndex("BNRKSL") + 2), iDouble)
            br.BNCKJE = Common.FormatValue(dr(dictIndex("BNRKSL") + 3), iDouble)
        End If
        br.QMSL = Common.FormatValue(dr(dictIndex("QMSL")), iDouble)
        br.QMDJ = Common.FormatValue(dr(dictIndex("QMSL") + 1), iDouble)
        br.QMJF = Common.FormatValue(dr(dictIndex("QMSL") + 2), iDouble)
        br.QMDF = Common.FormatValue(dr(dictIndex("QMSL") + 3), iDouble)
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(br.KMDM) Then
            ' A new code gets a Balance of origin iQty. Its opening debit and credit are the
            ' amount columns, B_Num is the opening quantity, FX_Acct_SFSLHS is 1, and the unit is
            ' recorded.
            bb = New Balance(AcctFrom.iQty)
            bb.IntPeriod = 0
            bb.AcctCode = br.KMDM
            bb.AcctName = br.KMMC
            bb.B_D = br.QCJF
            bb.B_C = br.QCDF
            bb.D = 0
            bb.C = 0
            bb.E_D = 0
            bb.E_C = 0
            bb.B_WB_D = 0
            bb.B_WB_C = 0
            bb.B_Num = br.QCSL
            bb.FX_Acct_SFQMTH = 0
            bb.FX_Acct_SFSLHS = 1
            bb.FX_Acct_SLHSDW = br.JLDW
            bb.FX_Acct_WBBZ = ""
            If Not dictIndex("BNRKSL") = -1 Then
                bb.FX_BAL_LJJF = br.BNRKJE - br.BQRKJE
                bb.FX_BAL_LJDF = br.BNCKJE - br.BQCKJE
                ' Quantity accumulated before this period is the year-to-date in-quantity minus
                ' this period's: 40 and 15 give 25.
                bb.FX_BAL_SLLJJF = br.BNRKSL - br.BQRKSL
                bb.FX_BAL_SLLJDF = br.BNCKSL - br.BQCKSL
            Else
                bb.FX_BAL_LJJF = 0
                bb.FX_BAL_LJDF = 0
                bb.FX_BAL_SLLJJF = 0
                bb.FX_BAL_SLLJDF = 0
            End If
            bb.FX_BAL_YBQC = 0
            bb.FX_BAL_WBLJJF = 0
            bb.FX_BAL_WBLJDF = 0
            bb.ProjCode1 = ""
            bb.ProjName1 = ""
            CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bb)
            CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bb.AcctCode)
        Else
            ' As in the foreign-currency merge, the matched structure is copied into bb, updated
            ' and written back to bals(i). Without a match, bb.AcctCode is Nothing and nothing is
            ' written.
            Dim bals As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
            Dim i As Integer
            For i = 0 To bals.Count - 1
                Dim bal As Balance = bals(i)
                If bal.AcctCode = br.KMDM Then
                    bb = bals(i)
                    Exit For
                End If
            Next
            If Not bb.AcctCode = "" Then
                bb.B_Num = br.QCSL
                bb.FX_Acct_SFSLHS = 1
                bb.FX_Acct_SLHSDW = br.JLDW
                If Not dictIndex("BNRKSL") = -1 Then
                    bb.FX_BAL_SLLJJF = br.BNRKSL - br.BQRKSL
                    bb.FX_BAL_SLLJDF = br.BNCKSL - br.BQCKSL
                Else
                    bb.FX_BAL_SLLJJF = 0
                    bb.FX_BAL_SLLJDF = 0
                End If
                bals(i) = bb
                CurrentRowItem.ExpPara(BalList) = bals
            End If
        End If
        CType(CurrentRowItem.ExpPara(QtyBalList), List(Of QtyBal)).Add(br)
    End Sub

#Region "凭证表"

    ''' <summary>
    ''' Loads voucher lines from every sheet whose name contains 凭证列表, and from any sheet of a file
    ''' whose path contains 凭证. Unlike the balance readers, it does not stop at the first sheet and
    ''' does not check company or year. Lines from all qualifying sheets in all selected files are
    ''' appended to the current entry's VchList.
    ''' </summary>
    Private Sub ReadVch()
        Dim dt, dtqc As DataTable
        Dim lstCheck As New List(Of String)
        Dim tbName As String
        Dim arrFiles = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To arrFiles.Length - 1
            Dim dp As DataProvider = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.Database, arrFiles(i))
            dt = Core.SQLOperator.GetTables(dp, "")
            If Not Core.Common.CheckEmpty(dt) Then
                For j As Integer = 0 To dt.Rows.Count - 1
                    tbName = dt.Rows(j)("TABLE_NAME")
                    If Not tbName Like "*凭证列表*" AndAlso Not arrFiles(i).IndexOf("凭证") > -1 Then Continue For
                    dp.CommandText = "select * from [" & tbName.Replace("]", "]]") & "]"
                    dtqc = dp.GetDataTable()
                    If Common.CheckEmpty(dtqc) = True OrElse dtqc.Rows.Count < 3 Then Continue For
                    ' Row 2 must be the header row, with 凭证号 in column 1; this rejects sheets in a
                    ' 凭证 file that are not voucher lists.
                    If Not Common.OnlyText(dtqc.Rows(2).Item(1).ToString) = "凭证号" Then Continue For
                    ' A 币别 label in column 5 switches AddVchRow to the foreign-currency layout for
                    ' all later lines of this entry; once True, the flag is not reset by a sheet
                    ' without that column.
                    If Common.OnlyText(dtqc.Rows(2).Item(5).ToString) = "币别" Then CurrentRowItem.ExpPara("iswaibihesuan") = True
                    lstCheck.Add(tbName)
                    ' The header row at index 2 is passed too, and AddVchRow drops it by its 凭证号
                    ' text.
                    For m As Integer = 2 To dtqc.Rows.Count - 1
                        AddVchRow(dtqc.Rows(m))
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns one voucher-list row into a Vch. Fixed columns: 0 date, 1 voucher number, 2 summary, 3
    ''' account code, 4 account name. Amounts follow in 5-6 as debit and credit, or in the foreign
    ''' layout as 5 currency, 6 foreign amount, 7 rate, 8 debit, 9 credit. Project codes and names
    ''' are parsed from the account name, and a code not seen before gets a Balance of origin iVch.
    ''' </summary>
    Private Sub AddVchRow(ByVal dr As DataRow)
        Dim vc As Vch
        Dim bl As Balance
        vc = New Vch()
        If Common.FormatValue(dr(1), iText) = "" OrElse Common.FormatValue(dr(0), iText) = "" Then Exit Sub
        If Common.FormatValue(dr(1), iText) = "凭证号" Then Exit Sub
        vc.VchDate = Common.FormatValue(dr(0), iText)
        vc.VchNO = Common.FormatValue(dr(1), iText)
        If Common.FormatValue(dr(1), iText).ToString.Contains("-") Then
            ' The text after the first "-" is converted to Integer and back, dropping leading
            ' zeros: 记-007 becomes 7. That text must be numeric for the conversion to succeed.
            Dim vn As Integer = Common.FormatValue(dr(1), iText).ToString.Substring(Common.FormatValue(dr(1), iText).ToString.IndexOf("-") + 1)
            vc.VchNO = vn.ToString
        End If
        vc.AttachCount = 0
        vc.Summary = Common.FormatValue(dr(2), iText)
        ' The month is read from characters 5-6 of the date text, so a date laid out as 2019-03-15
        ' gives 3. The entry's current month becomes the largest month seen.
        Dim iMonth As Integer = Common.FormatValue(vc.VchDate.Substring(5, 2), iInteger)
        CurrentRowItem.AcctInfo_CurrentMonth = IIf(iMonth > CurrentRowItem.AcctInfo_CurrentMonth, iMonth, CurrentRowItem.AcctInfo_CurrentMonth)
        vc.AcctCode = Common.FormatValue(dr(3), iText)
        vc.AcctName = Common.FormatValue(dr(4), iText)
        ' A name with both "_" and "(" is split on "_", "(" and ")". For 应收账款_XM01 甲项目(C01 乙公司)
        ' the parts are 应收账款, XM01 甲项目 and C01 乙公司. Each project part is code and name separated
        ' by a space, giving ProjCode1 XM01 and ProjCode2 C01; a part without a space throws on
        ' index 1.
        If vc.AcctName.Contains("_") And vc.AcctName.Contains("(") Then
            Dim arrName() As String = vc.AcctName.Split(New String() {"_", "(", ")"}, StringSplitOptions.RemoveEmptyEntries)
            Dim arrPro1() As String = Split(arrName(1), " ")
            Dim arrPro2() As String = Split(arrName(2), " ")
            vc.ProjName1 = Common.FormatValue(arrPro1(1), iText)
            vc.ProjCode1 = Common.FormatValue(arrPro1(0), iText)
            vc.ProjName2 = Common.FormatValue(arrPro2(1), iText)
            vc.ProjCode2 = Common.FormatValue(arrPro2(0), iText)
        End If
        ' With "(" only, the bracketed part holds the second project: 应收账款(C01 乙公司) gives
        ' ProjCode2 C01 and leaves project 1 blank.
        If Not vc.AcctName.Contains("_") And vc.AcctName.Contains("(") Then
            Dim arrName() As String = vc.AcctName.Split(New String() {"(", ")"}, StringSplitOptions.RemoveEmptyEntries)
            Dim arrPro1() As String = Split(arrName(1), " ")
            vc.ProjName1 = ""
            vc.ProjCode1 = ""
            vc.ProjName2 = Common.FormatValue(arrPro1(1), iText)
            vc.ProjCode2 = Common.FormatValue(arrPro1(0), iText)
        End If
        ' With "_" only, the part after the first "_" holds the first project: 管理费用_XM01 甲项目 gives
        ' ProjCode1 XM01 and leaves project 2 blank.
        If vc.AcctName.Contains("_") And Not vc.AcctName.Contains("(") Then
            Dim arrName() As String = vc.AcctName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            Dim arrPro1() As String = Split(arrName(1), " ")
            vc.ProjName1 = Common.FormatValue(arrPro1(1), iText)
            vc.ProjCode1 = Common.FormatValue(arrPro1(0), iText)
            vc.ProjName2 = ""
            vc.ProjCode2 = ""
        End If
        If Not vc.AcctName.Contains("_") And Not vc.AcctName.Contains("(") Then
            vc.ProjName1 = ""
            vc.ProjCode1 = ""
            vc.ProjName2 = ""
            vc.ProjCode2 = ""
        End If
        ' Project slots 3 to 6 are always blank for lines from this source.
        vc.ProjName3 = ""
        vc.ProjCode3 = ""
        vc.ProjName4 = ""
        vc.ProjCode4 = ""
        vc.ProjName5 = ""
        vc.ProjCode5 = ""
        vc.ProjName6 = ""
        vc.ProjCode6 = ""
        ' The layout follows the entry-wide flag set in ReadVch, not the header of this row's own
        ' sheet.
        If CurrentRowItem.ExpPara("iswaibihesuan") = True Then
            vc.ForAmount = Common.FormatValue(dr(6), iDouble)
            vc.ForCode = Common.FormatValue(dr(5), iText)
            vc.Exchange = Common.FormatValue(dr(7), iDouble)
            vc.Debit = Common.FormatValue(dr(8), iDouble)
            vc.Credit = Common.FormatValue(dr(9), iDouble)
        Else
            vc.Debit = Common.FormatValue(dr(5), iDouble)
            vc.Credit = Common.FormatValue(dr(6), iDouble)
        End If
        vc.Num = 0
        vc.Unit = ""
        vc.Price = 0
        vc.Person1 = ""
        vc.Person2 = ""

        ' Only the first voucher line seen for a new code creates its Balance, with that line's
        ' debit and credit in D and C; later lines for the same code do not change it.
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(vc.AcctCode) Then
            bl = New Balance(AcctFrom.iVch)
            bl.IntPeriod = 0
            Debug.WriteLine(vc.AcctCode)
            bl.AcctCode = vc.AcctCode
            bl.AcctName = vc.AcctName
            bl.B_D = 0
            bl.B_C = 0
            bl.D = vc.Debit
            bl.C = vc.Credit
            bl.E_D = 0
            bl.E_C = 0
            bl.ProjCode1 = vc.ProjCode1
            bl.ProjName1 = vc.ProjName1
            bl.ProjCode2 = vc.ProjCode2
            bl.ProjName2 = vc.ProjName2
            CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bl)
            CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bl.AcctCode)
        Else

        End If
        ' Every row that passes the initial filters is appended, including lines whose code
        ' already had a Balance.
        CType(CurrentRowItem.ExpPara(VchList), List(Of Vch)).Add(vc)
    End Sub

#End Region
#End Region

#Region "独立函数"
    '获取项目代码
    Private Function GetProjectCode(ByVal sName As String) As String
        ' Returns the ProjCode1 of the first Balance whose ProjName1 equals sName, or "" when
        ' sName is empty or no row matches.
        Dim p As String = ""
        If sName = "" Then Return p
        For Each a As Balance In CurrentRowItem.ExpPara(BalList)
            If a.ProjName1 = sName Then
                p = a.ProjCode1
                Exit For
            End If
        Next
        Return p
    End Function

    '获取外面的科目对象
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account
        ' Linear search by code. With no match, a new Account is returned whose AcctCode is
        ' Nothing; callers detect it with = "", since VB treats Nothing and "" as equal in that
        ' comparison.
        Dim lst As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For i As Integer = 0 To lst.Count - 1
            Dim a As Account = lst(i)
            If a.AcctCode = sAcctCode Then Return lst(i)
        Next
        Return New Account()
    End Function

#End Region

#Region "数据转换"
    '定义转换
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    '期间转换
    Protected Overrides Function TransferPeriod() As Boolean
        Return CurrentTransfer.TranData(GetPeriodSQL(0, 0))
    End Function


    '转换项目
    Protected Overrides Function TransferProject() As Boolean
        ' Builds the project table from distinct project codes. ProjCode1 values become type X and
        ' ProjCode2 values type W, the same types written by TransferProjectType and assigned to
        ' accounts in TransferAccount. Balances are scanned before vouchers, so for a code present
        ' in both, the name from BalList wins. All projects are flat: level 1, detail, no parent.
        Dim sFileName As String = ""
        Dim lst_Type2 As New List(Of String)
        Dim lst_Type1 As New List(Of String)
        Dim dt As DataTable
        Dim dr As DataRow
        dt = New DataTable("Project")
        dt.Columns.Add("ProjTypeCode", GetType(String))
        dt.Columns.Add("ProjCode", GetType(String))
        dt.Columns.Add("ProjName", GetType(String))
        dt.Columns.Add("ProjParentCode", GetType(String))
        dt.Columns.Add("ProjLevel", GetType(String))
        dt.Columns.Add("ProjIsDetail", GetType(String))
        Dim lstv As List(Of Vch) = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
        Dim lstb As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        Dim dicPro1 As New Dictionary(Of String, String)
        Dim dicPro2 As New Dictionary(Of String, String)
        '查找项目
        For i As Integer = 0 To lstb.Count - 1
            ' Rows with neither project code add nothing. The two codes are collected
            ' independently, so one row can add to both dictionaries.
            If lstb(i).ProjCode1 = "" And lstb(i).ProjCode2 = "" Then
            Else
                If Not lstb(i).ProjCode1 = "" Then
                    If Not dicPro1.ContainsKey(lstb(i).ProjCode1) Then
                        dicPro1.Add(lstb(i).ProjCode1, lstb(i).ProjName1)
                    End If
                End If
                If Not lstb(i).ProjCode2 = "" Then
                    If Not dicPro2.ContainsKey(lstb(i).ProjCode2) Then
                        dicPro2.Add(lstb(i).ProjCode2, lstb(i).ProjName2)
                    End If
                End If
            End If
        Next
        For i As Integer = 0 To lstv.Count - 1
            If lstv(i).ProjCode1 = "" And lstv(i).ProjCode2 = "" Then
            Else
                If Not lstv(i).ProjCode1 = "" Then
                    If Not dicPro1.ContainsKey(lstv(i).ProjCode1) Then
                        dicPro1.Add(lstv(i).ProjCode1, lstv(i).ProjName1)
                    End If
                End If
                If Not lstv(i).ProjCode2 = "" Then
                    If Not dicPro2.ContainsKey(lstv(i).ProjCode2) Then
                        dicPro2.Add(lstv(i).ProjCode2, lstv(i).ProjName2)
                    End If
                End If
            End If
        Next
        ' W-type projects are written before X-type ones, each in the order its codes were first
        ' met.
        For Each sPro As String In dicPro2.Keys
            dr = dt.NewRow
            dr("ProjTypeCode") = "W"
            dr("ProjCode") = sPro
            dr("ProjName") = dicPro2(sPro)
            dr("ProjParentCode") = ""
            dr("ProjLevel") = "1"
            dr("ProjIsDetail") = "1"
            dt.Rows.Add(dr)
        Next
        For Each sPro As String In dicPro1.Keys
            dr = dt.NewRow
            dr("ProjTypeCode") = "X"
            dr("ProjCode") = sPro
            dr("ProjName") = dicPro1(sPro)
            dr("ProjParentCode") = ""
            dr("ProjLevel") = "1"
            dr("ProjIsDetail") = "1"
            dt.Rows.Add(dr)
        Next
        ' GetTempFileName creates an empty file in the temp folder. WriteXml replaces its content
        ' with the table and schema, and only the path is handed to TranData.
        sFileName = System.IO.Path.GetTempFileName()
        dt.WriteXml(sFileName, System.Data.XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(sFileName)
        dt.Clear()

        ' Returns True whatever TranData reports.
        Return True
    End Function

    '项目类别转换
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sName As String = ""
        Dim dr As DataRow
        Dim dt As New DataTable("ProjectType")
        dt.Columns.Add("ProjTypeCode", GetType(String))
        dt.Columns.Add("ProjTypeName", GetType(String))
        ' X and W here are the same literals used in TransferProject and TransferAccount, so
        ' changing one means changing all three.
        dr = dt.NewRow
        dr.Item(0) = "X"
        dr.Item(1) = "项目"
        dt.Rows.Add(dr)
        dr = dt.NewRow
        dr.Item(0) = "W"
        dr.Item(1) = "往来"
        dt.Rows.Add(dr)
        sName = System.IO.Path.GetTempFileName()
        dt.WriteXml(sName, System.Data.XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(sName)
        dt.Clear()

        Return True
    End Function

    '转会计科目
    Protected Overrides Function TransferAccount() As Boolean
        ' Builds the account table from BalList rather than from the account list. Each account
        ' code gets one row, whose name, category and direction are looked up in AccountList.
        ' Project rows directly following a code's row only set the project-type flags on that
        ' row. Then every parent code implied by the code lengths is added from AccountList unless
        ' it is already in TotalAccountCode. All rows are written as level 1 detail rows with no
        ' parent.
        Dim sFileName As String = ""
        Dim aa As Account
        Dim lst_Type As New List(Of Integer)
        Dim sRange As String
        Dim lstVc As New List(Of Vch)
        Dim dt, dt1 As DataTable
        Dim dr As DataRow
        Dim dv As DataView
        dt = New DataTable("Account")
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
        Dim lstb As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For i As Integer = 0 To lstb.Count - 1
            ' lst_Type collects each distinct code length: codes 1122, 112201 and 11220101 give 4,
            ' 6 and 8.
            If Not lst_Type.Contains(lstb(i).AcctCode.Length) Then
                lst_Type.Add(lstb(i).AcctCode.Length)
            End If
            If Not lstb(i).ProjCode1 = "" Or Not lstb(i).ProjCode2 = "" Then
                ' Merging relies on project rows directly following the first row of their code in
                ' BalList. When the code equals that of the last row added, only AcctProjTypeCode1
                ' or 2 is set there, to X or W, and no new row is made. The i > 0 test ensures a
                ' row already exists.
                If i > 0 AndAlso lstb(i).AcctCode = dt.Rows(dt.Rows.Count - 1).Item("AcctCode") Then
                    If Not lstb(i).ProjCode1 = "" Then
                        dt.Rows(dt.Rows.Count - 1).Item("AcctProjTypeCode1") = "X"
                    End If
                    If Not lstb(i).ProjCode2 = "" Then
                        dt.Rows(dt.Rows.Count - 1).Item("AcctProjTypeCode2") = "W"
                    End If
                    Continue For
                End If
            End If
            dr = dt.NewRow
            dr.Item("AcctCode") = lstb(i).AcctCode
            aa = GetOutAccount(lstb(i).AcctCode)
            ' Category text maps to 1-6, and any other text throws. A code absent from AccountList
            ' has no category text, so it raises this category exception.
            Select Case aa.AcctLB
                Case "资产"
                    dr("AcctCate") = "1"
                Case "负债"
                    dr("AcctCate") = "2"
                Case "权益"
                    dr("AcctCate") = "3"
                Case "成本"
                    dr("AcctCate") = "4"
                Case "损益"
                    dr("AcctCate") = "5"
                Case "共同"
                    dr("AcctCate") = "6"
                Case Else
                    Throw New Exception(lstb(i).AcctCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
            End Select
            If aa.AcctCode = "" Then Throw New Exception("在科目表中未找到科目[" & lstb(i).AcctCode & "],无法初始化科目方向！")
            dr.Item("AcctName") = aa.AcctName
            Debug.WriteLine(aa.AcctName)
            If Not aa.AcctCode = "" Then
                ' The direction is -1 when the account list says 贷, and 1 for any other text,
                ' including 借.
                dr("AcctDC") = IIf(aa.AcctDC = "贷", "-1", "1")
            Else
                If lstb(i).AcctFrom > 0 Then
                    Dim scateID As String = lstb(i).AcctCode.Substring(0, 1)
                    Select Case scateID
                        Case 1, 4, 5
                            dr("AcctDC") = 1
                        Case 2, 3
                            dr("AcctDC") = -1
                        Case Else
                            dr("AcctDC") = 1
                    End Select
                Else
                    dr("AcctDC") = IIf(Not lstb(i).B_C = 0, "-1", "1")
                End If
            End If
            ' AcctProjCount counts how many of the two project slots this row uses, from 0 to 2.
            Dim x As Integer = 0
            If Not lstb(i).ProjCode1 = "" Then
                dr("AcctProjTypeCode1") = "X"
                x += 1
            End If
            If Not lstb(i).ProjCode2 = "" Then
                dr("AcctProjTypeCode2") = "W"
                x += 1
            End If
            dr.Item("AcctProjCount") = x.ToString
            dr.Item("AcctProjTypeCode3") = ""
            dr.Item("AcctProjTypeCode4") = ""
            dr.Item("AcctProjTypeCode5") = ""
            dr.Item("AcctProjTypeCode6") = ""
            dr.Item("AcctParent") = ""
            dr.Item("AcctLevel") = "1"
            dr.Item("AcctIsDetail") = "1"
            dr("FX_SFSLHS") = lstb(i).FX_Acct_SFSLHS
            dr("FX_SLHSUnit") = lstb(i).FX_Acct_SLHSDW
            dr("FX_SFQMTH") = lstb(i).FX_Acct_SFQMTH
            dr("FX_WBBZ") = lstb(i).FX_Acct_WBBZ
            dt.Rows.Add(dr)
        Next
        Dim sErrCode As String = ""
        Dim lst As New List(Of String)
        ' lst_Type is sorted ascending because GetParentCode takes the next shorter length as the
        ' parent's prefix length.
        lst_Type.Sort()
        ' Parent completion needs at least two rows. Codes are walked in descending order from a
        ' copy of the table, so rows added in the loop are not themselves revisited.
        If dt.Rows.Count > 1 AndAlso lst_Type.Count > 0 Then
            Dim dic As List(Of String) = CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String))
            dv = New DataView(dt, "", "AcctCode desc", DataViewRowState.CurrentRows)
            dt1 = dv.ToTable
            For i As Integer = 0 To dt1.Rows.Count - 1
                sRange = dt1.Rows(i).Item("AcctCode").ToString
                ' Codes of the shortest length are top level and have no parent to check.
                If sRange.Length = lst_Type(0) Then Continue For
                sErrCode = GetParentCode(lst_Type, sRange)
                ' Walks up the chain: with lengths 4, 6 and 8, 11220101 yields 112201, then 1122,
                ' then "" because 1122 has the shortest length, which ends the loop.
                Do Until sErrCode = ""
                    ' A parent already in TotalAccountCode has its own row from BalList, and a
                    ' parent added earlier in this loop is in lst, so each missing parent is added
                    ' once.
                    If dic.Contains(sErrCode) Then
                    Else
                        If Not lst.Contains(sErrCode) Then
                            aa = GetOutAccount(sErrCode)
                            ' A parent missing from both the balance data and the account list
                            ' stops the conversion with an error naming that code.
                            If aa.AcctCode = "" Then Throw New Exception("发现缺失的科目[" & sErrCode & "]，请在科目表或科目余额表中进行添加！")
                            dr = dt.NewRow
                            dr.Item("AcctCode") = aa.AcctCode
                            dr.Item("AcctName") = aa.AcctName
                            Select Case aa.AcctLB
                                Case "资产"
                                    dr("AcctCate") = "1"
                                Case "负债"
                                    dr("AcctCate") = "2"
                                Case "权益"
                                    dr("AcctCate") = "3"
                                Case "成本"
                                    dr("AcctCate") = "4"
                                Case "损益"
                                    dr("AcctCate") = "5"
                                Case "共同"
                                    dr("AcctCate") = "6"
                                Case Else
                                    Throw New Exception(sErrCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
                            End Select
                            dr.Item("AcctDC") = IIf(aa.AcctDC = "贷", "-1", "1")
                            ' Added parent rows carry AcctProjCount "6" with all six type codes
                            ' empty, and no quantity, period-end or currency settings.
                            dr.Item("AcctProjCount") = "6"
                            dr.Item("AcctProjTypeCode1") = ""
                            dr.Item("AcctProjTypeCode2") = ""
                            dr.Item("AcctProjTypeCode3") = ""
                            dr.Item("AcctProjTypeCode4") = ""
                            dr.Item("AcctProjTypeCode5") = ""
                            dr.Item("AcctProjTypeCode6") = ""
                            dr.Item("AcctParent") = ""
                            dr.Item("AcctLevel") = "1"
                            dr.Item("AcctIsDetail") = "1"
                            dr("FX_SFSLHS") = 0
                            dr("FX_SLHSUnit") = ""
                            dr("FX_SFQMTH") = 0
                            dr("FX_WBBZ") = ""
                            dt.Rows.Add(dr)
                            lst.Add(sErrCode)
                        End If
                    End If
                    sErrCode = GetParentCode(lst_Type, sErrCode)
                Loop
            Next
        End If
        sFileName = System.IO.Path.GetTempFileName()
        dt.WriteXml(sFileName, System.Data.XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(sFileName)
        dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Returns the prefix of sAcctCode at the previous length in lenList, which must be sorted
    ''' ascending. With lengths 4, 6 and 8, a code of length 8 gives its first 6 characters, and one
    ''' of length 6 gives its first 4. A code of the shortest length, a length not in the list, an
    ''' empty code or an empty list all give "".
    ''' </summary>
    Private Function GetParentCode(ByVal lenList As List(Of Integer), ByVal sAcctCode As String) As String
        Dim p As String = ""
        If sAcctCode = "" Then Return p
        If lenList Is Nothing OrElse lenList.Count < 1 Then Return p
        For i As Integer = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(i) Then
                p = sAcctCode.Substring(0, lenList(i - 1))
                Exit For
            End If
        Next
        Return p
    End Function

    '余额表
    Protected Overrides Function TransferBalance() As Boolean
        ' Writes one balance row per Balance, looking up each code's direction in AccountList and
        ' throwing when the code is missing. Opening balances are signed so the account's own
        ' direction is positive. For a 借 account, B_D 100 gives 100 and B_C 100 gives -100; for
        ' any other direction, B_C 100 gives 100 and B_D 100 gives -100. The foreign opening
        ' amount follows the same rule, and accumulated amounts are copied unchanged.
        Dim sFileName As String = ""
        Dim lstbl As List(Of Balance)
        Dim dt As DataTable
        Dim dr As DataRow
        dt = New DataTable("Balance")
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
        lstbl = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For i As Integer = 0 To lstbl.Count - 1
            dr = dt.NewRow
            dr("AcctCode") = lstbl(i).AcctCode
            ' Project columns stay unset (null) when the code is empty.
            If Not lstbl(i).ProjCode1 = "" Then dr("ProjCode1") = lstbl(i).ProjCode1
            If Not lstbl(i).ProjCode2 = "" Then dr("ProjCode2") = lstbl(i).ProjCode2
            Dim a As Account = GetOutAccount(lstbl(i).AcctCode)
            If a.AcctCode = "" Then Throw New Exception("在科目表中未找到科目[" & lstbl(i).AcctCode & "],无法初始化科目方向！")
            ' The credit side takes precedence: when B_C is non-zero, B_D is ignored, so a row
            ' with both sides non-zero reports only the credit side.
            If Not lstbl(i).B_C = 0 Then
                If a.AcctDC = "借" Then
                    dr("BegBal") = lstbl(i).B_C * -1
                Else
                    dr("BegBal") = lstbl(i).B_C
                End If
            Else
                If a.AcctDC = "借" Then
                    dr("BegBal") = lstbl(i).B_D
                Else
                    dr("BegBal") = lstbl(i).B_D * -1
                End If
            End If
            ' B_Num is the opening quantity from the quantity reader, and 0 for rows that never
            ' received quantity data.
            dr("BegQty") = lstbl(i).B_Num
            ' The one currency text fills both the currency number and the currency name columns.
            dr("FX_CurNO") = lstbl(i).FX_Acct_WBBZ
            dr("FX_CurName") = lstbl(i).FX_Acct_WBBZ
            If Not lstbl(i).B_WB_C = 0 Then
                If a.AcctDC = "借" Then   '换成金蝶是借则金额相反
                    dr("FX_BAmount_s") = lstbl(i).B_WB_C * -1
                Else
                    dr("FX_BAmount_s") = lstbl(i).B_WB_C
                End If
            Else
                If a.AcctDC = "借" Then
                    dr("FX_BAmount_s") = lstbl(i).B_WB_D
                Else
                    dr("FX_BAmount_s") = lstbl(i).B_WB_D * -1
                End If
            End If

            ' Accumulated amounts, already reduced to the totals before the period, are written
            ' without any sign adjustment.
            dr("FX_LJ_JF") = lstbl(i).FX_BAL_LJJF
            dr("FX_LJ_DF") = lstbl(i).FX_BAL_LJDF
            dr("FX_LJ_JF_WB") = lstbl(i).FX_BAL_WBLJJF
            dr("FX_LJ_DF_WB") = lstbl(i).FX_BAL_WBLJDF
            dr("FX_LJ_JF_SL") = lstbl(i).FX_BAL_SLLJJF
            dr("FX_LJ_DF_SL") = lstbl(i).FX_BAL_SLLJDF
            dt.Rows.Add(dr)
        Next
        sFileName = System.IO.Path.GetTempFileName()
        dt.WriteXml(sFileName, System.Data.XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(sFileName)
        dt.Clear()
        Return True
    End Function

    '全额余额表
    Protected Overrides Function TransferBalanceFull() As Boolean
        ' Passes an empty file name to TranData and returns its result; no full balance table is
        ' built here.
        Dim sFileName As String = ""
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '凭证表
    Protected Overrides Function TransferVoucher() As Boolean
        ' Writes one voucher row per Vch, in VchList order. The period is the two characters at
        ' positions 5-6 of the date text, so 2019-03-15 gives 03. The voucher number becomes
        ' GroupNum with an empty group. Quantities are always 0, and maker, price and unit come
        ' from fields AddVchRow leaves empty or zero.
        Dim sFileName As String = ""
        Dim drn As DataRow
        Dim dt As DataTable
        dt = New DataTable("Voucher")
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
        Dim lstv As List(Of Vch) = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
        For i As Integer = 0 To lstv.Count - 1
            drn = dt.NewRow
            drn("Flag") = ""
            drn("MakeDate") = lstv(i).VchDate
            drn("IntPeriod") = lstv(i).VchDate.Substring(5, 2)
            drn("VchGroup") = ""
            drn("GroupNum") = lstv(i).VchNO
            drn("AttachmentCount") = lstv(i).AttachCount
            drn("AcctCode") = lstv(i).AcctCode
            drn("Summary") = lstv(i).Summary
            drn("DebitBal") = lstv(i).Debit
            drn("CreditBal") = lstv(i).Credit
            drn("DebitQty") = "0"
            drn("CreditQty") = "0"
            drn("MakeUser") = lstv(i).Person1
            drn("ProjCode1") = lstv(i).ProjCode1
            drn("ProjCode2") = lstv(i).ProjCode2
            drn("ProjCode3") = lstv(i).ProjCode3
            drn("ProjCode4") = lstv(i).ProjCode4
            drn("ProjCode5") = lstv(i).ProjCode5
            drn("ProjCode6") = lstv(i).ProjCode6
            ' Currency code, rate and foreign amount come from lines read in the foreign-currency
            ' layout; other lines never set them.
            drn("FX_CurNO") = lstv(i).ForCode
            drn("FX_CurName") = lstv(i).ForCode
            drn("FX_Price") = lstv(i).Price
            drn("FX_Rate") = lstv(i).Exchange
            drn("FX_UnitID") = lstv(i).Unit
            drn("FX_Amount_s") = lstv(i).ForAmount
            dt.Rows.Add(drn)
        Next
        ' As with the other tables, the XML and its schema go to a temporary file whose path is
        ' passed on.
        sFileName = System.IO.Path.GetTempFileName()
        dt.WriteXml(sFileName, System.Data.XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(sFileName)
        dt.Clear()
        Return True
    End Function

    '转商品类别
    Protected Overrides Function TransferICCate() As Boolean
        Dim sFileName As String = ""
        ' Inventory categories are not read from these workbooks; an empty file name goes to
        ' TranData and its result is returned.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '转商品单位
    Protected Overrides Function TransferICType() As Boolean
        Dim sFileName As String = ""
        sFileName = ""
        ' Same pattern as the other inventory transfers: no table, an empty file name passed on.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '转商品资料
    Protected Overrides Function TransferICItem() As Boolean
        Dim sFileName As String = ""
        ' Item data is not collected by the readers, so nothing but an empty file name is passed.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '转仓库
    Protected Overrides Function TransferICStock() As Boolean
        Dim sFileName As String = ""
        ' Warehouses are not read either; the empty-name call's result is returned.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '转业务类型
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sFileName As String = ""
        ' Business types follow the same empty-file-name pattern.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '转数量余额表
    Protected Overrides Function TransferICBal() As Boolean
        Dim sFileName As String = ""
        ' Quantity balances are carried in the Balance rows written by TransferBalance, not in a
        ' separate table here.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '进销存单据
    Protected Overrides Function TransferICList() As Boolean
        Dim sFileName As String = ""
        ' Inventory documents are not read; an empty file name is passed on.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '采购管理
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sFileName As String = ""
        ' Purchase data follows the same empty-file-name pattern.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '销售管理
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sFileName As String = ""
        ' Sales data follows the same empty-file-name pattern.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '转工资
    Protected Overrides Function TransferWage() As Boolean
        Dim sFileName As String = ""
        ' Wage data is not read from these workbooks; only an empty file name is passed.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '固定资产类别
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sFileName As String = ""
        ' Asset categories are not read; TranData receives an empty file name.
        Return CurrentTransfer.TranData(sFileName)
    End Function

    '固定资产卡片
    Protected Overrides Function TransferFA_Card() As Boolean
        ' Returns True without calling TranData.
        Return True
    End Function

    '固定资产折旧
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        ' Returns True without calling TranData.
        Return True
    End Function

#End Region

    ''' <summary>
    ''' One account or project balance row collected for the entry. B_ fields come from the
    ''' opening-balance columns, D and C from the period columns, E_ from the closing columns and Y_
    ''' from the year-to-date columns. B_WB_ holds the foreign opening amounts and B_Num the opening
    ''' quantity, and the FX_ fields carry the flags and accumulated amounts written by
    ''' TransferAccount and TransferBalance. As a Structure it is copied on assignment, so the merge
    ''' code writes changed copies back into BalList.
    ''' </summary>
    Public Structure Balance
        Public IntPeriod As Integer
        Public AcctCode As String
        Public AcctName As String
        Public ProjCode1 As String
        Public ProjName1 As String
        Public ProjCode2 As String
        Public ProjName2 As String
        Public B_D As Double
        Public B_C As Double
        Public D As Double
        Public C As Double
        Public E_D As Double
        Public E_C As Double
        Public Y_D As Double
        Public Y_C As Double
        Public B_WB_D As Double
        Public B_WB_C As Double
        Public B_Num As Double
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
        ''' <summary>
        ''' Origin of the row, settable only in the constructor. New Balance() without an argument
        ''' leaves it at iBal (0), which is how rows from AddBalRow are marked.
        ''' </summary>
        Public ReadOnly Property AcctFrom As AcctFrom
        Public Sub New(ByVal _v As AcctFrom)
            AcctFrom = _v
        End Sub
    End Structure
    ''' <summary>
    ''' One account-list row: AcctDC holds direction text such as 借 or 贷, and AcctLB holds category
    ''' text such as 资产.
    ''' </summary>
    Public Structure Account
        Public AcctCode As String
        Public AcctName As String
        Public AcctDC As String
        Public AcctLB As String
    End Structure

    ''' <summary>
    ''' Records which reader created a Balance: the balance sheet, a voucher line, the quantity
    ''' sheet or the foreign-currency sheet.
    ''' </summary>
    Public Enum AcctFrom
        iBal = 0
        iVch = 1
        iQty = 2
        iWB = 3
    End Enum
    ''' <summary>
    ''' One foreign-currency balance row, with opening (QC), period (BQ), year-to-date (BN) and
    ''' closing (QM) blocks. Each block holds debit and credit values in both YB and BWB fields,
    ''' read from four adjacent columns.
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
    Public Structure Hs
        Public AcctCode As String
        Public AcctName As String
    End Structure
    ''' <summary>
    ''' One quantity balance row. The opening and closing blocks hold quantity, unit price and debit
    ''' and credit amounts; the period and year blocks hold in and out quantities and amounts.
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
    ''' One voucher line as read by AddVchRow. From the sheet, only project slots 1 and 2 are
    ''' filled, plus the currency fields when the foreign layout is used.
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
        Public Exchange As Double
        Public Person1 As String
        Public Person2 As String
    End Structure
End Class
