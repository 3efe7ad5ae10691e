' Reads accounting data out of one or more Excel 97-2003 workbooks and hands it on as XML tables.
' The readers cover balance tables, the chart of accounts, vouchers, fixed assets,
' foreign-currency balances and quantity ledgers. GetAccounts scans the chosen files once and
' builds one FinRowItem per company and year, using the preparing-unit cell and the year-month
' cell in the title rows of each balance sheet. For the current row, CustomizeDataRow runs the
' Read methods in a fixed order, and each fills a list kept in that row's ExpPara under the key
' constants below. The Transfer overrides then turn those lists into DataTables, write each with
' its schema to a temporary file and pass the path to CurrentTransfer.TranData.
Imports System
Imports Std
Imports Core
Imports Core.Enums
Imports Extend
Imports System.Data

''' <summary>
''' The class holds no workbook data of its own apart from startP. Everything read lives in the
''' ExpPara lists of a FinRowItem, so what each Read and Transfer method sees depends on which row
''' is CurrentRowItem at the time it runs.
''' </summary>
Public Class QMX_Excel
    Inherits Std.LibFinCollect
    ''' <summary>
    ''' Start period last computed by GetPeriods. It is 1 until that method runs, and only
    ''' GetPeriods writes or reads it.
    ''' </summary>
    Private startP As Integer = 1

    ''' <summary>
    ''' The key constants name the seven lists kept in each row's ExpPara. GetAccounts creates all
    ''' of them empty, the Read and Add methods fill them, and the Transfer methods read them back,
    ''' so the same constant must be used at every one of these points.
    ''' </summary>
    Private Const VchList = "VchList"
    Private Const BalList = "BalList"
    Private Const FAList = "FAList"
    ''' <summary>
    ''' Holds the account codes that already have an entry in BalList. The foreign-currency,
    ''' quantity and voucher readers test it to decide whether to add a new Balance or update the
    ''' existing one.
    ''' </summary>
    Private Const TotalAccountCode = "TotalAccountCode"
    Private Const AccountList = "AccountList"
    Private Const ForeigncurrencyList = "ForeigncurrencyList"
    Private Const QtyBalList = "QtyBalList"

    ''' <summary>
    ''' Sets the source type to Excel 97-2003 with an empty user and password. It also registers an
    ''' *.xls search filter labelled 数据文件, used when the user selects the workbooks.
    ''' </summary>
    Protected Overrides Sub Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Excel_97_2003
        Me.CurrentMainConfig.ConnectParamter.User = ""
        Me.CurrentMainConfig.ConnectParamter.Password = ""

        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "*.xls", True))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return New List(Of Std.SearchParameter)
    End Function

    ''' <summary>
    ''' Builds the list of selectable company-year rows from every chosen workbook. Only sheets
    ''' whose name contains 余额, and not 数量 or 外币, count as balance sheets. A sheet yields a row only
    ''' when its title area names a company and a year can be found, either in the title cells or in
    ''' the file name. If no sheet qualifies, the method throws instead of returning an empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim datasource As New System.Collections.Generic.List(Of Std.FinRowItem)

        Dim companyList As New List(Of String)
        Dim row As Std.FinRowItem
        Dim year As Integer

        Dim company = ""

        GetAccounts = datasource

        ' Extended Properties HDR=NO makes the first sheet row come back as data rather than
        ' column names, so title and header text is found by scanning cell values. IMEX=1 reads
        ' mixed-type columns as text.
        CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")

        ' ConnectParamter.DataBase holds every selected file path joined with ";". Each Read
        ' method splits it again the same way and walks the files in that order.
        Dim list() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")

        For fIndex = 0 To list.Length - 1
            ' Derives a provider for the file at list(fIndex) from the main connection. Each
            ' file's sheets are then listed through that provider.
            CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.iDataBase, list(fIndex))

            Dim tbls As DataTable = CurrentMainConfig.MainConn.GetTables()

            Dim tName As String
            Dim iMonth As Integer

            ' A file with no sheets is skipped instead of ending the scan.
            If Core.Common.CheckEmpty(tbls) Then Continue For
            For tIndex = 0 To tbls.Rows.Count - 1
                tName = tbls.Rows(tIndex).Item("TABLE_NAME")

                ' Like is a wildcard match, so any sheet name containing 余额 passes this test. The
                ' next test then drops the quantity and foreign-currency variants, which have
                ' their own readers.
                If tName Like "*余额*" = False Then Continue For
                If tName.IndexOf("数量") > -1 OrElse tName.IndexOf("外币") > -1 Then Continue For

                ' Only the title rows are needed to identify company and year, so at most ten rows
                ' are fetched here. The full sheet is read later by ReadBal.
                CurrentMainConfig.MainConn.CommandText = "select Top 10 * from [" & tName & "]"
                Dim dt As DataTable = CurrentMainConfig.MainConn.GetDataTable

                ' Fewer than five rows is taken as not being a balance table. For example, a sheet
                ' with just a title and one header row is ignored.
                If Common.CheckEmpty(dt) = False AndAlso dt.Rows.Count >= 5 Then
                    company = ""
                    year = 0
                    iMonth = 0
                    For rIndex = 0 To dt.Rows.Count - 1

                        ' Company and period are only looked for in rows 0 to 5, which are the
                        ' title area.
                        If rIndex > 5 Then Exit For
                        For cIndex = 0 To dt.Columns.Count - 1
                            Dim cellValue As String = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString)
                            ' The first cell containing 编制单位 gives the company. The
                            ' full-width-colon prefix 编制单位： is stripped and the rest trimmed, so
                            ' the cell 编制单位：甲公司 yields 甲公司.
                            If company = "" AndAlso cellValue.IndexOf("编制单位") > -1 Then
                                company = cellValue.Replace("编制单位：", "").Trim
                            End If

                            ' A cell containing both 年 and 月 is read as a date stamp. The first
                            ' four characters give the year and characters 5–6 give the month. For
                            ' 2019年03月 this gives 2019 and 3. Val reads only leading digits, so
                            ' 2019年3月 also gives month 3 because Val("3月") is 3.
                            If year = 0 AndAlso cellValue.IndexOf("年") > -1 AndAlso cellValue.IndexOf("月") > -1 Then
                                year = Val(cellValue.Substring(0, 4))
                                iMonth = Val(cellValue.Substring(5, 2))
                            End If


                        Next
                    Next

                    ' A sheet with no company cell cannot be attributed to a row, so it is dropped
                    ' even when a year is present.
                    If company = "" Then Continue For

                    ' Fallback when no year cell was found: take four characters after 余额表_ in the
                    ' file name. For 科目余额表_2019 the marker starts at index 2, the length 10 passes
                    ' the ≥ 2+8 check, and Substring(6, 4) gives 2019. In this case iMonth stays
                    ' 0.
                    If year = 0 Then
                        Dim kn As String = System.IO.Path.GetFileNameWithoutExtension(list(fIndex))
                        If kn.IndexOf("余额表_") > -1 AndAlso kn.Length >= kn.IndexOf("余额表_") + 8 Then
                            year = kn.Substring(kn.IndexOf("余额表_") + 4, 4)
                        End If
                    End If

                    If year = 0 Then
                        Continue For
                    End If

                    ' Company and year are joined without a separator to form the duplicate key.
                    ' Only the first balance sheet per company-year creates a row, and its month
                    ' becomes the row's start period.
                    If companyList.Contains(company & year) Then
                        Continue For
                    End If
                    companyList.Add(company & year)

                    ' The month is kept in the row's ExpPara, so GetPeriods uses the month of the
                    ' row being processed.
                    row = New Std.FinRowItem
                    row.ExpPara.Add("StartPeriod", iMonth)
                    row.Code = ""
                    row.Name = company

                    row.CompanyName = company
                    ' Every list the later steps cast out of ExpPara is created here. This is why
                    ' CustomizeDataRow and the Transfer methods can cast without checking for
                    ' missing keys.
                    row.ExpPara.Add(VchList, New List(Of Vch))
                    row.ExpPara.Add(BalList, New List(Of Balance))
                    row.ExpPara.Add(FAList, New List(Of FA))
                    row.ExpPara.Add(TotalAccountCode, New List(Of String))
                    row.ExpPara.Add(AccountList, New List(Of Account))
                    row.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
                    row.ExpPara.Add(QtyBalList, New List(Of QtyBal))
                    ' YearEnd starts at 1 here. CustomizeDataRow sets it back to 0 when the row is
                    ' processed.
                    row.YearEnd = 1
                    row.Year = year

                    datasource.Add(row)
                End If
            Next
        Next
        ' The error text tells the user that no account balance table was found in the chosen
        ' files or that its format is wrong.
        If datasource.Count = 0 Then
            Throw New Exception("读取账套信息失败，选择文件中未发现科目余额表或格式有误！")
        End If
        Return datasource
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Each row covers exactly one year, the one GetAccounts found for it.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        GetYears = New List(Of Integer)
        GetYears.Add(CurrentRowItem.Year)
    End Function
    ''' <summary>
    ''' Returns the periods from the row's start month to 12. StartPeriod 3 gives 3, 4, … 12, which
    ''' is ten periods. StartPeriod 0 comes from a row whose year was taken from the file name. It
    ''' is treated as 1 and gives all twelve periods.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        GetPeriods = New List(Of Integer)
        startP = CType(CurrentRowItem.ExpPara("StartPeriod"), Integer)
        If startP = 0 Then startP = 1
        For i = startP To 12
            GetPeriods.Add(i)
        Next
    End Function

    ''' <summary>
    ''' Fills all ExpPara lists for the current row. The order of the Read calls matters.
    ''' ReadAccount comes first because every later reader looks accounts up with GetOutAccount.
    ''' ReadBal comes before the voucher, foreign-currency and quantity readers, because it adds
    ''' balances without checking TotalAccountCode, while those readers use that list to decide
    ''' between adding and merging.
    ''' </summary>
    Protected Overrides Sub CustomizeDataRow(ByRef r As Std.FinRowItem)
        MyBase.CustomizeDataRow(r)
        ' The current and start-of-use month are set to 1 and the year to the row's year. ReadVch
        ' then raises AcctInfo_CurrentMonth to the latest voucher month it sees.
        r.YearEnd = 0
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = r.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = r.Year

        ReadAccount()
        ReadBal()
        ReadVch()
        ReadFA()
        ReadForeigncurrency()
        ReadQtyBall()
        ' The account check runs only after all readers have finished. A workbook set without a
        ' chart of accounts therefore fails here, unless an earlier reader has already thrown.
        If CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Count = 0 Then
            Throw New Exception("选择文件中未发现科目表或格式有误！")
        End If
    End Sub

#Region "Balance"


    ''' <summary>
    ''' Loads the balance table for the current row's company and year into BalList. Sheets are
    ''' chosen the same way as in GetAccounts, but now all rows are read, and the sheet must match
    ''' CurrentRowItem. The column layout is found by header text. Processing ends at the first
    ''' matching sheet: after reading its rows, or straight away if any required header is missing.
    ''' </summary>
    Private Sub ReadBal()
        Dim tConn As Core.DataProvider
        Dim dictIndex As Dictionary(Of String, Integer)
        Dim tblList As DataTable
        Dim dt As DataTable

        Dim iYear As Integer
        Dim iPeriod As Integer

        Dim CompanyList As New List(Of String)
        Dim cellValue As String
        Dim periodCompany = ""

        Dim list() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")

        For fIndex = 0 To list.Length - 1
            ' The provider for each file is derived from MainConn, which GetAccounts created with
            ' the HDR=NO and IMEX=1 properties.
            tConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBase, list(fIndex))
            tblList = tConn.GetTables()

            Dim tName As String
            If Common.CheckEmpty(tblList) Then Continue For
            For tIndex = 0 To tblList.Rows.Count - 1
                tName = tblList.Rows(tIndex).Item("TABLE_NAME")

                If tName Like "*余额*" = False Then Continue For
                If tName.IndexOf("数量") > -1 OrElse tName.IndexOf("外币") > -1 Then Continue For

                tConn.CommandText = "select * from [" & tName & "]"
                dt = tConn.GetDataTable
                ' Fewer than four rows cannot hold titles, a header and data, so the sheet is
                ' skipped.
                If Core.Common.CheckEmpty(dt) OrElse dt.Rows.Count < 4 Then Continue For
                periodCompany = ""
                iYear = 0
                iPeriod = 0
                For rIndex = 0 To dt.Rows.Count - 1
                    If rIndex > 5 Then Exit For
                    For cIndex = 0 To dt.Columns.Count - 1
                        cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString)
                        If periodCompany = "" AndAlso cellValue.IndexOf("编制单位") > -1 Then
                            periodCompany = cellValue.Replace("编制单位：", "").Trim
                        End If

                        If iYear = 0 AndAlso cellValue.IndexOf("年") > -1 AndAlso cellValue.IndexOf("月") > -1 Then
                            iYear = Val(cellValue.Substring(0, 4))
                            iPeriod = Val(cellValue.Substring(5, 2))
                        End If
                    Next
                Next
                If periodCompany = "" Then Continue For
                ' Same file-name fallback as in GetAccounts: four characters after 余额表_, provided
                ' the name is long enough.
                If iYear = 0 Then
                    Dim kn As String = System.IO.Path.GetFileNameWithoutExtension(list(fIndex))
                    If kn.IndexOf("余额表_") > -1 AndAlso kn.Length >= kn.IndexOf("余额表_") + 8 Then
                        iYear = kn.Substring(kn.IndexOf("余额表_") + 4, 4)
                    End If
                End If
                If iYear = 0 Then Continue For
                ' Sheets from other companies or years belong to other rows and are passed over.
                ' This lets one set of files serve several rows.
                If periodCompany <> CurrentRowItem.CompanyName OrElse iYear <> CurrentRowItem.Year Then Continue For
                ' The key is company/year/period, so a second sheet for the same period is
                ' ignored. The list is local, so the check only applies within this call.
                If CompanyList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                CompanyList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)

                ' Every entry starts at -1, meaning not found. A value of -1 after the header scan
                ' marks a column the sheet lacks.
                dictIndex = New Dictionary(Of String, Integer)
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
                ' Headers are searched in rows 2 to 10. The scan stops on the row after the one
                ' that holds 期末余额, so every header on that same row is still recorded.
                For rIndex = 2 To dt.Rows.Count - 1
                    If rIndex > 10 Then Exit For
                    If dictIndex("E_C") <> -1 Then Exit For
                    For cIndex = 0 To dt.Columns.Count - 1
                        cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString).ToString.Trim
                        If cellValue = "科目编号" AndAlso dictIndex("AcctCode") = -1 Then dictIndex("AcctCode") = cIndex
                        If cellValue = "科目名称" AndAlso dictIndex("AcctName") = -1 Then dictIndex("AcctName") = cIndex
                        ' Each amount header spans a debit and a credit column. The header's own
                        ' column is taken as debit and the next column as credit. For example,
                        ' 期初余额 in column 3 maps B_D to 3 and B_C to 4.
                        If cellValue = "期初余额" AndAlso dictIndex("B_D") = -1 Then dictIndex("B_D") = cIndex : dictIndex("B_C") = cIndex + 1
                        If cellValue = "本期发生额" AndAlso dictIndex("D") = -1 Then dictIndex("D") = cIndex : dictIndex("C") = cIndex + 1
                        If cellValue = "期末余额" AndAlso dictIndex("E_D") = -1 Then dictIndex("E_D") = cIndex : dictIndex("E_C") = cIndex + 1
                        If cellValue = "本年累计发生额" AndAlso dictIndex("Y_D") = -1 Then dictIndex("Y_D") = cIndex : dictIndex("Y_C") = cIndex + 1
                    Next
                Next
                ' A missing required column ends the whole method, not just this sheet, so later
                ' sheets and files are not tried.
                If dictIndex("AcctCode") = -1 Then Return
                If dictIndex("AcctName") = -1 Then Return
                If dictIndex("B_D") = -1 Then Return
                If dictIndex("B_C") = -1 Then Return
                If dictIndex("D") = -1 Then Return
                If dictIndex("C") = -1 Then Return
                If dictIndex("E_D") = -1 Then Return
                If dictIndex("E_C") = -1 Then Return
                If dictIndex("Y_D") = -1 Then Return
                If dictIndex("Y_C") = -1 Then Return
                ' Data rows start at 2. Title and header rows that fall in this range are filtered
                ' out by AddBalRow's empty and 科目编号 checks.
                For rIndex = 2 To dt.Rows.Count - 1
                    AddBalRow(dictIndex, iPeriod, dt.Rows(rIndex))
                Next
                Return
            Next
        Next
    End Sub

    ''' <summary>
    ''' Turns one balance-sheet row into a Balance entry in BalList and records its account code in
    ''' TotalAccountCode. Rows whose code contains "_" carry project details. They are split into
    ''' the base account code plus up to six project code and name pairs, whose type codes come from
    ''' that account's listcode.
    ''' </summary>
    Private Sub AddBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        Dim balancAdd As Balance = Nothing
        ' Rows with no code or no name are blank, subtotal or title lines and are skipped.
        If Core.Common.FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString) = "" OrElse _
            Core.Common.FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString) = "" Then Return
        If Core.Common.FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString) = "科目编号" Then Return
        ' balancAdd starts as the default structure, so its AcctFrom is iBal (0). With on a local
        ' structure variable changes that variable itself, and the filled copy is added at the
        ' end.
        With balancAdd
            .IntPeriod = iPeriod

            .AcctCode = Core.Common.FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString)
            .AcctName = Core.Common.FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString)
            .B_D = Core.Common.FormatValue(dr.Item(dictIndex("B_D")), iDataFormat.iDouble)
            .B_C = Core.Common.FormatValue(dr.Item(dictIndex("B_C")), iDataFormat.iDouble)

            .D = Core.Common.FormatValue(dr.Item(dictIndex("D")), iDataFormat.iDouble)
            .C = Core.Common.FormatValue(dr.Item(dictIndex("C")), iDataFormat.iDouble)

            .E_D = Core.Common.FormatValue(dr.Item(dictIndex("E_D")), iDataFormat.iDouble)
            .E_C = Core.Common.FormatValue(dr.Item(dictIndex("E_C")), iDataFormat.iDouble)
            If dictIndex("Y_D") <> -1 Then .Y_D = Core.Common.FormatValue(dr.Item(dictIndex("Y_D")), iDataFormat.iDouble)
            If dictIndex("Y_C") <> -1 Then .Y_C = Core.Common.FormatValue(dr.Item(dictIndex("Y_C")), iDataFormat.iDouble)
            ' Example: code 1122_001_P01 with name 客户A_项目B splits into three code parts and two
            ' name parts. Code part i is paired with name part i-1, giving ProjCode1 001 / 客户A and
            ' ProjCode2 P01 / 项目B. The type codes come from account 1122's listcode. That account
            ' must be in the chart, with at least one type code per project segment.
            If .AcctCode.IndexOf("_") > -1 Then
                Dim acctName As String() = .AcctName.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)
                Dim acctCode As String() = .AcctCode.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)
                Dim aCol = GetOutAccount(.AcctCode.Substring(0, .AcctCode.IndexOf("_")))
                If acctCode.Length > 1 Then
                    .ProjTypeCode1 = aCol.listcode(0)
                    .ProjCode1 = acctCode(1)
                    .ProjName1 = acctName(0)
                End If

                If acctCode.Length > 2 Then
                    .ProjTypeCode2 = aCol.listcode(1)
                    .ProjCode2 = acctCode(2)
                    .ProjName2 = acctName(1)
                End If

                If acctCode.Length > 3 Then
                    .ProjTypeCode3 = aCol.listcode(2)
                    .ProjCode3 = acctCode(3)
                    .ProjName3 = acctName(2)
                End If

                If acctCode.Length > 4 Then
                    .ProjTypeCode4 = aCol.listcode(3)
                    .ProjCode4 = acctCode(4)
                    .ProjName4 = acctName(3)
                End If

                If acctCode.Length > 5 Then
                    .ProjTypeCode5 = aCol.listcode(4)
                    .ProjCode5 = acctCode(5)
                    .ProjName5 = acctName(4)
                End If

                If acctCode.Length > 6 Then
                    .ProjTypeCode6 = aCol.listcode(5)
                    .ProjCode6 = acctCode(6)
                    .ProjName6 = acctName(5)
                End If

                ' After the projects are taken out, the entry is filed under the base account with
                ' an empty name. Later readers merge on this base code.
                .AcctCode = acctCode(0)
                .AcctName = ""
            End If

            .FX_Acct_SFQMTH = 0
            .FX_Acct_SFSLHS = 0
            ' The quantity unit comes from the chart of accounts. A non-empty unit marks the
            ' account as quantity-tracked. An account not in the chart gives the default
            ' structure, whose empty unit leaves the flag at 0.
            Dim acctInfo As Account = GetOutAccount(.AcctCode)
            .FX_Acct_SLHSDW = acctInfo.sldw
            If acctInfo.sldw <> "" Then
                .FX_Acct_SFSLHS = 1
            End If
            .FX_Acct_WBBZ = ""
            ' The accumulated amount before this period is the year-to-date total minus the
            ' current period. For example, Y_D 500 and D 120 give FX_BAL_LJJF 380.
            If dictIndex("Y_D") <> -1 Then .FX_BAL_LJJF = .Y_D - .D Else .FX_BAL_LJJF = 0
            If dictIndex("Y_C") <> -1 Then .FX_BAL_LJDF = .Y_C - .C Else .FX_BAL_LJDF = 0
            .FX_BAL_YBQC = 0
            .FX_BAL_WBLJJF = 0
            .FX_BAL_WBLJDF = 0
            .FX_BAL_SLLJDF = 0
            .FX_BAL_SLLJJF = 0
            ' The code is recorded only once, even when several project rows share a base account.
            ' Every row is still added to BalList.
            If CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(.AcctCode) = False Then
                CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(.AcctCode)
            End If
            CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(balancAdd)
        End With
    End Sub
#End Region

#Region "Account"
    ''' <summary>
    ''' Loads the chart of accounts for the current company into AccountList. It uses the first
    ''' sheet, whose name contains 科目名称, that has a matching company and the four required headers.
    ''' The other readers depend on this list through GetOutAccount.
    ''' </summary>
    Private Sub ReadAccount()
        Dim tConn As Core.DataProvider
        Dim dictIndex As New Dictionary(Of String, Integer)

        Dim tblList As DataTable
        Dim dt As DataTable

        Dim cellValue As String
        Dim periodCompany = ""

        Dim list() As String = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For fIndex = 0 To list.Length - 1
            tConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBase, list(fIndex))
            tblList = tConn.GetTables()

            Dim tName As String
            If Core.Common.CheckEmpty(tblList) Then Continue For
            For tIndex = 0 To tblList.Rows.Count - 1
                tName = tblList.Rows(tIndex).Item("TABLE_NAME")
                ' Only sheets whose name contains 科目名称 are considered as account lists.
                If tName Like "*科目名称*" = False Then Continue For
                tConn.CommandText = "select * from [" & tName & "]"

                dt = tConn.GetDataTable
                If Core.Common.CheckEmpty(dt) OrElse dt.Rows.Count < 4 Then Continue For

                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("AcctCode", -1)
                dictIndex.Add("AcctName", -1)
                dictIndex.Add("AcctDC", -1)
                dictIndex.Add("AcctLB", -1)
                dictIndex.Add("FZHS", -1)
                dictIndex.Add("WB", -1)
                dictIndex.Add("SLDW", -1)
                ' Headers are searched from row 0 to row 10. Scanning stops on the row after the
                ' one holding 余额方向, so all headers on that row are still collected.
                For rIndex = 0 To dt.Rows.Count - 1
                    If rIndex > 10 Then Exit For
                    If dictIndex("AcctDC") <> -1 Then Exit For
                    For cIndex = 0 To dt.Columns.Count - 1
                        cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString).ToString.Trim
                        If cellValue = "编码" AndAlso dictIndex("AcctCode") = -1 Then
                            ' In this layout the company name is the cell directly above the 编码
                            ' header, taken whole and trimmed, without the 编制单位 stripping the
                            ' balance readers use.
                            If rIndex > 0 Then periodCompany = Core.Common.FormatValue(dt.Rows(rIndex - 1).Item(cIndex), iDataFormat.iString).ToString.Trim

                            dictIndex("AcctCode") = cIndex
                        End If
                        If cellValue = "名称" AndAlso dictIndex("AcctName") = -1 Then dictIndex("AcctName") = cIndex
                        If cellValue = "余额方向" AndAlso dictIndex("AcctDC") = -1 Then dictIndex("AcctDC") = cIndex
                        If cellValue = "类别" AndAlso dictIndex("AcctLB") = -1 Then dictIndex("AcctLB") = cIndex
                        If cellValue = "辅助核算" AndAlso dictIndex("FZHS") = -1 Then dictIndex("FZHS") = cIndex
                        If cellValue = "外币" AndAlso dictIndex("WB") = -1 Then dictIndex("WB") = cIndex
                        If cellValue = "数量单位" AndAlso dictIndex("SLDW") = -1 Then dictIndex("SLDW") = cIndex
                    Next
                Next
                ' Unlike ReadBal, a sheet that fails these checks is skipped with Continue For, so
                ' later sheets and files are still tried. Code, name, balance direction and
                ' category are required. The auxiliary accounting, currency and unit columns are
                ' optional and default to empty in AddAccountRow.
                If periodCompany <> CurrentRowItem.CompanyName Then Continue For
                If dictIndex("AcctCode") = -1 Then Continue For
                If dictIndex("AcctName") = -1 Then Continue For
                If dictIndex("AcctDC") = -1 Then Continue For
                If dictIndex("AcctLB") = -1 Then Continue For
                ' Rows are read from 0. AddAccountRow drops blank rows and any row whose code cell
                ' contains 编码, which covers the header row.
                For rIndex = 0 To dt.Rows.Count - 1
                    AddAccountRow(dictIndex, dt.Rows(rIndex))
                Next
                Return
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds one Account from a chart row. Its listcode is built from the comma-separated
    ''' auxiliary-accounting text, and its order decides which project type each "_" segment of a
    ''' balance code belongs to. The same order decides the AcctProjTypeCode columns in
    ''' TransferAccount.
    ''' </summary>
    Private Sub AddAccountRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow)
        Dim accountA As New Account
        If Core.Common.FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString) = "" OrElse _
            Core.Common.FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString) = "" Then Return
        ' IndexOf rather than an equality test, so any code cell that contains 编码 is treated as a
        ' header and skipped.
        If Core.Common.FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString).ToString.IndexOf("编码") > -1 Then Return

        With accountA
            .AcctCode = Core.Common.FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString)
            .AcctName = Core.Common.FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString)
            .AcctDC = Core.Common.FormatValue(dr.Item(dictIndex("AcctDC")), iDataFormat.iString)
            If dictIndex("FZHS") <> -1 Then .fzhs = Core.Common.FormatValue(dr.Item(dictIndex("FZHS")), iDataFormat.iString) Else .fzhs = ""
            If dictIndex("WB") <> -1 Then .wb = Core.Common.FormatValue(dr.Item(dictIndex("WB")), iDataFormat.iString) Else .wb = ""
            If dictIndex("SLDW") <> -1 Then .sldw = Core.Common.FormatValue(dr.Item(dictIndex("SLDW")), iDataFormat.iString) Else .sldw = ""
            .AcctLB = Core.Common.FormatValue(dr.Item(dictIndex("AcctLB")), iDataFormat.iString)
            .listcode = New List(Of String)

            ' Each listed name is mapped to a fixed type code by position in the two arrays. For
            ' example, 客户,部门 gives KH then BM. A name not in the array reaches the last iteration
            ' without a match and adds ZDY, and ZDY is added at most once.
            If .fzhs <> "" Then
                Dim zierName As String() = {"往来单位", "职员", "客户", "供应商", "项目", "部门", "存货"}
                Dim zierCode As String() = {"WLDW", "ZY", "KH", "GYS", "XM", "BM", "CH"}
                Dim fnarr() As String = Split(.fzhs, ",")
                For index = 0 To fnarr.Length - 1
                    For cindex = 0 To zierName.Length - 1
                        If fnarr(index) = zierName(cindex) Then
                            If Not .listcode.Contains(zierCode(cindex)) Then
                                .listcode.Add(zierCode(cindex))
                                GoTo _CONTINUE
                            End If
                        End If
                        If cindex = zierName.Length - 1 Then
                            If Not .listcode.Contains("ZDY") Then
                                .listcode.Add("ZDY")
                                GoTo _CONTINUE
                            End If
                        End If
                    Next
_CONTINUE:
                Next
            End If
            ' The filled copy of the structure is added, so later changes to accountA would not
            ' reach the list.
            CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Add(accountA)
        End With
    End Sub
#End Region

#Region "Foreigncurrency"

    ''' <summary>
    ''' Reads foreign-currency balance tables for the current row. For each account it stores a
    ''' Foreigncurrency entry and either creates a Balance tagged iWB or adds the currency figures
    ''' to the existing Balance. Only files whose name contains 外币余额表 are opened. Every sheet in
    ''' them is tried, with the same title, company, year and period rules as ReadBal.
    ''' </summary>
    Private Sub ReadForeigncurrency()
        Dim tConn As Core.DataProvider
        Dim dictIndex As Dictionary(Of String, Integer)
        Dim tblList As DataTable
        Dim dt As DataTable

        Dim iYear As Integer
        Dim iPeriod As Integer

        Dim CompanyList As New List(Of String)
        Dim cellValue As String
        Dim periodCompany = ""

        Dim list() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")

        For fIndex = 0 To list.Length - 1
            Dim kntname = System.IO.Path.GetFileNameWithoutExtension(list(fIndex))
            If kntname.IndexOf("外币余额表") = -1 Then Continue For

            tConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBase, list(fIndex))
            tblList = tConn.GetTables()

            Dim tName As String

            If Common.CheckEmpty(tblList) Then Continue For
            For tIndex = 0 To tblList.Rows.Count - 1
                tName = tblList.Rows(tIndex).Item("TABLE_NAME")
                ' No sheet-name filter applies here. The file-name test above is the only
                ' selection, so every sheet in such a file goes through the title checks.
                tConn.CommandText = "select * from [" & tName & "]"
                dt = tConn.GetDataTable

                If Common.CheckEmpty(dt) = False AndAlso dt.Rows.Count >= 4 Then
                    periodCompany = ""
                    iYear = 0
                    iPeriod = 0
                    For rIndex = 0 To dt.Rows.Count - 1

                        If rIndex > 5 Then Exit For
                        For cIndex = 0 To dt.Columns.Count - 1
                            cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString)
                            If periodCompany = "" AndAlso cellValue.IndexOf("编制单位") > -1 Then
                                periodCompany = cellValue.Replace("编制单位：", "").Trim
                            End If

                            If iYear = 0 AndAlso cellValue.IndexOf("年") > -1 AndAlso cellValue.IndexOf("月") > -1 Then
                                iYear = Val(cellValue.Substring(0, 4))
                                iPeriod = Val(cellValue.Substring(5, 2))
                            End If
                        Next
                    Next

                    If periodCompany = "" Then Continue For
                    ' The marker 外币余额表_ is six characters long. For 外币余额表_2019 the length 10
                    ' passes the ≥ 0+10 check and Substring(6, 4) gives 2019.
                    If iYear = 0 Then
                        Dim kn As String = System.IO.Path.GetFileNameWithoutExtension(list(fIndex))
                        If kn.IndexOf("外币余额表_") > -1 AndAlso kn.Length >= kn.IndexOf("外币余额表_") + 10 Then
                            iYear = kn.Substring(kn.IndexOf("外币余额表_") + 6, 4)
                        End If
                    End If

                    If iYear = 0 Then Continue For
                    If periodCompany <> CurrentRowItem.CompanyName OrElse iYear <> CurrentRowItem.Year Then Continue For
                    If CompanyList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                    CompanyList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)

                    ' For these headers, each stored column is the first of four adjacent columns.
                    ' AddReadForeigncurrencyRow reads the header column and the next three.
                    dictIndex = New Dictionary(Of String, Integer)
                    dictIndex.Add("KMDM", -1)
                    dictIndex.Add("KMMC", -1)
                    dictIndex.Add("BZ", -1)
                    dictIndex.Add("QCJFYB", -1)
                    dictIndex.Add("BQJFYB", -1)
                    dictIndex.Add("BNJFYBLJ", -1)
                    dictIndex.Add("QMJFYB", -1)
                    ' The scan stops on the row after the one holding 期末余额, within rows 2 to 10. A
                    ' missing header then returns from the whole method.
                    For rIndex = 2 To dt.Rows.Count - 1
                        If rIndex > 10 Then Exit For
                        If dictIndex("QMJFYB") <> -1 Then Exit For
                        For cIndex = 0 To dt.Columns.Count - 1
                            cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString).ToString.Trim
                            If cellValue = "科目编号" AndAlso dictIndex("KMDM") = -1 Then dictIndex("KMDM") = cIndex
                            If cellValue = "科目名称" AndAlso dictIndex("KMMC") = -1 Then dictIndex("KMMC") = cIndex
                            If cellValue = "币种" AndAlso dictIndex("BZ") = -1 Then dictIndex("BZ") = cIndex
                            If cellValue = "期初余额" AndAlso dictIndex("QCJFYB") = -1 Then dictIndex("QCJFYB") = cIndex
                            If cellValue = "本期发生额" AndAlso dictIndex("BQJFYB") = -1 Then dictIndex("BQJFYB") = cIndex
                            If cellValue = "期末余额" AndAlso dictIndex("QMJFYB") = -1 Then dictIndex("QMJFYB") = cIndex
                            If cellValue = "本年累计发生额" AndAlso dictIndex("BNJFYBLJ") = -1 Then dictIndex("BNJFYBLJ") = cIndex
                        Next
                    Next
                    If dictIndex("KMDM") = -1 Then Return
                    If dictIndex("KMMC") = -1 Then Return
                    If dictIndex("BZ") = -1 Then Return
                    If dictIndex("QCJFYB") = -1 Then Return
                    If dictIndex("BQJFYB") = -1 Then Return
                    If dictIndex("BNJFYBLJ") = -1 Then Return
                    If dictIndex("QMJFYB") = -1 Then Return
                    For rIndex = 2 To dt.Rows.Count - 1
                        AddReadForeigncurrencyRow(dictIndex, iPeriod, dt.Rows(rIndex))
                    Next
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Maps one foreign-currency row to a Foreigncurrency entry and updates BalList. If the account
    ''' is not yet in TotalAccountCode, a new iWB Balance is built from the opening and year-to-date
    ''' figures. Otherwise, the first Balance with the same code gets the currency figures added to
    ''' it.
    ''' </summary>
    Private Sub AddReadForeigncurrencyRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        Dim foreigncurrencyAdd As Foreigncurrency = Nothing
        Dim bb As Balance = Nothing
        If Core.Common.FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "" OrElse _
            Core.Common.FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString) = "" Then Return
        If Core.Common.FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "科目编号" Then Return
        With foreigncurrencyAdd
            .IntPeriod = iPeriod
            .KMDM = Core.Common.FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString)
            .KMMC = Core.Common.FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString)
            .BZ = Core.Common.FormatValue(dr.Item(dictIndex("BZ")), iDataFormat.iString)
            .QCJFYB = Core.Common.FormatValue(dr.Item(dictIndex("QCJFYB")), iDataFormat.iDouble)
            ' Each group is four consecutive cells read in the field order of its group. For
            ' example, with 期初余额 in column 4, columns 4, 5, 6 and 7 fill QCJFYB, QCJFBWB, QCDFYB
            ' and QCDFBWB.
            .QCJFBWB = Core.Common.FormatValue(dr.Item(dictIndex("QCJFYB") + 1), iDataFormat.iDouble)
            .QCDFYB = Core.Common.FormatValue(dr.Item(dictIndex("QCJFYB") + 2), iDataFormat.iDouble)
            .QCDFBWB = Core.Common.FormatValue(dr.Item(dictIndex("QCJFYB") + 3), iDataFormat.iDouble)

            .BQJFYB = Core.Common.FormatValue(dr.Item(dictIndex("BQJFYB")), iDataFormat.iDouble)
            .BQJFBWB = Core.Common.FormatValue(dr.Item(dictIndex("BQJFYB") + 1), iDataFormat.iDouble)
            .BQDFYB = Core.Common.FormatValue(dr.Item(dictIndex("BQJFYB") + 2), iDataFormat.iDouble)
            .BQDFBWB = Core.Common.FormatValue(dr.Item(dictIndex("BQJFYB") + 3), iDataFormat.iDouble)

            If dictIndex("BNJFYBLJ") <> -1 Then
                .BNJFYBLJ = Core.Common.FormatValue(dr.Item(dictIndex("BNJFYBLJ")), iDataFormat.iDouble)
                .BNJFBWBLJ = Core.Common.FormatValue(dr.Item(dictIndex("BNJFYBLJ") + 1), iDataFormat.iDouble)
                .BNDFYBLJ = Core.Common.FormatValue(dr.Item(dictIndex("BNJFYBLJ") + 2), iDataFormat.iDouble)
                .BNDFBNWLJ = Core.Common.FormatValue(dr.Item(dictIndex("BNJFYBLJ") + 3), iDataFormat.iDouble)
            End If

            .QMJFYB = Core.Common.FormatValue(dr.Item(dictIndex("QMJFYB")), iDataFormat.iDouble)
            .QMJFBWB = Core.Common.FormatValue(dr.Item(dictIndex("QMJFYB") + 1), iDataFormat.iDouble)
            .QMDFYB = Core.Common.FormatValue(dr.Item(dictIndex("QMJFYB") + 2), iDataFormat.iDouble)
            .QMDFBWB = Core.Common.FormatValue(dr.Item(dictIndex("QMJFYB") + 3), iDataFormat.iDouble)

            ' A new Balance carries the opening amounts from the second and fourth opening cells
            ' in B_D and B_C, and from the first and third in B_WB_D and B_WB_C. Its period
            ' movement is zero.
            If CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(.KMDM) = False Then
                bb = New Balance(AcctFrom.iWB)
                bb.IntPeriod = 0
                bb.AcctCode = .KMDM
                bb.AcctName = .KMMC
                bb.B_D = .QCJFBWB
                bb.B_C = .QCDFBWB
                bb.D = 0
                bb.C = 0
                bb.E_D = 0
                bb.E_C = 0
                bb.B_Num = 0
                bb.B_WB_D = .QCJFYB
                bb.B_WB_C = .QCDFYB
                bb.FX_Acct_SFQMTH = 0
                bb.FX_Acct_SFSLHS = 0
                bb.FX_Acct_SLHSDW = ""

                bb.FX_Acct_WBBZ = .BZ
                If dictIndex("BNJFYBLJ") <> -1 Then
                    ' Accumulated figures before this period are the year-to-date group minus the
                    ' current-period group, for example 900 − 150 = 750. They are computed only
                    ' when the year-to-date header was found.
                    bb.FX_BAL_LJJF = .BNJFBWBLJ - .BQJFBWB
                    bb.FX_BAL_LJDF = .BNDFBNWLJ - .BQDFBWB
                    bb.FX_BAL_WBLJJF = .BNJFYBLJ - .BQJFYB
                    bb.FX_BAL_WBLJDF = .BNDFYBLJ - .BQDFYB
                Else
                    bb.FX_BAL_LJJF = 0
                    bb.FX_BAL_LJDF = 0
                    bb.FX_BAL_WBLJJF = 0
                    bb.FX_BAL_WBLJDF = 0
                End If

                ' Whichever opening side is positive is used: the credit side if above zero,
                ' otherwise the debit side. For example, QCDFYB 0 and QCJFYB 200 give 200.
                bb.FX_BAL_YBQC = IIf(.QCDFYB > 0, .QCDFYB, .QCJFYB)
                bb.FX_BAL_SLLJDF = 0
                bb.FX_BAL_SLLJJF = 0
                bb.ProjCode1 = ""
                bb.ProjName1 = ""
                bb.ProjCode2 = ""
                bb.ProjName2 = ""
                bb.ProjCode3 = ""
                bb.ProjName3 = ""
                bb.ProjCode4 = ""
                bb.ProjName4 = ""
                bb.ProjCode5 = ""
                bb.ProjName5 = ""
                bb.ProjCode6 = ""
                bb.ProjName6 = ""
                CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bb)
                ' The code is recorded so that a later row with the same account, here or in
                ' ReadQtyBall or ReadVch, updates this entry instead of adding a second one.
                CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bb.AcctCode)
            Else
                ' Balance is a structure, so bb is a copy of the list element. The element is
                ' written back with lt(cIndex) = bb after it is changed.
                Dim lt As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
                Dim cIndex As Integer

                Dim cBal As Balance
                For cIndex = 0 To lt.Count - 1
                    cBal = lt(cIndex)
                    If cBal.AcctCode = .KMDM Then
                        bb = lt(cIndex)
                        Exit For
                    End If
                Next
                ' bb starts as the default structure. If no element matches, its AcctCode is
                ' Nothing, which VB compares as equal to "", so nothing is written back.
                If bb.AcctCode <> "" Then
                    bb.B_WB_D = .QCJFYB
                    bb.B_WB_C = .QCDFYB
                    bb.FX_Acct_WBBZ = .BZ
                    If dictIndex("BNJFYBLJ") <> -1 Then
                        bb.FX_BAL_WBLJJF = .BNJFYBLJ - .BQJFYB
                        bb.FX_BAL_WBLJDF = .BNDFYBLJ - .BQDFYB
                    Else
                        bb.FX_BAL_WBLJJF = 0
                        bb.FX_BAL_WBLJDF = 0
                    End If
                    lt(cIndex) = bb
                    CurrentRowItem.ExpPara(BalList) = lt
                End If
            End If

            CType(CurrentRowItem.ExpPara(ForeigncurrencyList), List(Of Foreigncurrency)).Add(foreigncurrencyAdd)
        End With
    End Sub
#End Region

#Region "数量金额总账读取数量"
    ''' <summary>
    ''' Reads quantity-and-amount ledgers for the current row into QtyBalList and adds quantity data
    ''' to BalList. Only files whose name contains 数量金额总账 are opened, and every sheet in them is
    ''' tried. Company, year and period are found as in the other balance readers, but the file-name
    ''' year fallback differs. The first sheet that passes the checks ends the method.
    ''' </summary>
    Private Sub ReadQtyBall()
        Dim tConn As Core.DataProvider
        Dim dictIndex As Dictionary(Of String, Integer)
        Dim tblList As DataTable
        Dim dt As DataTable

        Dim iYear As Integer
        Dim iPeriod As Integer

        Dim CompanyList As New List(Of String)
        Dim cellValue As String
        Dim periodCompany = ""

        Dim list() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")

        For fIndex = 0 To list.Length - 1

            Dim kntname = System.IO.Path.GetFileNameWithoutExtension(list(fIndex))
            If kntname.IndexOf("数量金额总账") = -1 Then Continue For

            tConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBase, list(fIndex))
            tblList = tConn.GetTables()

            Dim tName As String

            If Common.CheckEmpty(tblList) Then Continue For
            For tIndex = 0 To tblList.Rows.Count - 1
                tName = tblList.Rows(tIndex).Item("TABLE_NAME")
                tConn.CommandText = "select * from [" & tName & "]"
                dt = tConn.GetDataTable

                If Common.CheckEmpty(dt) = False AndAlso dt.Rows.Count >= 4 Then
                    periodCompany = ""
                    iYear = 0
                    iPeriod = 0
                    For rIndex = 0 To dt.Rows.Count - 1

                        If rIndex > 5 Then Exit For
                        For cIndex = 0 To dt.Columns.Count - 1
                            cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString)
                            If periodCompany = "" AndAlso cellValue.IndexOf("编制单位") > -1 Then
                                periodCompany = cellValue.Replace("编制单位：", "").Trim
                            End If

                            If iYear = 0 AndAlso cellValue.IndexOf("年") > -1 AndAlso cellValue.IndexOf("月") > -1 Then
                                iYear = Val(cellValue.Substring(0, 4))
                                iPeriod = Val(cellValue.Substring(5, 2))
                            End If
                        Next
                    Next

                    If periodCompany = "" Then Continue For
                    If iYear = 0 Then
                        Dim kn As String = System.IO.Path.GetFileNameWithoutExtension(list(fIndex))
                        ' The fallback year here is the first four characters of the file name,
                        ' provided the name contains 数量金额总账_ and is longer than 13 characters. For
                        ' example, 2019年数量金额总账_明细 (14 characters) gives 2019.
                        If kn.IndexOf("数量金额总账_") > -1 AndAlso kn.Length > 13 Then
                            iYear = kn.Substring(0, 4)
                        End If
                    End If

                    If iYear = 0 Then Continue For
                    If periodCompany <> CurrentRowItem.CompanyName OrElse iYear <> CurrentRowItem.Year Then Continue For
                    If CompanyList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                    CompanyList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)
                    dictIndex = New Dictionary(Of String, Integer)
                    dictIndex.Add("KMDM", -1)
                    dictIndex.Add("KMMC", -1)
                    dictIndex.Add("JLDW", -1)
                    dictIndex.Add("QCSL", -1)
                    dictIndex.Add("BQJF", -1)
                    dictIndex.Add("BQDF", -1)
                    dictIndex.Add("QMSL", -1)
                    dictIndex.Add("BNLJJF", -1)
                    dictIndex.Add("BNLJDF", -1)
                    ' The header search starts at row 1. The two year-to-date headers are matched
                    ' by IndexOf, so labels with extra text still count. All nine headers are
                    ' required before any row is read.
                    For rIndex = 1 To dt.Rows.Count - 1
                        If rIndex > 10 Then Exit For
                        If dictIndex("QMSL") <> -1 Then Exit For
                        For cIndex = 0 To dt.Columns.Count - 1
                            cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString).ToString.Trim
                            If cellValue = "科目编号" AndAlso dictIndex("KMDM") = -1 Then dictIndex("KMDM") = cIndex
                            If cellValue = "科目名称" AndAlso dictIndex("KMMC") = -1 Then dictIndex("KMMC") = cIndex
                            If cellValue = "单位" AndAlso dictIndex("JLDW") = -1 Then dictIndex("JLDW") = cIndex
                            If cellValue = "期初余额" AndAlso dictIndex("QCSL") = -1 Then dictIndex("QCSL") = cIndex
                            If cellValue = "本期借方" AndAlso dictIndex("BQJF") = -1 Then dictIndex("BQJF") = cIndex
                            If cellValue = "本期贷方" AndAlso dictIndex("BQDF") = -1 Then dictIndex("BQDF") = cIndex
                            If cellValue = "期末余额" AndAlso dictIndex("QMSL") = -1 Then dictIndex("QMSL") = cIndex
                            If cellValue.IndexOf("本年累计借方") > -1 AndAlso dictIndex("BNLJJF") = -1 Then dictIndex("BNLJJF") = cIndex
                            If cellValue.IndexOf("本年累计贷方") > -1 AndAlso dictIndex("BNLJDF") = -1 Then dictIndex("BNLJDF") = cIndex
                        Next
                    Next
                    If dictIndex("KMDM") = -1 Then Return
                    If dictIndex("KMMC") = -1 Then Return
                    If dictIndex("JLDW") = -1 Then Return
                    If dictIndex("QCSL") = -1 Then Return
                    If dictIndex("BQJF") = -1 Then Return
                    If dictIndex("BQDF") = -1 Then Return
                    If dictIndex("BNLJJF") = -1 Then Return
                    If dictIndex("BNLJDF") = -1 Then Return
                    If dictIndex("QMSL") = -1 Then Return
                    ' Data starts at row 3. Repeated header lines are dropped by the 科目编号 check in
                    ' AddReadQtyBallRow.
                    For rIndex = 3 To dt.Rows.Count - 1
                        AddReadQtyBallRow(dictIndex, iPeriod, dt.Rows(rIndex))
                    Next
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds one QtyBal from a ledger row and updates BalList. Rows for a new account create a
    ''' Balance tagged iQty. For an account already present, only the quantity fields of the first
    ''' matching Balance are updated.
    ''' </summary>
    Private Sub AddReadQtyBallRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)

        Dim existBalance As Balance = Nothing
        Dim qtyBalAdd As QtyBal = Nothing

        If Core.Common.FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "" OrElse _
           Core.Common.FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString) = "" Then Return
        If Core.Common.FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "科目编号" Then Return

        ' Codes containing "_" are project sub-rows. They are skipped, so quantities are kept per
        ' base account only.
        If Core.Common.FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString).ToString.Contains("_") Then Return
        With qtyBalAdd
            .IntPeriod = iPeriod
            .KMDM = Core.Common.FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString)
            .KMMC = Core.Common.FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString)
            .JLDW = Core.Common.FormatValue(dr.Item(dictIndex("JLDW")), iDataFormat.iString)
            ' In the opening and closing groups, the header column holds the direction text and
            ' the next columns hold quantity (+1), unit price (+2) and amount (+3). For example, 借
            ' in the header column with 800 at +3 gives QCJF 800 and QCDF 0. 平 or any other text
            ' leaves both at 0.
            .QCSL = Core.Common.FormatValue(dr.Item(dictIndex("QCSL") + 1), iDataFormat.iDouble)
            .QCDJ = Core.Common.FormatValue(dr.Item(dictIndex("QCSL") + 2), iDataFormat.iDouble)
            .QCJF = 0
            .QCDF = 0
            Dim QCJD As String = Core.Common.FormatValue(dr.Item(dictIndex("QCSL")), iDataFormat.iString)
            Select Case QCJD
                Case "平"
                Case "借"
                    .QCJF = Core.Common.FormatValue(dr.Item(dictIndex("QCSL") + 3), iDataFormat.iDouble)
                    .QCDF = 0
                Case "贷"
                    .QCJF = 0
                    .QCDF = Core.Common.FormatValue(dr.Item(dictIndex("QCSL") + 3), iDataFormat.iDouble)
            End Select
            ' For the period and year-to-date groups, the header column is the quantity and the
            ' column two to its right is the amount.
            .BQRKSL = Core.Common.FormatValue(dr.Item(dictIndex("BQJF")), iDataFormat.iDouble)
            .BQRKJE = Core.Common.FormatValue(dr.Item(dictIndex("BQJF") + 2), iDataFormat.iDouble)
            .BQCKSL = Core.Common.FormatValue(dr.Item(dictIndex("BQDF")), iDataFormat.iDouble)
            .BQCKJE = Core.Common.FormatValue(dr.Item(dictIndex("BQDF") + 2), iDataFormat.iDouble)
            If dictIndex("BNLJJF") <> -1 Then
                .BNRKSL = Core.Common.FormatValue(dr.Item(dictIndex("BNLJJF")), iDataFormat.iDouble)
                .BNRKJE = Core.Common.FormatValue(dr.Item(dictIndex("BNLJJF") + 2), iDataFormat.iDouble)
            End If

            If dictIndex("BNLJDF") <> -1 Then
                .BNCKSL = Core.Common.FormatValue(dr.Item(dictIndex("BNLJDF")), iDataFormat.iDouble)
                .BNCKJE = Core.Common.FormatValue(dr.Item(dictIndex("BNLJDF") + 2), iDataFormat.iDouble)
            End If
            .QMSL = Core.Common.FormatValue(dr.Item(dictIndex("QMSL") + 1), iDataFormat.iDouble)
            .QMDJ = Core.Common.FormatValue(dr.Item(dictIndex("QMSL") + 2), iDataFormat.iDouble)
            .QMJF = 0
            .QMDF = 0
            Dim QMJFD As String = Core.Common.FormatValue(dr.Item(dictIndex("QMSL")), iDataFormat.iString)
            Select Case QMJFD
                Case "平"
                Case "借"
                    .QMJF = Core.Common.FormatValue(dr.Item(dictIndex("QMSL") + 3), iDataFormat.iDouble)
                    .QMDF = 0
                Case "贷"
                    .QMJF = 0
                    .QMDF = Core.Common.FormatValue(dr.Item(dictIndex("QMSL") + 3), iDataFormat.iDouble)
            End Select
            ' A new quantity Balance takes its opening debit or credit from the direction-split
            ' amount, its opening quantity from QCSL, and its unit from the sheet's unit column.
            If CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(.KMDM) = False Then
                existBalance = New Balance(AcctFrom.iQty)
                existBalance.IntPeriod = 0
                existBalance.AcctCode = .KMDM
                existBalance.AcctName = .KMMC
                existBalance.B_D = .QCJF
                existBalance.B_C = .QCDF
                existBalance.D = 0
                existBalance.C = 0
                existBalance.E_D = 0
                existBalance.E_C = 0
                existBalance.B_WB_D = 0
                existBalance.B_WB_C = 0
                existBalance.B_Num = .QCSL
                existBalance.FX_Acct_SFQMTH = 0
                existBalance.FX_Acct_SFSLHS = 1
                existBalance.FX_Acct_SLHSDW = .JLDW
                existBalance.FX_Acct_WBBZ = ""
                If dictIndex("BNLJJF") <> -1 Or dictIndex("BNLJDF") <> -1 Then
                    ' Accumulated values before this period are year-to-date minus current period.
                    ' For example, BNRKJE 1000 and BQRKJE 300 give FX_BAL_LJJF 700.
                    existBalance.FX_BAL_LJJF = .BNRKJE - .BQRKJE
                    existBalance.FX_BAL_LJDF = .BNCKJE - .BQCKJE
                    existBalance.FX_BAL_SLLJJF = .BNRKSL - .BQRKSL
                    existBalance.FX_BAL_SLLJDF = .BNCKSL - .BQCKSL
                Else
                    existBalance.FX_BAL_LJJF = 0
                    existBalance.FX_BAL_LJDF = 0
                    existBalance.FX_BAL_SLLJJF = 0
                    existBalance.FX_BAL_SLLJDF = 0
                End If
                existBalance.FX_BAL_YBQC = 0
                existBalance.FX_BAL_WBLJJF = 0
                existBalance.FX_BAL_WBLJDF = 0
                existBalance.ProjCode1 = ""
                existBalance.ProjName1 = ""
                existBalance.ProjCode2 = ""
                existBalance.ProjName2 = ""
                existBalance.ProjCode3 = ""
                existBalance.ProjName3 = ""
                existBalance.ProjCode4 = ""
                existBalance.ProjName4 = ""
                existBalance.ProjCode5 = ""
                existBalance.ProjName5 = ""
                existBalance.ProjCode6 = ""
                existBalance.ProjName6 = ""
                CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(existBalance)
                CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(existBalance.AcctCode)
            Else
                ' Balance is a structure, so the matching element is copied, changed and stored
                ' back at the same index.
                Dim lt As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
                Dim cIndex As Integer

                Dim cBal As Balance
                For cIndex = 0 To lt.Count - 1
                    cBal = lt(cIndex)
                    If cBal.AcctCode = .KMDM Then
                        existBalance = lt(cIndex)
                        Exit For
                    End If
                Next
                If existBalance.AcctCode <> "" Then
                    ' When merging, the unit comes from the chart of accounts, not from the
                    ' sheet's unit column as for a new entry. An account missing from the chart
                    ' therefore leaves the unit empty.
                    Dim m_acct As Account = GetOutAccount(existBalance.AcctCode)
                    existBalance.B_Num = .QCSL
                    existBalance.FX_Acct_SFSLHS = 1
                    existBalance.FX_Acct_SLHSDW = m_acct.sldw
                    If dictIndex("BNLJJF") <> -1 Or dictIndex("BNLJDF") <> -1 Then
                        existBalance.FX_BAL_SLLJJF = .BNRKSL - .BQRKSL
                        existBalance.FX_BAL_SLLJDF = .BNCKSL - .BQCKSL
                    Else
                        existBalance.FX_BAL_SLLJJF = 0
                        existBalance.FX_BAL_SLLJDF = 0
                    End If
                    lt(cIndex) = existBalance
                    CurrentRowItem.ExpPara(BalList) = lt
                End If
            End If
            CType(CurrentRowItem.ExpPara(QtyBalList), List(Of QtyBal)).Add(qtyBalAdd)
        End With
    End Sub
    ''' <summary>
    ''' One row of a quantity ledger as read by AddReadQtyBallRow. TransferBalance reads the
    ''' quantities from the Balance entries built from it, not from this list.
    ''' </summary>
    Public Structure QtyBal
        Public IntPeriod As Integer
        Public KMDM As String '科目代码
        Public KMMC As String '科目名称
        Public JLDW As String '计量单位
        Public QCSL As Double '期初余额 数量
        Public QCDJ As Double '期初余额 单价
        Public QCJF As Double '期初余额 借方数量
        Public QCDF As Double '期初余额 贷方数量
        Public BQRKSL As Double '本期发生额 入库数量
        Public BQRKJE As Double '本期发生额 入库金额
        Public BQCKSL As Double '本期发生额 出库数量
        Public BQCKJE As Double '本期发生额 出库金额
        Public BNRKSL As Double '本年累计入库数量
        Public BNRKJE As Double '本年累计入库金额
        Public BNCKSL As Double '本年累计出库数量
        Public BNCKJE As Double '本年累计出库金额
        Public QMSL As Double '期末数量
        Public QMDJ As Double '期末单价
        Public QMJF As Double '期末借方数量
        Public QMDF As Double '期末贷方数量
    End Structure
#End Region


#Region "Vouchers"

    ''' <summary>
    ''' Reads voucher lines from every sheet whose name contains 凭证, or from any sheet of a file
    ''' whose path contains 凭证. A sheet counts only when row 0, column 2 holds 凭证号. Unlike the
    ''' balance readers it checks neither company nor year, and it reads every qualifying sheet.
    ''' </summary>
    Private Sub ReadVch()
        Dim tConn As Core.DataProvider
        Dim tblList As DataTable
        Dim dt As DataTable

        Dim CompanyList As New List(Of String)

        Dim list() As String = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")

        For fIndex = 0 To list.Length - 1
            tConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBase, list(fIndex))
            tblList = tConn.GetTables()

            Dim tName As String

            If Common.CheckEmpty(tblList) Then Continue For
            For tIndex = 0 To tblList.Rows.Count - 1

                tName = tblList.Rows(tIndex).Item("TABLE_NAME")
                If tName Like "*凭证*" OrElse list(fIndex).IndexOf("凭证") > -1 Then
                Else
                    Continue For
                End If
                tConn.CommandText = "select * from [" & tName & "]"
                dt = tConn.GetDataTable

                If Core.Common.CheckEmpty(dt) OrElse dt.Rows.Count < 3 Then Continue For
                ' Row 0 is the sheet's first row because of HDR=NO. Core.Common.OnlyText is
                ' applied to the cell before it is compared, and the test uses the fixed column
                ' index 2.
                If Core.Common.OnlyText(dt.Rows(0).Item(2).ToString) <> "凭证号" Then Continue For
                CompanyList.Add(tName)
                ' Data starts at row 1. AddVchRow drops blank lines and repeated header rows
                ' itself.
                For rIndex = 1 To dt.Rows.Count - 1
                    AddVchRow(dt.Rows(rIndex))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Maps one voucher row, by fixed column positions, to a Vch entry in VchList. If the account
    ''' is not yet in TotalAccountCode, a Balance tagged iVch is added, with this line's debit and
    ''' credit as period movement and zero opening.
    ''' </summary>
    Private Sub AddVchRow(ByVal dr As DataRow)
        Dim ptLine As Integer
        ' A row needs a date in column 0 and an account code in column 6. Anything else is a blank
        ' or continuation line and is skipped.
        If Core.Common.FormatValue(dr.Item(0), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr.Item(6), iDataFormat.iString) = "" Then Exit Sub
        ' ptLine 1 marks a repeated header row, whose column 2 reads 凭证号. Only ptLine 0 rows
        ' produce a voucher line.
        If Core.Common.FormatValue(dr.Item(2), iDataFormat.iString) <> "凭证号" Then
            ptLine = 0
        Else
            ptLine = 1
        End If
        Dim tempFAccount As Account
        Dim aBalance As Balance
        Dim iMonth As Integer
        Dim vchAdd As New Vch
        If ptLine = 0 Then
            With vchAdd
                .VchNO = Core.Common.FormatValue(dr.Item(2), iDataFormat.iString)
                .VchDate = Core.Common.FormatValue(dr.Item(0), iDataFormat.iString)
                .AttachCount = Core.Common.FormatValue(dr.Item(3), iDataFormat.iInt)
                .Summary = Core.Common.FormatValue(dr.Item(5), iDataFormat.iString)
                ' The month is characters 5–6 of the date text. For example, 2019-03-15 gives 03,
                ' so 3. Dates formatted without a four-digit year and separator would give a
                ' different substring.
                iMonth = Core.Common.FormatValue(.VchDate.Substring(5, 2), iDataFormat.iInt)
                ' Keeps the largest month seen so far. With vouchers in months 2 and 5,
                ' AcctInfo_CurrentMonth ends at 5, starting from the 1 set in CustomizeDataRow.
                CurrentRowItem.AcctInfo_CurrentMonth = IIf(iMonth > CurrentRowItem.AcctInfo_CurrentMonth, iMonth, CurrentRowItem.AcctInfo_CurrentMonth)
                .AcctCode = Core.Common.FormatValue(dr.Item(6), iDataFormat.iString)
                .AcctName = Core.Common.FormatValue(dr.Item(7), iDataFormat.iString)
                .Debit = Core.Common.FormatValue(dr.Item(8), iDataFormat.iDouble)
                .Credit = Core.Common.FormatValue(dr.Item(9), iDataFormat.iDouble)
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
                Dim pIndex = 1
                ' Columns 13, 15, … 27 hold project codes, each followed by its name. Blank codes
                ' do not use up a slot. For example, codes in 13 and 17 with 15 blank fill
                ' ProjCode1 from 13 and ProjCode2 from 17. After six filled slots, further codes
                ' are ignored.
                For cIndex = 13 To 27 Step 2
                    If Core.Common.FormatValue(dr.Item(cIndex), iDataFormat.iString) = "" Then Continue For
                    Select Case pIndex
                        Case 1
                            .ProjName1 = Core.Common.FormatValue(dr.Item(cIndex + 1), iDataFormat.iString)
                            .ProjCode1 = Core.Common.FormatValue(dr.Item(cIndex), iDataFormat.iString)
                        Case 2
                            .ProjName2 = Core.Common.FormatValue(dr.Item(cIndex + 1), iDataFormat.iString)
                            .ProjCode2 = Core.Common.FormatValue(dr.Item(cIndex), iDataFormat.iString)
                        Case 3
                            .ProjName3 = Core.Common.FormatValue(dr.Item(cIndex + 1), iDataFormat.iString)
                            .ProjCode3 = Core.Common.FormatValue(dr.Item(cIndex), iDataFormat.iString)
                        Case 4
                            .ProjName4 = Core.Common.FormatValue(dr.Item(cIndex + 1), iDataFormat.iString)
                            .ProjCode4 = Core.Common.FormatValue(dr.Item(cIndex), iDataFormat.iString)
                        Case 5
                            .ProjName5 = Core.Common.FormatValue(dr.Item(cIndex + 1), iDataFormat.iString)
                            .ProjCode5 = Core.Common.FormatValue(dr.Item(cIndex), iDataFormat.iString)
                        Case 6
                            .ProjName6 = Core.Common.FormatValue(dr.Item(cIndex + 1), iDataFormat.iString)
                            .ProjCode6 = Core.Common.FormatValue(dr.Item(cIndex), iDataFormat.iString)
                        Case Else
                            Continue For
                    End Select
                    pIndex += 1
                Next
                ' The account lookup gives the quantity unit. An account missing from the chart
                ' leaves Unit without a value, and no quantity flag is set below.
                tempFAccount = GetOutAccount(.AcctCode)
                .Num = Core.Common.FormatValue(dr.Item(10), iDataFormat.iDouble)
                .Unit = tempFAccount.sldw
                .Price = Core.Common.FormatValue(dr.Item(16), iDataFormat.iDouble)
                ' The foreign amount, currency code and exchange rate sit in columns 29–31, just
                ' past the last project pair at 27/28.
                .ForAmount = Core.Common.FormatValue(dr.Item(29), iDataFormat.iDouble)
                .ForCode = Core.Common.FormatValue(dr.Item(30), iDataFormat.iString)
                .Exchange = Core.Common.FormatValue(dr.Item(31), iDataFormat.iDouble)
                .Person1 = ""
                .Person2 = ""
                ' Only the first voucher line for an unseen account creates a Balance. Later lines
                ' for that account, and lines for accounts already loaded by ReadBal, add nothing
                ' to BalList.
                If CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(.AcctCode) = False Then
                    aBalance = New Balance(AcctFrom.iVch)
                    aBalance.IntPeriod = 0
                    aBalance.AcctCode = .AcctCode
                    aBalance.AcctName = .AcctName
                    aBalance.B_D = 0
                    aBalance.B_C = 0
                    aBalance.D = .Debit
                    aBalance.C = .Credit
                    aBalance.E_D = 0
                    aBalance.E_C = 0
                    aBalance.ProjCode1 = .ProjCode1
                    aBalance.ProjName1 = .ProjName1
                    aBalance.ProjCode2 = .ProjCode2
                    aBalance.ProjName2 = .ProjName2
                    aBalance.ProjCode3 = .ProjCode3
                    aBalance.ProjName3 = .ProjName3
                    aBalance.ProjCode4 = .ProjCode4
                    aBalance.ProjName4 = .ProjName4
                    aBalance.ProjCode5 = .ProjCode5
                    aBalance.ProjName5 = .ProjName5
                    aBalance.ProjCode6 = .ProjCode6
                    aBalance.ProjName6 = .ProjName6
                    ' The Balance is flagged as quantity-tracked only when the line has a non-zero
                    ' quantity and the account defines a unit.
                    If .Num <> 0 And .Unit <> "" Then
                        aBalance.FX_Acct_SFSLHS = 1
                        aBalance.FX_Acct_SLHSDW = .Unit
                    End If
                    CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(aBalance)
                    CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(aBalance.AcctCode)
                End If
                CType(CurrentRowItem.ExpPara(VchList), List(Of Vch)).Add(vchAdd)
            End With
        End If
    End Sub

    ''' <summary>
    ''' One voucher line as read by AddVchRow. VchDate is kept as text, because both AddVchRow and
    ''' TransferVoucher take the period from its characters 5–6.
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

#End Region


#Region "FAList"
    ''' <summary>
    ''' Reads fixed-asset lists from every sheet whose name contains 固定资产 and whose company matches
    ''' the current row. Year and period come from the sheet name, not from a title cell. Unlike the
    ''' balance readers it does not stop at the first sheet, so each period's sheet is loaded,
    ''' deduplicated per period.
    ''' </summary>
    Private Sub ReadFA()
        Dim tConn As Core.DataProvider
        Dim tblList As DataTable
        Dim dt As DataTable
        Dim iYear As Integer
        Dim iPeriod As Integer

        Dim CompanyList As New List(Of String)
        Dim cellValue As String
        Dim periodCompany = ""
        Dim hasZCBM As Boolean = False
        Dim list() As String = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")

        For fIndex = 0 To list.Length - 1
            tConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.iDataBase, list(fIndex))
            tblList = tConn.GetTables()

            Dim tName As String

            If Common.CheckEmpty(tblList) Then Continue For
            For tIndex = 0 To tblList.Rows.Count - 1
                tName = tblList.Rows(tIndex).Item("TABLE_NAME")
                If tName Like "*固定资产*" = False Then Continue For

                tConn.CommandText = "select * from [" & tName & "]"
                dt = tConn.GetDataTable
                If Core.Common.CheckEmpty(dt) OrElse dt.Rows.Count < 4 Then Continue For
                periodCompany = ""
                iYear = 0
                iPeriod = 0
                hasZCBM = False
                For rIndex = 0 To dt.Rows.Count - 1

                    If rIndex > 5 Then Exit For
                    For cIndex = 0 To dt.Columns.Count - 1
                        cellValue = Core.Common.FormatValue(dt.Rows(rIndex).Item(cIndex), iDataFormat.iString)
                        If periodCompany = "" AndAlso cellValue.IndexOf("编制单位") > -1 Then
                            periodCompany = cellValue.Replace("编制单位：", "").Trim
                        End If
                        ' The exact header 资产编码 must appear in the first six rows. AddFA reads the
                        ' asset code from column 0, so without that column every other field would
                        ' shift.
                        If cellValue = "资产编码" Then hasZCBM = True
                    Next
                Next
                If periodCompany = "" Then Continue For
                ' Any sheet with a company but without the code header stops the whole import with
                ' an error. The message asks the user to add a 资产编码 column before 资产名称.
                If hasZCBM = False Then Throw New Exception("固定资产文件格式有误，需要在[资产名称]列前添加[资产编码]列")

                ' The sheet name carries year and period after the five-character marker 固定资产_.
                ' For 固定资产_201903 (length 11) the year is 2019 and the period is 03, so 3. Shorter
                ' names leave the year 0 and the sheet is skipped.
                If tName.IndexOf("固定资产_") > -1 AndAlso tName.Length > 10 Then
                    iYear = tName.Substring(tName.IndexOf("固定资产_") + 5, 4)
                    iPeriod = tName.Substring(tName.IndexOf("固定资产_") + 9, 2)
                End If

                If iYear = 0 Then Continue For
                If periodCompany <> CurrentRowItem.CompanyName OrElse iYear <> CurrentRowItem.Year Then Continue For
                If CompanyList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                CompanyList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)

                ' Data starts at row 2. AddFA skips the header row by its 资产编码 text.
                For rIndex = 2 To dt.Rows.Count - 1
                    AddFA(iPeriod, dt.Rows(rIndex))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds one asset from fixed columns 0 to 15, with columns 6 and 9 not read. Rows with no code
    ''' or no name in columns 0 and 1, and repeated header rows, are skipped.
    ''' </summary>
    Private Sub AddFA(ByVal iPeriod As Integer, ByVal dr As DataRow)
        Dim FAadd As New FA
        Dim ptLine As Integer
        If Core.Common.FormatValue(dr.Item(0), iDataFormat.iString) = "" OrElse Core.Common.FormatValue(dr.Item(1), iDataFormat.iString) = "" Then Exit Sub
        If Core.Common.FormatValue(dr.Item(0), iDataFormat.iString) <> "资产编码" Then
            ptLine = 0
        Else
            ptLine = 1
        End If
        If ptLine = 0 Then
            With FAadd
                .IntPeriod = iPeriod
                .FACode = Core.Common.FormatValue(dr.Item(0), iDataFormat.iString)
                .FAName = Core.Common.FormatValue(dr.Item(1), iDataFormat.iString)
                .FADate = Core.Common.FormatValue(dr.Item(2), iDataFormat.iString)
                .FAOrgValue = Core.Common.FormatValue(dr.Item(3), iDataFormat.iDouble)
                .FAYear = Core.Common.FormatValue(dr.Item(4), iDataFormat.iDouble)
                .FADeprMethod = Core.Common.FormatValue(dr.Item(5), iDataFormat.iString)
                .FARate = Core.Common.FormatValue(dr.Item(7), iDataFormat.iDouble)
                .QCLJZJ = Core.Common.FormatValue(dr.Item(8), iDataFormat.iDouble)
                .JZ = Core.Common.FormatValue(dr.Item(10), iDataFormat.iDouble)
                .MonthZJ = Core.Common.FormatValue(dr.Item(11), iDataFormat.iDouble)
                .QMLJZJ = Core.Common.FormatValue(dr.Item(12), iDataFormat.iDouble)
                .FYKM = Core.Common.FormatValue(dr.Item(13), iDataFormat.iString)
                .ZJKM = Core.Common.FormatValue(dr.Item(14), iDataFormat.iString)
                .RLDate = Core.Common.FormatValue(dr.Item(15), iDataFormat.iString)
                CType(CurrentRowItem.ExpPara(FAList), List(Of FA)).Add(FAadd)
            End With
        End If
    End Sub

    ''' <summary>
    ''' One fixed-asset row as read by AddFA. Both TransferFA_Card and TransferFA_Depreciation
    ''' produce one output row per entry.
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
#End Region

    ''' <summary>
    ''' Linear search of the current row's chart of accounts, returning the first account with
    ''' exactly this code. If none matches, the result is the default structure, whose string fields
    ''' are Nothing and compare equal to "" in VB. TransferBalance relies on this to detect unknown
    ''' accounts.
    ''' </summary>
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account
        Dim acctList = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For i = 0 To acctList.Count - 1
            If acctList(i).AcctCode = sAcctCode Then
                Return acctList(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An account from the chart. listcode holds the project type codes in the order they appear in
    ''' the auxiliary-accounting text, with no repeats.
    ''' </summary>
    Public Structure Account
        Public AcctCode As String
        Public AcctName As String
        Public AcctDC As String
        Public AcctLB As String
        Public fzhs As String
        Public wb As String
        Public sldw As String
        Public listcode As List(Of String)
    End Structure

    ''' <summary>
    ''' One balance entry per account, or per account-and-project combination. It is built by the
    ''' balance reader and extended or added to by the foreign-currency, quantity and voucher
    ''' readers. TransferBalance turns each entry into one output row.
    ''' </summary>
    Public Structure Balance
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
        ''' Records which reader created the entry. It can only be set through the constructor, so
        ''' entries created as Nothing or the default structure report iBal (0).
        ''' </summary>
        Private _AcctFrom As AcctFrom

        Public ReadOnly Property AcctFrom As AcctFrom
            Get
                Return _AcctFrom
            End Get
        End Property

        Public Sub New(ByVal _v As AcctFrom)
            _AcctFrom = _v
        End Sub
    End Structure

    ''' <summary>
    ''' Source of a Balance entry: the balance sheet, a voucher, the quantity ledger or the
    ''' foreign-currency table.
    ''' </summary>
    Public Enum AcctFrom As Integer
        iBal = 0
        iVch = 1
        iQty = 2
        iWB = 3
    End Enum

    ''' <summary>
    ''' One row of a foreign-currency balance table, in four-field groups for opening, period,
    ''' year-to-date and closing. The fields of each group follow the column order read by
    ''' AddReadForeigncurrencyRow.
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


#Region "覆盖方法 transfer"
    ''' <summary>
    ''' Passes the base class's GetDefineData result straight to the transfer.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Sends the period data produced by the base class's GetPeriodSQL for the yearly period type.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Return CurrentTransfer.TranData(GetPeriodSQL(Core.Enums.ePeriodType.iYear, 0))
    End Function

    ''' <summary>
    ''' Builds the project table from the project codes stored on BalList entries. Each code is
    ''' written once per project type, and every project is flat: level 1, detail, with no parent.
    ''' Only entries whose type codes were filled by AddBalRow contribute, because each slot needs
    ''' both a code and a type code.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim tempFilename As String = ""
        Dim aa As DataTable = New DataTable("Project")
        aa.Columns.Add("ProjTypeCode", GetType(String))
        aa.Columns.Add("ProjCode", GetType(String))
        aa.Columns.Add("ProjName", GetType(String))
        aa.Columns.Add("ProjParentCode", GetType(String))
        aa.Columns.Add("ProjLevel", GetType(String))
        aa.Columns.Add("ProjIsDetail", GetType(String))
        Dim DrAdd As DataRow
        Dim acctAddList As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        ' One seen-list per type code. The keys are the seven codes produced by AddAccountRow plus
        ' ZDY, which covers every value listcode can hold.
        Dim haslist As New Dictionary(Of String, List(Of String))
        haslist.Add("WLDW", New List(Of String))
        haslist.Add("ZY", New List(Of String))
        haslist.Add("KH", New List(Of String))
        haslist.Add("CH", New List(Of String))
        haslist.Add("GYS", New List(Of String))
        haslist.Add("XM", New List(Of String))
        haslist.Add("ZDY", New List(Of String))
        haslist.Add("BM", New List(Of String))
        For i = 0 To acctAddList.Count - 1
            ' If a slot is empty, the remaining slots of that entry are not examined. Projects are
            ' expected to fill slots 1, 2, … in order without gaps.
            If Common.CheckEmpty(acctAddList(i).ProjCode1) Or Common.CheckEmpty(acctAddList(i).ProjTypeCode1) Then Continue For
            If haslist(acctAddList(i).ProjTypeCode1).Contains(acctAddList(i).ProjCode1) = False Then
                DrAdd = aa.NewRow
                DrAdd.Item("ProjTypeCode") = acctAddList(i).ProjTypeCode1
                DrAdd.Item("ProjCode") = acctAddList(i).ProjCode1
                DrAdd.Item("ProjName") = acctAddList(i).ProjName1
                DrAdd.Item("ProjParentCode") = ""
                DrAdd.Item("ProjLevel") = "1"
                DrAdd.Item("ProjIsDetail") = "1"
                aa.Rows.Add(DrAdd)
                haslist(acctAddList(i).ProjTypeCode1).Add(acctAddList(i).ProjCode1)
            End If
            If Common.CheckEmpty(acctAddList(i).ProjCode2) Or Common.CheckEmpty(acctAddList(i).ProjTypeCode2) Then Continue For
            If haslist(acctAddList(i).ProjTypeCode2).Contains(acctAddList(i).ProjCode2) = False Then
                DrAdd = aa.NewRow
                DrAdd.Item("ProjTypeCode") = acctAddList(i).ProjTypeCode2
                DrAdd.Item("ProjCode") = acctAddList(i).ProjCode2
                DrAdd.Item("ProjName") = acctAddList(i).ProjName2
                DrAdd.Item("ProjParentCode") = ""
                DrAdd.Item("ProjLevel") = "1"
                DrAdd.Item("ProjIsDetail") = "1"
                aa.Rows.Add(DrAdd)
                haslist(acctAddList(i).ProjTypeCode2).Add(acctAddList(i).ProjCode2)
            End If
            If Common.CheckEmpty(acctAddList(i).ProjCode3) Or Common.CheckEmpty(acctAddList(i).ProjTypeCode3) Then Continue For
            If haslist(acctAddList(i).ProjTypeCode3).Contains(acctAddList(i).ProjCode3) = False Then
                DrAdd = aa.NewRow
                DrAdd.Item("ProjTypeCode") = acctAddList(i).ProjTypeCode3
                DrAdd.Item("ProjCode") = acctAddList(i).ProjCode3
                DrAdd.Item("ProjName") = acctAddList(i).ProjName3
                DrAdd.Item("ProjParentCode") = ""
                DrAdd.Item("ProjLevel") = "1"
                DrAdd.Item("ProjIsDetail") = "1"
                aa.Rows.Add(DrAdd)
                haslist(acctAddList(i).ProjTypeCode3).Add(acctAddList(i).ProjCode3)
            End If
            If Common.CheckEmpty(acctAddList(i).ProjCode4) Or Common.CheckEmpty(acctAddList(i).ProjTypeCode4) Then Continue For
            If haslist(acctAddList(i).ProjTypeCode4).Contains(acctAddList(i).ProjCode4) = False Then
                DrAdd = aa.NewRow
                DrAdd.Item("ProjTypeCode") = acctAddList(i).ProjTypeCode4
                DrAdd.Item("ProjCode") = acctAddList(i).ProjCode4
                DrAdd.Item("ProjName") = acctAddList(i).ProjName4
                DrAdd.Item("ProjParentCode") = ""
                DrAdd.Item("ProjLevel") = "1"
                DrAdd.Item("ProjIsDetail") = "1"
                aa.Rows.Add(DrAdd)
                haslist(acctAddList(i).ProjTypeCode4).Add(acctAddList(i).ProjCode4)
            End If
            If Common.CheckEmpty(acctAddList(i).ProjCode5) Or Common.CheckEmpty(acctAddList(i).ProjTypeCode5) Then Continue For
            If haslist(acctAddList(i).ProjTypeCode5).Contains(acctAddList(i).ProjCode5) = False Then
                DrAdd = aa.NewRow
                DrAdd.Item("ProjTypeCode") = acctAddList(i).ProjTypeCode5
                DrAdd.Item("ProjCode") = acctAddList(i).ProjCode5
                DrAdd.Item("ProjName") = acctAddList(i).ProjName5
                DrAdd.Item("ProjParentCode") = ""
                DrAdd.Item("ProjLevel") = "1"
                DrAdd.Item("ProjIsDetail") = "1"
                aa.Rows.Add(DrAdd)
                haslist(acctAddList(i).ProjTypeCode5).Add(acctAddList(i).ProjCode5)
            End If
            If Common.CheckEmpty(acctAddList(i).ProjCode6) Or Common.CheckEmpty(acctAddList(i).ProjTypeCode6) Then Continue For
            If haslist(acctAddList(i).ProjTypeCode6).Contains(acctAddList(i).ProjCode6) = False Then
                DrAdd = aa.NewRow
                DrAdd.Item("ProjTypeCode") = acctAddList(i).ProjTypeCode6
                DrAdd.Item("ProjCode") = acctAddList(i).ProjCode6
                DrAdd.Item("ProjName") = acctAddList(i).ProjName6
                DrAdd.Item("ProjParentCode") = ""
                DrAdd.Item("ProjLevel") = "1"
                DrAdd.Item("ProjIsDetail") = "1"
                aa.Rows.Add(DrAdd)
                haslist(acctAddList(i).ProjTypeCode6).Add(acctAddList(i).ProjCode6)
            End If
        Next
        ' Each Transfer method writes its table with its schema to a new temporary file and passes
        ' the path to TranData. The table is then cleared, and the method returns True whatever
        ' TranData reports.
        tempFilename = IO.Path.GetTempFileName
        aa.WriteXml(tempFilename, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(tempFilename)
        aa.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Writes the fixed list of project types. The codes and names match the arrays in
    ''' AddAccountRow, plus ZDY for names outside that list.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim tempFilename As String = ""
        Dim aa As DataTable = New DataTable("ProjectType")
        aa.Columns.Add("ProjTypeCode", GetType(String))
        aa.Columns.Add("ProjTypeName", GetType(String))
        Dim DrAdd As DataRow
        DrAdd = aa.NewRow()
        DrAdd(0) = "WLDW"
        DrAdd(1) = "往来单位"
        aa.Rows.Add(DrAdd)
        DrAdd = aa.NewRow()
        DrAdd(0) = "ZY"
        DrAdd(1) = "职员"
        aa.Rows.Add(DrAdd)
        DrAdd = aa.NewRow()
        DrAdd(0) = "KH"
        DrAdd(1) = "客户"
        aa.Rows.Add(DrAdd)
        DrAdd = aa.NewRow()
        DrAdd(0) = "GYS"
        DrAdd(1) = "供应商"
        aa.Rows.Add(DrAdd)
        DrAdd = aa.NewRow()
        DrAdd(0) = "CH"
        DrAdd(1) = "存货"
        aa.Rows.Add(DrAdd)
        DrAdd = aa.NewRow()
        DrAdd(0) = "XM"
        DrAdd(1) = "项目"
        aa.Rows.Add(DrAdd)
        DrAdd = aa.NewRow()
        DrAdd(0) = "BM"
        DrAdd(1) = "部门"
        aa.Rows.Add(DrAdd)
        DrAdd = aa.NewRow()
        DrAdd(0) = "ZDY"
        DrAdd(1) = "自定义"
        aa.Rows.Add(DrAdd)
        tempFilename = IO.Path.GetTempFileName
        aa.WriteXml(tempFilename, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(tempFilename)
        aa.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Exports the chart as a flat list in which every account is level 1 and a detail account with
    ''' no parent. Any account whose category is not one of the six recognised values stops the
    ''' export with an exception.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim tempFilename As String = ""
        Dim aa As DataTable = New DataTable("Account")
        aa.Columns.Add("AcctCode", GetType(String))
        aa.Columns.Add("AcctName", GetType(String))
        aa.Columns.Add("AcctCate", GetType(String))
        aa.Columns.Add("AcctDC", GetType(String))
        aa.Columns.Add("AcctProjCount", GetType(String))
        aa.Columns.Add("AcctProjTypeCode1", GetType(String))
        aa.Columns.Add("AcctProjTypeCode2", GetType(String))
        aa.Columns.Add("AcctProjTypeCode3", GetType(String))
        aa.Columns.Add("AcctProjTypeCode4", GetType(String))
        aa.Columns.Add("AcctProjTypeCode5", GetType(String))
        aa.Columns.Add("AcctProjTypeCode6", GetType(String))
        aa.Columns.Add("AcctIsDetail", GetType(String))
        aa.Columns.Add("AcctLevel", GetType(String))
        aa.Columns.Add("AcctParent", GetType(String))
        aa.Columns.Add("FX_SFSLHS", GetType(String))        '是否数量核算
        aa.Columns.Add("FX_SLHSUnit", GetType(String))      '数量核算计量单位
        aa.Columns.Add("FX_SFQMTH", GetType(String))        '是否期末调汇
        aa.Columns.Add("FX_WBBZ", GetType(String))
        Dim acctList = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        Dim DrAdd As DataRow
        For i = 0 To acctList.Count - 1
            DrAdd = aa.NewRow
            DrAdd("AcctCode") = acctList(i).AcctCode '编码
            ' The category text maps to 1–6 in the order asset, liability, equity, cost,
            ' profit-and-loss, common.
            Select Case acctList(i).AcctLB '根据科目类别判定，分为六大类别
                Case "资产"
                    DrAdd("AcctCate") = 1
                Case "负债"
                    DrAdd("AcctCate") = 2
                Case "权益"
                    DrAdd("AcctCate") = 3
                Case "成本"
                    DrAdd("AcctCate") = 4
                Case "损益"
                    DrAdd("AcctCate") = 5
                Case "共同"
                    DrAdd("AcctCate") = 6
                Case Else
                    Throw New Exception(acctList(i).AcctCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
            End Select '科目类别
            DrAdd("AcctName") = acctList(i).AcctName '名称
            ' Only 贷 gives -1. Every other direction text, including an empty one, is exported as
            ' 1.
            DrAdd("AcctDC") = IIf(acctList(i).AcctDC = "贷", "-1", "1") '余额方向
            ' The project count and the AcctProjTypeCode1–6 columns come from listcode in order.
            ' Columns beyond the count are left unset.
            DrAdd("AcctProjCount") = acctList(i).listcode.Count
            If acctList(i).listcode.Count > 0 Then DrAdd("AcctProjTypeCode1") = acctList(i).listcode(0)
            If acctList(i).listcode.Count > 1 Then DrAdd("AcctProjTypeCode2") = acctList(i).listcode(1)
            If acctList(i).listcode.Count > 2 Then DrAdd("AcctProjTypeCode3") = acctList(i).listcode(2)
            If acctList(i).listcode.Count > 3 Then DrAdd("AcctProjTypeCode4") = acctList(i).listcode(3)
            If acctList(i).listcode.Count > 4 Then DrAdd("AcctProjTypeCode5") = acctList(i).listcode(4)
            If acctList(i).listcode.Count > 5 Then DrAdd("AcctProjTypeCode6") = acctList(i).listcode(5)
            DrAdd("AcctParent") = ""
            DrAdd("AcctLevel") = "1"
            DrAdd("AcctIsDetail") = "1"
            ' An account counts as quantity-tracked when its trimmed unit is non-empty.
            DrAdd("FX_SFSLHS") = IIf(acctList(i).sldw.Trim = "", 0, 1) '是否数量核算
            DrAdd("FX_SLHSUnit") = acctList(i).sldw.Trim '数量核算计量单位
            DrAdd("FX_SFQMTH") = 0 '是否期末调汇
            DrAdd("FX_WBBZ") = acctList(i).wb '外币币种
            aa.Rows.Add(DrAdd)
        Next
        tempFilename = IO.Path.GetTempFileName
        aa.WriteXml(tempFilename, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(tempFilename)
        aa.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Returns the code's prefix at the previous level. lenList holds the total code length at each
    ''' level. For lenList {4, 6, 8}, the code 112201 (length 6) gives 1122. Codes of the first
    ''' level's length, codes of unlisted lengths, an empty code or an empty list give "".
    ''' </summary>
    Private Function GetParentCode(ByVal lenList As List(Of Integer), ByVal sAcctCode As String) As String
        GetParentCode = ""
        If sAcctCode = "" Then Exit Function
        If lenList Is Nothing OrElse lenList.Count < 1 Then Exit Function
        Dim ilen As Integer
        For ilen = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(ilen) Then
                Return sAcctCode.Substring(0, lenList(ilen - 1))
            End If
        Next
    End Function

    ''' <summary>
    ''' Exports one opening-balance row per BalList entry. The debit or credit opening is converted
    ''' into a single signed amount according to the account's balance direction in the chart. Every
    ''' entry's account must be in the chart, or the export stops with an exception.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim tempFilename As String = ""
        Dim aa As DataTable = New DataTable("Balance")
        aa.Columns.Add("AcctCode", GetType(String))
        aa.Columns.Add("ProjCode1", GetType(String))
        aa.Columns.Add("ProjCode2", GetType(String))
        aa.Columns.Add("ProjCode3", GetType(String))
        aa.Columns.Add("ProjCode4", GetType(String))
        aa.Columns.Add("ProjCode5", GetType(String))
        aa.Columns.Add("ProjCode6", GetType(String))
        aa.Columns.Add("BegBal", GetType(String)) '汇总原币余额
        aa.Columns.Add("BegQty", GetType(String)) '汇总期初数量
        aa.Columns.Add("FX_CurNO", GetType(String)) '外币币种编号
        aa.Columns.Add("FX_CurName", GetType(String)) '外币币种名称
        aa.Columns.Add("FX_BAmount_s", GetType(String)) '期初本位币
        aa.Columns.Add("FX_LJ_JF", GetType(String)) '借方累计发生金额
        aa.Columns.Add("FX_LJ_DF", GetType(String)) '贷方累计发生金额
        aa.Columns.Add("FX_LJ_JF_WB", GetType(String)) '借方外币累计发生(跨月，发生时用)
        aa.Columns.Add("FX_LJ_DF_WB", GetType(String)) '贷方外币累计发生(跨月，发生时用)
        aa.Columns.Add("FX_LJ_JF_SL", GetType(String)) '借方数量累计发生(跨月，发生时用)
        aa.Columns.Add("FX_LJ_DF_SL", GetType(String)) '贷方数量累计发生(跨月，发生时用)
        Dim balAddList As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        Dim DrAdd As DataRow
        Dim iacct As Account
        For i = 0 To balAddList.Count - 1
            DrAdd = aa.NewRow
            DrAdd("AcctCode") = balAddList(i).AcctCode '科目编码
            DrAdd("ProjCode1") = balAddList(i).ProjCode1 '项目一编码
            DrAdd("ProjCode2") = balAddList(i).ProjCode2 '项目二编码
            DrAdd("ProjCode3") = balAddList(i).ProjCode3 '项目三编码
            DrAdd("ProjCode4") = balAddList(i).ProjCode4 '项目四编码
            DrAdd("ProjCode5") = balAddList(i).ProjCode5 '项目五编码
            DrAdd("ProjCode6") = balAddList(i).ProjCode6 '项目六编码
            ' The balance direction comes from the chart, so an entry created from a voucher or
            ' ledger for an account not in the chart ends the export here.
            iacct = GetOutAccount(balAddList(i).AcctCode)
            If iacct.AcctCode = "" Then
                Throw New Exception("在科目表中未找到科目[" & balAddList(i).AcctCode & "],无法初始化科目方向！")
            End If
            ' A non-zero credit opening takes priority. Examples: account 借 with B_C 300 gives
            ' -300. Account 贷 with B_C 300 gives 300. Account 借 with B_C 0 and B_D 500 gives 500.
            ' Account 贷 with B_D 500 gives -500.
            If balAddList(i).B_C <> 0 Then
                If iacct.AcctDC = "借" Then
                    DrAdd("BegBal") = balAddList(i).B_C * -1
                Else
                    DrAdd("BegBal") = balAddList(i).B_C
                End If
            Else
                If iacct.AcctDC = "借" Then
                    DrAdd("BegBal") = balAddList(i).B_D '汇总原币余额
                Else
                    DrAdd("BegBal") = balAddList(i).B_D * -1 '汇总原币余额
                End If
            End If
            DrAdd("BegQty") = balAddList(i).B_Num ' 汇总期初数量
            DrAdd("FX_CurNO") = balAddList(i).FX_Acct_WBBZ '外币币种编号
            DrAdd("FX_CurName") = balAddList(i).FX_Acct_WBBZ '外币币种名称
            ' The foreign-currency opening follows the same sign rule using B_WB_C and B_WB_D.
            If balAddList(i).B_WB_C <> 0 Then
                If iacct.AcctDC = "借" Then
                    DrAdd("FX_BAmount_s") = balAddList(i).B_WB_C * -1 '期初本位币
                Else
                    DrAdd("FX_BAmount_s") = balAddList(i).B_WB_C
                End If
            Else
                If iacct.AcctDC = "借" Then
                    DrAdd("FX_BAmount_s") = balAddList(i).B_WB_D
                Else
                    DrAdd("FX_BAmount_s") = balAddList(i).B_WB_D * -1
                End If
            End If

            DrAdd("FX_LJ_JF") = balAddList(i).FX_BAL_LJJF '借方累计发生金额
            DrAdd("FX_LJ_DF") = balAddList(i).FX_BAL_LJDF '贷方累计发生金额

            DrAdd("FX_LJ_JF_WB") = balAddList(i).FX_BAL_WBLJJF '借方外币累计发生(跨月，发生时用)
            DrAdd("FX_LJ_DF_WB") = balAddList(i).FX_BAL_WBLJDF '贷方外币累计发生(跨月，发生时用)

            DrAdd("FX_LJ_JF_SL") = balAddList(i).FX_BAL_SLLJJF  '借方数量累计发生(跨月，发生时用)
            DrAdd("FX_LJ_DF_SL") = balAddList(i).FX_BAL_SLLJDF '贷方数量累计发生(跨月，发生时用)

            aa.Rows.Add(DrAdd)
        Next
        tempFilename = IO.Path.GetTempFileName
        aa.WriteXml(tempFilename, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(tempFilename)
        aa.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Builds no table for this category and passes an empty path to TranData. The inventory, wage
    ''' and fixed-asset-category overrides below do the same.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    ''' <summary>
    ''' Exports one row per voucher line in VchList. Numbers, dates and amounts are copied as read.
    ''' The voucher group, flag and maker are left empty.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim tempFilename As String = ""
        Dim aa As DataTable = New DataTable("Voucher")
        aa.Columns.Add("Flag", GetType(String)) '标志
        aa.Columns.Add("MakeDate", GetType(String)) '制单日期
        aa.Columns.Add("IntPeriod", GetType(String)) '期间
        aa.Columns.Add("VchGroup", GetType(String)) '凭证字
        aa.Columns.Add("GroupNum", GetType(String)) '凭证号
        aa.Columns.Add("AttachmentCount", GetType(String)) '附件张数
        aa.Columns.Add("AcctCode", GetType(String)) '科目编号
        aa.Columns.Add("ProjCode1", GetType(String)) '项目一编号
        aa.Columns.Add("ProjCode2", GetType(String)) '项目二编号
        aa.Columns.Add("ProjCode3", GetType(String)) '项目三编号
        aa.Columns.Add("ProjCode4", GetType(String)) '项目四编号
        aa.Columns.Add("ProjCode5", GetType(String)) '项目五编号
        aa.Columns.Add("ProjCode6", GetType(String)) '项目六编号
        aa.Columns.Add("Summary", GetType(String)) '凭证摘要
        aa.Columns.Add("DebitBal", GetType(String)) '借方金额
        aa.Columns.Add("CreditBal", GetType(String)) '贷方金额
        aa.Columns.Add("DebitQty", GetType(String)) '借方数量
        aa.Columns.Add("CreditQty", GetType(String)) '贷方数量
        aa.Columns.Add("MakeUser", GetType(String)) '制单人
        aa.Columns.Add("FX_CurNO", GetType(String)) '币种编码
        aa.Columns.Add("FX_CurName", GetType(String)) '币种名称
        aa.Columns.Add("FX_Price", GetType(String)) '单价
        aa.Columns.Add("FX_Rate", GetType(String)) '汇率
        aa.Columns.Add("FX_UnitID", GetType(String)) '计量单位代码
        aa.Columns.Add("FX_Amount_s", GetType(String)) '外币金额
        Dim resultList As List(Of Vch) = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
        Dim DrAdd As DataRow
        For i = 0 To resultList.Count - 1
            DrAdd = aa.NewRow
            DrAdd("Flag") = "" '标志可以为空
            DrAdd("MakeDate") = resultList(i).VchDate '制单日期
            ' The period is characters 5–6 of the voucher date text, for example 03 from
            ' 2019-03-15, kept as text with its leading zero.
            DrAdd("IntPeriod") = resultList(i).VchDate.Substring(5, 2) '期间
            DrAdd("VchGroup") = "" '凭证类型
            DrAdd("GroupNum") = resultList(i).VchNO '凭证号
            DrAdd("AttachmentCount") = resultList(i).AttachCount '附件张数
            DrAdd("AcctCode") = resultList(i).AcctCode '科目编号
            DrAdd("Summary") = resultList(i).Summary '凭证摘要
            DrAdd("DebitBal") = resultList(i).Debit '借方金额
            DrAdd("CreditBal") = resultList(i).Credit '贷方金额
            ' The quantity goes to the debit side when the line has no credit amount. Otherwise it
            ' goes to the credit side. For example, Debit 100, Credit 0 and Num 5 give DebitQty 5
            ' and CreditQty 0.
            DrAdd("DebitQty") = IIf(resultList(i).Credit = 0, resultList(i).Num, 0) '借方数量
            DrAdd("CreditQty") = IIf(resultList(i).Credit = 0, 0, resultList(i).Num) '贷方数量
            DrAdd("MakeUser") = resultList(i).Person1 '制单人
            DrAdd("ProjCode1") = resultList(i).ProjCode1 '项目一编号
            DrAdd("ProjCode2") = resultList(i).ProjCode2 '项目二编号
            DrAdd("ProjCode3") = resultList(i).ProjCode3 '项目三编号
            DrAdd("ProjCode4") = resultList(i).ProjCode4 '项目四编号
            DrAdd("ProjCode5") = resultList(i).ProjCode5 '项目五编号
            DrAdd("ProjCode6") = resultList(i).ProjCode6 '项目六编号
            DrAdd("FX_CurNO") = resultList(i).ForCode '币种编码
            DrAdd("FX_CurName") = resultList(i).ForCode '币种名称
            DrAdd("FX_Price") = resultList(i).Price '单价
            DrAdd("FX_Rate") = resultList(i).Exchange '汇率
            DrAdd("FX_UnitID") = resultList(i).Unit '计量单位代码
            DrAdd("FX_Amount_s") = resultList(i).ForAmount '外币金额
            aa.Rows.Add(DrAdd)
        Next
        tempFilename = IO.Path.GetTempFileName
        aa.WriteXml(tempFilename, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(tempFilename)
        aa.Clear()
        Return True
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim tempFilename As String = ""
        tempFilename = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim tempFilename As String = ""
        Return CurrentTransfer.TranData(tempFilename)
    End Function

    ''' <summary>
    ''' Exports one asset card per FA entry, using the asset code as both card number and asset
    ''' code. Fields the sheets do not supply, such as category, model, unit, quantity and residual
    ''' rate, are filled with empty or zero values.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim tempFilename As String = ""
        Dim aa As DataTable = New DataTable("FACard")
        aa.Columns.Add("FACate", GetType(String)) '固定资产类别代码
        aa.Columns.Add("FACardNO", GetType(String)) '固定资产卡片编号
        aa.Columns.Add("FACode", GetType(String)) '固定资产编码
        aa.Columns.Add("FAName", GetType(String)) '固定资产名称
        aa.Columns.Add("FAModel", GetType(String)) '规格型号
        aa.Columns.Add("FAUnit", GetType(String)) '计量单位名称
        aa.Columns.Add("FAQty", GetType(String)) '固定资产数量
        aa.Columns.Add("FADate", GetType(String)) '开始使用日期
        aa.Columns.Add("FADeprMethod", GetType(String)) '折旧方法
        aa.Columns.Add("FAYear", GetType(String)) '使用年限
        aa.Columns.Add("FAOrgValue", GetType(String)) '原始价值
        aa.Columns.Add("FASumDepr", GetType(String)) '累计折旧
        aa.Columns.Add("FARate", GetType(String))
        aa.Columns.Add("FX_WUseMonths", GetType(String))
        aa.Columns.Add("FX_DeprMonths", GetType(String))
        aa.Columns.Add("FX_AssetValue", GetType(String)) '资产净值
        aa.Columns.Add("FX_AssetDecPreValueT", GetType(String)) '预计资产净残值率
        aa.Columns.Add("FX_AssetCheckAcct", GetType(String)) '资产对应科目
        aa.Columns.Add("FX_DeprSumCheckAcctv", GetType(String)) '累计折旧对应科目
        aa.Columns.Add("FX_AMiuValueRead", GetType(String))
        Dim DrAdd As DataRow
        Dim myList As List(Of FA) = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        For i = 0 To myList.Count - 1
            DrAdd = aa.NewRow
            DrAdd("FACate") = "" '固定资产类别代码
            DrAdd("FACardNO") = myList(i).FACode '固定资产卡片编号
            DrAdd("FACode") = myList(i).FACode '固定资产编码
            DrAdd("FAName") = myList(i).FAName '固定资产名称
            DrAdd("FAModel") = "" '规格型号
            DrAdd("FAUnit") = "" '计量单位名称
            DrAdd("FAQty") = "0" '固定资产数量
            DrAdd("FADate") = myList(i).FADate '开始使用日期
            DrAdd("FADeprMethod") = myList(i).FADeprMethod '折旧方法
            DrAdd("FAYear") = myList(i).FAYear '使用年限
            DrAdd("FAOrgValue") = myList(i).FAOrgValue '原始价值
            ' The accumulated depreciation on the card is the closing value QMLJZJ, not the
            ' opening QCLJZJ.
            DrAdd("FASumDepr") = myList(i).QMLJZJ '累计折旧
            DrAdd("FARate") = myList(i).FARate
            DrAdd("FX_WUseMonths") = myList(i).FADeprMethod '已使用月份
            DrAdd("FX_DeprMonths") = "0" '已提折旧月份
            DrAdd("FX_AssetValue") = myList(i).JZ '资产净值
            DrAdd("FX_AssetDecPreValueT") = "0" '预计资产净残值率
            ' Account cells may hold a code followed by a space and a name. Only the text before
            ' the first space is kept, so 1601 固定资产 becomes 1601.
            DrAdd("FX_AssetCheckAcct") = IIf(myList(i).FYKM.IndexOf(" ") > -1, Split(myList(i).FYKM, " ")(0), myList(i).FYKM) '资产对应科目
            DrAdd("FX_DeprSumCheckAcctv") = IIf(myList(i).ZJKM.IndexOf(" ") > -1, Split(myList(i).ZJKM, " ")(0), myList(i).ZJKM) '累计折旧对应科目
            DrAdd("FX_AMiuValueRead") = "" '预计残值率
            aa.Rows.Add(DrAdd)
        Next

        tempFilename = IO.Path.GetTempFileName
        aa.WriteXml(tempFilename, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(tempFilename)
        aa.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Exports one depreciation row per FA entry, using the period taken from its sheet name, its
    ''' original value, rate and monthly depreciation. Because ReadFA loads every period's sheet, an
    ''' asset appears once per period loaded.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim tempFilename As String = ""
        Dim aa As DataTable = New DataTable("FADepreciation")
        aa.Columns.Add("FAPeriod", GetType(String))
        aa.Columns.Add("FADate", GetType(String))
        aa.Columns.Add("FACardNo", GetType(String))
        aa.Columns.Add("FABegOrgValue", GetType(String))
        aa.Columns.Add("FACurRate", GetType(String))
        aa.Columns.Add("FACurDepr", GetType(String))
        aa.Columns.Add("FAGroup", GetType(String))
        aa.Columns.Add("FAGroupNum", GetType(String))

        Dim DrAdd As DataRow
        Dim faCateList As List(Of FA) = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        For i = 0 To faCateList.Count - 1
            DrAdd = aa.NewRow
            DrAdd("FAPeriod") = faCateList(i).IntPeriod
            DrAdd("FADate") = faCateList(i).FADate
            DrAdd("FACardNo") = faCateList(i).FACode
            DrAdd("FABegOrgValue") = faCateList(i).FAOrgValue
            DrAdd("FACurRate") = faCateList(i).FARate
            DrAdd("FACurDepr") = faCateList(i).MonthZJ
            DrAdd("FAGroup") = ""
            DrAdd("FAGroupNum") = ""
            aa.Rows.Add(DrAdd)
        Next


        tempFilename = IO.Path.GetTempFileName
        aa.WriteXml(tempFilename, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(tempFilename)
        aa.Clear()
        Return True
    End Function

#End Region

End Class
