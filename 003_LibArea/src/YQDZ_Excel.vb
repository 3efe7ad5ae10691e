' Reads accounting data from a set of Excel workbooks (balance sheets, voucher journals, an
' account table, foreign-currency and quantity balance sheets, fixed-asset sheets) and turns it
' into account, project, balance, voucher and fixed-asset tables for the LibFinCollect transfer
' steps. GetAccounts turns each company-year named by a balance-sheet file into one FinRowItem
' whose ExpPara holds empty lists and lookup tables. GetPeriods points the class fields at the
' current row's tables, and CustomizeDataRow then runs the readers in a fixed order that fills
' those lists. The readers find columns by scanning the first rows for header text, copy typed
' values into the nested structures, and merge later sheets into Balance entries created earlier,
' matching on account code or full code. The Transfer overrides build DataTables from the
' collected lists, write each as XML with schema to a temporary file and pass its path to
' CurrentTransfer.TranData.
Imports Std
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Extend.FileOperator
Imports System.IO
Public Class YQDZ_Excel
    Inherits LibFinCollect
    ''' <summary>
    ''' Keys into FinRowItem.ExpPara for the per-row collections; GetAccounts creates one entry per
    ''' key, and the readers and Transfer methods fetch the entries by the same names.
    ''' </summary>
    Const VchList As String = "VchList"
    Const BalList As String = "BalList"
    Const FAList As String = "FAList"
    ''' <summary>
    ''' TotalAccountCode lists each account code, meaning the part before any "-", that already has
    ''' a Balance; the readers use it to choose between creating a Balance and updating one.
    ''' </summary>
    Const TotalAccountCode As String = "TotalAccountCode"
    Const AccountList As String = "AccountList"
    Const ForeigncurrencyList As String = "ForeigncurrencyList"
    Const QtyBalList As String = "QtyBalList"
    ''' <summary>
    ''' Shared by all rows. GetPeriods sets it from the current company-year's StartPeriod and
    ''' then uses it.
    ''' </summary>
    Dim startP As Integer = 1
    ''' <summary>
    ''' These four collections belong to one company-year row: GetAccounts gives every row its own
    ''' in ExpPara, and GetPeriods points these fields at those of the row being processed. dictype
    ''' maps an account code to the first auxiliary type seen for it.
    ''' </summary>
    Dim dictype As New Dictionary(Of String, String)
    ''' <summary>
    ''' dichs maps a type code to its project codes and the first name seen for each;
    ''' TransferProject and TransferProjectType are built from it.
    ''' </summary>
    Dim dichs As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' listslhs collects accounts that showed a unit or a non-zero quantity.
    ''' </summary>
    Dim listslhs As New List(Of String)
    ''' <summary>
    ''' dicDW keeps the first unit seen per account; TransferAccount prefers it over the Balance's
    ''' own unit.
    ''' </summary>
    Dim dicDW As New Dictionary(Of String, String)

    ''' <summary>
    ''' Sets the connection type to Excel with empty credentials and adds a *.xls search filter; the
    ''' readers later split ConnectParamter.DataBase on ";" to get the workbook paths.
    ''' </summary>
    Protected Overrides Sub Initial()

        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.EXCEL
        CurrentMainConfig.ConnectParamter.User = ""
        CurrentMainConfig.ConnectParamter.Password = ""
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("账数据文件", "*.xls", True))
    End Sub
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Return New List(Of SearchParameter)
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per distinct company and year found in balance-sheet file names shaped
    ''' like 科目余额表_&lt;year&gt;年&lt;month&gt;月_&lt;company&gt;. Example: "科目余额表_2020年3月_A" splits on
    ''' "_" into three parts; the middle part splits on 年 and 月 into "2020" and "3", giving year
    ''' 2020, period 3 and company A. Throws when no file qualifies.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim lst As New List(Of FinRowItem)
        Dim lstCompany As New List(Of String)
        Dim row As FinRowItem
        Dim year As Integer
        Dim period As Integer
        Dim strCompany As String = ""
        ' Opens the main provider over the file list with HDR=NO, so no sheet row is taken as
        ' column names and readers address cells by row and column index; IMEX=1 reads mixed-type
        ' columns as text. The readers later repoint connections at single files with
        ' CreateProviderFrom.
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, Me.CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")
        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFileName As String = GetFileNameWOExt(sFile)
            ' A name must contain the balance-sheet prefix and both the year and month markers; Or
            ' evaluates every test, and any failed test skips the file.
            If Not sFileName.Contains("科目余额表_") Or Not sFileName.Contains("年") Or Not sFileName.Contains("月_") Then Continue For
            Dim strValues() As String = sFileName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            ' A company name containing "_" yields more than three parts, so such a file is
            ' skipped, as is any name with an extra separator.
            If strValues.Length <> 3 Then
                Continue For
            End If

            year = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(0), iDataFormat.iInteger)
            period = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(1), iDataFormat.iInteger)
            strCompany = FormatValue(strValues(2), iDataFormat.iString)
            ' Only the first file for a company and year creates a row, so that file's month
            ' becomes StartPeriod; files for other months of the same year add nothing here. A
            ' year that formats to 0 or an empty company is skipped.
            If strCompany = "" OrElse year = 0 OrElse lstCompany.Contains(strCompany & year) Then
                Continue For
            Else
                lstCompany.Add(strCompany & year)
            End If
            row = New FinRowItem
            row.Code = ""
            row.Name = strCompany
            row.CompanyName = strCompany

            ' Each row gets its own fresh collections so that data read for one company-year never
            ' mixes with another's; GetPeriods later binds the class fields to the four
            ' dictionaries and list added below.
            row.ExpPara.Add(VchList, New List(Of Vch))
            row.ExpPara.Add(BalList, New List(Of Balance))
            row.ExpPara.Add(FAList, New List(Of FA))
            row.ExpPara.Add(TotalAccountCode, New List(Of String))
            row.ExpPara.Add(AccountList, New List(Of Account))
            row.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
            row.ExpPara.Add(QtyBalList, New List(Of QtyBal))
            row.ExpPara.Add("dictype", New Dictionary(Of String, String))
            row.ExpPara.Add("dichs", New Dictionary(Of String, Dictionary(Of String, String)))
            row.ExpPara.Add("listslhs", New List(Of String))
            row.ExpPara.Add("dicDW", New Dictionary(Of String, String))
            ' Each company-year's own period, for GetPeriods.
            row.ExpPara.Add("StartPeriod", period)
            row.YearEnd = 1


            row.Year = year
            lst.Add(row)
        Next
        ' An empty result aborts with an exception, since no balance-sheet file gave a usable
        ' company and year.
        If lst.Count = 0 Then
            Throw New Exception("读取账套信息失败，选择文件中未发现科目余额表或格式有误！")
        End If
        Return lst
    End Function
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' Each row covers one year, taken from its balance-sheet file name, so the list has exactly
    ''' one element.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim lst As New List(Of Integer)
        lst.Add(CurrentRowItem.Year)
        Return lst
    End Function
    ''' <summary>
    ''' Besides listing periods, this rebinds startP, dictype, dichs, listslhs and dicDW to the
    ''' current row's ExpPara entries. The readers and the project and account transfers use these
    ''' fields, so they refer to the current row's tables only once this has run for that row.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim iList As New List(Of Integer)
        startP = CType(CurrentRowItem.ExpPara("StartPeriod"), Integer)
        dictype = CurrentRowItem.ExpPara("dictype")
        dichs = CurrentRowItem.ExpPara("dichs")
        listslhs = CurrentRowItem.ExpPara("listslhs")
        dicDW = CurrentRowItem.ExpPara("dicDW")
        ' A StartPeriod of 0 becomes 1. Example: StartPeriod 3 gives periods 3 through 12, ten in
        ' all; a value above 12 gives an empty list.
        If startP = 0 Then
            startP = 1
        End If
        For i As Integer = startP To 12
            iList.Add(i)
        Next
        Return iList
    End Function

    ''' <summary>
    ''' Runs the readers for the current row in an order that matters: ReadBal fills BalList and
    ''' TotalAccountCode first; uptype types the auxiliary lines ReadBal created; ReadVch adds
    ''' Balances only for accounts still absent from TotalAccountCode; the foreign-currency and
    ''' quantity readers merge into or add to those Balances; ReadAccount runs last, and its list
    ''' must not be empty.
    ''' </summary>
    Protected Overrides Sub CustomizeDataRow(ByRef r As FinRowItem)
        MyBase.CustomizeDataRow(r)
        ReadBal()
        uptype()
        ReadVch()
        ReadFA()
        ReadForeigncurrency()
        ReadQtyBall()

        ReadAccount()


        ' An empty account list fails the row, since TransferAccount and TransferBalance look up
        ' every account there and throw when one is not found.
        If CurrentRowItem.ExpPara(AccountList).Count = 0 Then
            Throw New Exception("选择文件中未发现科目表或格式有误！")
        End If
    End Sub
#Region "提取余额表内的数据行"
    ''' <summary>
    ''' Loads the current company-year's balance sheet into BalList. Files of the balance-sheet name
    ''' pattern are parsed as in GetAccounts. Within a matching file, the first sheet with at least
    ''' four rows ends the method whether or not its headers are found, so one period's sheet is
    ''' read per row.
    ''' </summary>
    Private Sub ReadBal()
        Dim lstD As New List(Of String)
        Dim src As DataTable, dt As DataTable
        Dim iYear, iPeriod As Integer
        Dim dictIndex As New Dictionary(Of String, Integer)
        Dim strCompany As String = ""

        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFileName As String = GetFileNameWOExt(sFile)
            If Not sFileName.Contains("科目余额表_") Or Not sFileName.Contains("年") Or Not sFileName.Contains("月_") Then Continue For
            Dim strValues() As String = sFileName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            If strValues.Length <> 3 Or Not strValues(1).Contains("年") Or Not strValues(1).Contains("月") Then
                Continue For
            End If
            iYear = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(0), iDataFormat.iInteger)
            iPeriod = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(1), iDataFormat.iInteger)
            strCompany = strValues(2)
            ' MainConn is repointed at this file before the company and year test, so afterwards
            ' it refers to the last balance-sheet file examined, even one that belongs to another
            ' row.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.ExtendProperty, sFile)
            If strCompany <> CurrentRowItem.CompanyName OrElse iYear <> CurrentRowItem.Year Then
                Continue For
            End If

            ' The sheet list comes from GetTables and is read through its TABLE_NAME column, which
            ' is then used as the table name in a select.
            src = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If Common.CheckEmpty(src) Then Continue For
            For iSheet As Integer = 0 To src.Rows.Count - 1
                Dim strTableName As String = src.Rows(iSheet).Item("TABLE_NAME")
                Me.CurrentMainConfig.MainConn.CommandText = "select * from [" & strTableName & "]"
                dt = Me.CurrentMainConfig.MainConn.GetDataTable
                ' A sheet with fewer than four rows is skipped; header rows are expected from row
                ' index 2 on.
                If Not Common.CheckEmpty(dt) AndAlso dt.Rows.Count >= 4 Then
                Else
                    Continue For
                End If
                '处理此科目余额表
                If lstD.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                lstD.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)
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
                ' The header search covers row indexes 2 to 10 and stops once the row holding 期末余额
                ' has been scanned, so 本年累计 headers must sit in that row or earlier. Each paired
                ' header spans a debit column and the credit column to its right. Example: 期初余额 in
                ' column 3 sets B_D to 3 and B_C to 4.
                For iRow As Integer = 2 To dt.Rows.Count - 1
                    If iRow > 10 Then Exit For
                    If Not dictIndex("E_C") = -1 Then Exit For
                    For iColumn As Integer = 0 To dt.Columns.Count - 1
                        Dim strColumnName = FormatValue(dt.Rows(iRow)(iColumn), iDataFormat.iString).ToString.Trim
                        If strColumnName = "科目编码" AndAlso dictIndex("AcctCode") = -1 Then dictIndex("AcctCode") = iColumn
                        If strColumnName = "科目名称" AndAlso dictIndex("AcctName") = -1 Then dictIndex("AcctName") = iColumn
                        If strColumnName = "期初余额" AndAlso dictIndex("B_D") = -1 Then dictIndex("B_D") = iColumn : dictIndex("B_C") = iColumn + 1
                        If strColumnName = "本期发生额" AndAlso dictIndex("D") = -1 Then dictIndex("D") = iColumn : dictIndex("C") = iColumn + 1
                        If strColumnName = "期末余额" AndAlso dictIndex("E_D") = -1 Then dictIndex("E_D") = iColumn : dictIndex("E_C") = iColumn + 1
                        ' Like with a trailing * matches any header text starting with 本年累计.
                        If strColumnName Like "本年累计*" AndAlso dictIndex("Y_D") = -1 Then
                            dictIndex("Y_D") = iColumn
                            dictIndex("Y_C") = iColumn + 1
                        End If
                    Next

                Next
                ' All ten indexes are required, and a missing one returns from ReadBal instead of
                ' trying the next sheet; so when AddBalRow is called from here, its Y_D and Y_C
                ' checks always see set indexes.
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
                '读取数据行
                For iRow2 As Integer = 2 To dt.Rows.Count - 1
                    ' Rows are passed on from index 2, header rows included; AddBalRow drops rows
                    ' whose code or name cell is empty or whose code cell is the header text.
                    AddBalRow(dictIndex, iPeriod, dt.Rows(iRow2))
                Next
                ' Returns after the first loaded sheet, so later sheets and other files of this
                ' company-year are not read.
                Return
            Next

        Next
    End Sub
    ''' <summary>
    ''' Turns one balance-sheet row into a Balance with AcctFrom iBal (from the default constructor)
    ''' and lists its account in TotalAccountCode. code keeps the full text of the code cell, while
    ''' AcctCode keeps only the part before the first "-". Example: "1122-001" named X gives
    ''' AcctCode 1122, ProjCode 001, ProjName X and code 1122-001; uptype and
    ''' AddReadForeigncurrencyRow later find this Balance by that full code.
    ''' </summary>
    Private Sub AddBalRow(dictIndex As Dictionary(Of String, Integer), iPeriod As Integer, dr As DataRow)
        Dim SubDim = New Balance
        If FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString) = "" OrElse _
             FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString) = "" Then Return
        ' A repeated header row, whose code cell reads 科目编码 exactly, is dropped.
        If Not FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString) = "科目编码" Then
        Else
            Return
        End If
        SubDim.code = FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString)
        SubDim.IntPeriod = iPeriod
        SubDim.AcctCode = FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString)
        SubDim.AcctName = FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString)
        SubDim.B_D = FormatValue(dr.Item(dictIndex("B_D")), iDataFormat.iDouble)
        SubDim.B_C = FormatValue(dr.Item(dictIndex("B_C")), iDataFormat.iDouble)
        SubDim.D = FormatValue(dr.Item(dictIndex("D")), iDataFormat.iDouble)
        SubDim.C = FormatValue(dr.Item(dictIndex("C")), iDataFormat.iDouble)
        SubDim.E_D = FormatValue(dr.Item(dictIndex("E_D")), iDataFormat.iDouble)
        SubDim.E_C = FormatValue(dr.Item(dictIndex("E_C")), iDataFormat.iDouble)

        If Not dictIndex("Y_D") = -1 Then SubDim.Y_D = FormatValue(dr.Item(dictIndex("Y_D")), iDataFormat.iDouble)
        If Not dictIndex("Y_C") = -1 Then SubDim.Y_C = FormatValue(dr.Item(dictIndex("Y_C")), iDataFormat.iDouble)
        ' IndexOf finds the first "-", so "1122-001-02" gives AcctCode 1122 and ProjCode 001-02.
        If SubDim.AcctCode.IndexOf("-") > -1 Then
            SubDim.ProjCode = SubDim.AcctCode.Substring(SubDim.AcctCode.IndexOf("-") + 1)
            SubDim.ProjName = SubDim.AcctName
            SubDim.AcctCode = SubDim.AcctCode.Substring(0, SubDim.AcctCode.IndexOf("-"))
        End If

        SubDim.FX_Acct_SFQMTH = 0
        SubDim.FX_Acct_SFSLHS = 0
        SubDim.FX_Acct_SLHSDW = ""
        SubDim.FX_Acct_WBBZ = ""
        ' The accumulated amount before this period is year-to-date minus this period: Y_D 500 and
        ' D 120 give FX_BAL_LJJF 380. The credit side works the same way.
        If Not dictIndex("Y_D") = -1 Then
            SubDim.FX_BAL_LJJF = SubDim.Y_D - SubDim.D
        Else
            SubDim.FX_BAL_LJJF = 0
        End If
        If Not dictIndex("Y_C") = -1 Then
            SubDim.FX_BAL_LJDF = SubDim.Y_C - SubDim.C
        Else
            SubDim.FX_BAL_LJDF = 0
        End If

        SubDim.FX_BAL_YBQC = 0
        SubDim.FX_BAL_WBLJJF = 0
        SubDim.FX_BAL_WBLJDF = 0

        SubDim.FX_BAL_SLLJDF = 0
        SubDim.FX_BAL_SLLJJF = 0


        ' Auxiliary lines carry their account's code here, so an account is listed once in
        ' TotalAccountCode however many auxiliary lines it has.
        If Not CurrentRowItem.ExpPara(TotalAccountCode).Contains(SubDim.AcctCode) Then
            CurrentRowItem.ExpPara(TotalAccountCode).Add(SubDim.AcctCode)
        End If
        CurrentRowItem.ExpPara(BalList).Add(SubDim)
    End Sub
#End Region
    ''' <summary>
    ''' Adds auxiliary types and quantity units to Balances that ReadBal created, using a balance
    ''' sheet held inside the voucher workbooks. Files are picked by the year text and 凭证表 in their
    ''' names, with no company check, and only sheets whose name contains 科目余额表 are read. Each typed
    ''' row also registers its account's first type in dictype, its code and name under the type in
    ''' dichs, and any unit in listslhs and dicDW.
    ''' </summary>
    Private Sub uptype()
        Dim conn As DataProvider
        Dim src As DataTable, dt As DataTable
        Dim lstD As New List(Of String)
        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFileName As String = GetFileNameWOExt(sFile)
            If Not sFileName.Contains(CurrentRowItem.Year.ToString) Or GetFileNameWOExt(sFile).IndexOf("凭证表") <= -1 Then Continue For
            ' A separate provider is made for each file, so MainConn is left as it is.
            conn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.ExtendProperty, sFile)

            src = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(src) Then Continue For
            For iSheet As Integer = 0 To src.Rows.Count - 1
                Dim strTableName As String = src.Rows(iSheet).Item("TABLE_NAME")
                If Not strTableName Like "*科目余额表*" Then Continue For
                conn.CommandText = "select * from [" & strTableName & "]"
                ' A sheet that fails to load is skipped, and the search goes on with the next
                ' sheet.
                Try
                    dt = conn.GetDataTable
                Catch ex As Exception
                    Continue For
                End Try

                Dim dictIndex As New Dictionary(Of String, Integer)

                dictIndex.Add("qj", -1)
                dictIndex.Add("kmbm", -1)
                dictIndex.Add("jldw", -1)
                dictIndex.Add("fzlx", -1)
                dictIndex.Add("fzbm", -1)
                dictIndex.Add("fzmc", -1)

                ' The header search covers row indexes 2 to 10 and stops after the row in which
                ' 辅助名称 was found.
                For iRow = 2 To dt.Rows.Count - 1
                    If iRow > 10 Then Exit For
                    If Not dictIndex("fzmc") = -1 Then Exit For
                    For iColumn = 0 To dt.Columns.Count - 1
                        Dim strColumnName = FormatValue(dt.Rows(iRow)(iColumn), iDataFormat.iString).ToString.Trim
                        If strColumnName = "会计期间" AndAlso dictIndex("qj") = -1 Then
                            dictIndex("qj") = iColumn
                        End If
                        If strColumnName = "科目编码" AndAlso dictIndex("kmbm") = -1 Then
                            dictIndex("kmbm") = iColumn
                        End If
                        If strColumnName = "计量单位" AndAlso dictIndex("jldw") = -1 Then
                            dictIndex("jldw") = iColumn
                        End If
                        If strColumnName = "辅助类型" AndAlso dictIndex("fzlx") = -1 Then
                            dictIndex("fzlx") = iColumn
                        End If
                        If strColumnName = "辅助编码" AndAlso dictIndex("fzbm") = -1 Then
                            dictIndex("fzbm") = iColumn
                        End If
                        If strColumnName = "辅助名称" AndAlso dictIndex("fzmc") = -1 Then
                            dictIndex("fzmc") = iColumn
                        End If
                    Next
                Next

                ' All six columns are required. Exit For here leaves the sheet loop, so a sheet
                ' without them also ends the search in the rest of that file and moves on to the
                ' next file.
                If dictIndex("qj") = -1 Then Exit For
                If dictIndex("kmbm") = -1 Then Exit For
                If dictIndex("jldw") = -1 Then Exit For
                If dictIndex("fzlx") = -1 Then Exit For
                If dictIndex("fzbm") = -1 Then Exit For
                If dictIndex("fzmc") = -1 Then Exit For

                '读取数据行


                For iRow As Integer = 2 To dt.Rows.Count - 1

                    ' Rows without an account code, a period or an auxiliary type are skipped, as
                    ' are repeated header rows whose period cell contains 会计期间.
                    If FormatValue(dt.Rows(iRow)(dictIndex("kmbm")), iDataFormat.iString) = "" Then Continue For
                    If FormatValue(dt.Rows(iRow)(dictIndex("qj")), iDataFormat.iString) = "" Then
                        Continue For
                    ElseIf FormatValue(dt.Rows(iRow)(dictIndex("qj")), iDataFormat.iString).ToString.IndexOf("会计期间") > -1 Then
                        Continue For
                    End If

                    If FormatValue(dt.Rows(iRow)(dictIndex("fzlx")), iDataFormat.iString) = "" Then
                        Continue For
                    End If

                    ' _sub starts as a default Balance whose AcctCode is Nothing, and VB treats
                    ' Nothing as equal to "", so when no Balance has the full code kmbm-fzbm the
                    ' row changes nothing. Example: kmbm 1122 and fzbm 001 look for code 1122-001,
                    ' as AddBalRow stores it.
                    Dim _sub As Balance = New Balance
                    Dim dl As List(Of Balance) = CurrentRowItem.ExpPara(BalList)
                    Dim itemP As Integer
                    For itemP = 0 To dl.Count - 1
                        Dim b As Balance = dl(itemP)
                        If b.code = FormatValue(dt.Rows(iRow)(dictIndex("kmbm")), iDataFormat.iString) & "-" & FormatValue(dt.Rows(iRow)(dictIndex("fzbm")), iDataFormat.iString) Then
                            _sub = dl(itemP)
                            Exit For
                        End If
                    Next
                    If Not _sub.AcctCode = "" Then
                        Dim projecttypecode As String = ""
                        ' Type names other than the six listed leave projecttypecode empty; the
                        ' Balance then gets that empty type and nothing is registered.
                        Select Case FormatValue(dt.Rows(iRow)(dictIndex("fzlx")), iDataFormat.iString)
                            Case "客户" : projecttypecode = "KH"
                            Case "供应商" : projecttypecode = "GYS"
                            Case "存货" : projecttypecode = "CH"
                            Case "项目" : projecttypecode = "XM"
                            Case "员工" : projecttypecode = "ZY"
                            Case "部门" : projecttypecode = "BM"
                        End Select
                        _sub.ProjTypeCode = projecttypecode
                        If Not projecttypecode = "" Then
                            ' dictype keeps the first type met for an account; dichs keeps the
                            ' first name met for a code within a type.
                            If Not dictype.ContainsKey(_sub.AcctCode) Then
                                dictype.Add(_sub.AcctCode, projecttypecode)
                            End If
                            If Not dichs.ContainsKey(projecttypecode) Then
                                dichs.Add(projecttypecode, New Dictionary(Of String, String))
                                dichs(projecttypecode).Add(FormatValue(dt.Rows(iRow)(dictIndex("fzbm")), iDataFormat.iString), FormatValue(dt.Rows(iRow)(dictIndex("fzmc")), iDataFormat.iString))
                            Else
                                If Not dichs(projecttypecode).ContainsKey(FormatValue(dt.Rows(iRow)(dictIndex("fzbm")), iDataFormat.iString)) Then
                                    dichs(projecttypecode).Add(FormatValue(dt.Rows(iRow)(dictIndex("fzbm")), iDataFormat.iString), FormatValue(dt.Rows(iRow)(dictIndex("fzmc")), iDataFormat.iString))
                                End If
                            End If
                        End If

                        ' A non-empty unit marks the Balance as quantity-tracked; dicDW keeps the
                        ' first unit per account, and TransferAccount prefers that over the
                        ' Balance's own unit.
                        If FormatValue(dt.Rows(iRow)(dictIndex("jldw")), iDataFormat.iString) <> "" Then
                            If Not listslhs.Contains(_sub.AcctCode) Then
                                listslhs.Add(_sub.AcctCode)
                            End If
                            If Not dicDW.ContainsKey(_sub.AcctCode) Then
                                dicDW.Add(_sub.AcctCode, FormatValue(dt.Rows(iRow)(dictIndex("jldw")), iDataFormat.iString))
                            End If
                            _sub.FX_Acct_SFSLHS = 1
                            _sub.FX_Acct_SLHSDW = FormatValue(dt.Rows(iRow)(dictIndex("jldw")), iDataFormat.iString)
                        End If
                        ' Balance is a structure, so _sub is a copy; writing it back by index is
                        ' what stores the change in the list.
                        dl(itemP) = _sub
                        CurrentRowItem.ExpPara(BalList) = dl
                    End If
                Next
            Next
        Next
    End Sub
#Region "提取科目表内的数据行"
    ''' <summary>
    ''' Loads the account table into AccountList. Files are picked when the full path matches
    ''' *科目表_*, with no company or year check, so the same table serves every row. Unlike the
    ''' balance readers, a sheet without all four headers only moves the search on to the next
    ''' sheet; the first sheet whose headers are found ends the method.
    ''' </summary>
    Private Sub ReadAccount()
        Dim conn As DataProvider
        Dim dt As DataTable, src As DataTable
        Dim dictIndex As New Dictionary(Of String, Integer)
        Dim strCompany As String = ""
        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            If Not sFile Like "*科目表_*" Then Continue For
            conn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.ExtendProperty, sFile)
            src = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(src) Then Continue For
            For iSheet As Integer = 0 To src.Rows.Count - 1
                Dim strTableName As String = src.Rows(iSheet).Item("TABLE_NAME")
                conn.CommandText = "select * from [" & strTableName & "]"

                dt = conn.GetDataTable
                If Not Common.CheckEmpty(dt) AndAlso dt.Rows.Count >= 4 Then
                Else
                    Continue For
                End If

                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("AcctCode", -1)
                dictIndex.Add("AcctName", -1)
                dictIndex.Add("AcctDC", -1)
                dictIndex.Add("AcctLB", -1)

                ' The header search starts at row index 0 and stops after the row in which 余额方向
                ' was found, at index 10 at the latest.
                For iRow As Integer = 0 To dt.Rows.Count - 1
                    If iRow > 10 Then Exit For
                    If Not dictIndex("AcctDC") = -1 Then Exit For
                    For iColumn As Integer = 0 To dt.Columns.Count - 1
                        Dim strColumnName = FormatValue(dt.Rows(iRow)(iColumn), iDataFormat.iString).ToString.Trim
                        If strColumnName = "科目编码" AndAlso dictIndex("AcctCode") = -1 Then dictIndex("AcctCode") = iColumn
                        If strColumnName = "科目名称" AndAlso dictIndex("AcctName") = -1 Then dictIndex("AcctName") = iColumn
                        If strColumnName = "余额方向" AndAlso dictIndex("AcctDC") = -1 Then dictIndex("AcctDC") = iColumn
                        If strColumnName = "科目类别" AndAlso dictIndex("AcctLB") = -1 Then dictIndex("AcctLB") = iColumn
                    Next

                Next
                If dictIndex("AcctCode") = -1 Then Continue For
                If dictIndex("AcctName") = -1 Then Continue For
                If dictIndex("AcctDC") = -1 Then Continue For
                If dictIndex("AcctLB") = -1 Then Continue For

                ' All rows are passed, header rows included; AddAccountRow drops those.
                For iRow2 As Integer = 0 To dt.Rows.Count - 1
                    AddAccountRow(dictIndex, dt.Rows(iRow2))
                Next
                Return
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends one account with its direction and category text exactly as read. Rows with an empty
    ''' code or name are dropped, as are rows whose code cell contains 科目编码 anywhere, a looser test
    ''' than the exact match AddBalRow uses.
    ''' </summary>
    Private Sub AddAccountRow(dictIndex As Dictionary(Of String, Integer), dr As DataRow)
        Dim Account = New Account
        If FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString) = "" OrElse _
             FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString) = "" Then Return
        If FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString).ToString.IndexOf("科目编码") <= -1 Then
        Else
            Return
        End If
        Account.AcctCode = FormatValue(dr.Item(dictIndex("AcctCode")), iDataFormat.iString)
        Account.AcctName = FormatValue(dr.Item(dictIndex("AcctName")), iDataFormat.iString)
        Account.AcctDC = FormatValue(dr.Item(dictIndex("AcctDC")), iDataFormat.iString)
        Account.AcctLB = FormatValue(dr.Item(dictIndex("AcctLB")), iDataFormat.iString)
        CurrentRowItem.ExpPara(AccountList).Add(Account)
    End Sub
#End Region
#Region "提取外币余额表内的数据行"
    ''' <summary>
    ''' Reads the foreign-currency balance sheet, named like the balance sheet but with the prefix
    ''' 外币金额式余额表_. Each file's sheets are loaded before its company and year are compared with the
    ''' current row, and the first matching sheet with at least four rows ends the method, whether
    ''' its headers are found or not.
    ''' </summary>
    Private Sub ReadForeigncurrency()

        Dim conn As DataProvider
        Dim lstD As New List(Of String)
        Dim src As DataTable, dt As DataTable
        Dim iYear, iPeriod As Integer
        Dim dictIndex As New Dictionary(Of String, Integer)
        Dim strCompany As String = ""

        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFileName As String = GetFileNameWOExt(sFile)
            If Not sFileName.Contains("外币金额式余额表_") Or Not sFileName.Contains("年") Or Not sFileName.Contains("月_") Then Continue For
            Dim strValues() As String = sFileName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            If strValues.Length <> 3 Or Not strValues(1).Contains("年") Or Not strValues(1).Contains("月") Then
                Continue For
            End If
            iYear = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(0), iDataFormat.iInteger)
            iPeriod = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(1), iDataFormat.iInteger)
            strCompany = strValues(2)

            conn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.ExtendProperty, sFile)

            src = SQLOperator.GetTables(conn, "")

            If Common.CheckEmpty(src) Then Continue For
            For iSheet As Integer = 0 To src.Rows.Count - 1
                Dim strTableName As String = src.Rows(iSheet).Item("TABLE_NAME")
                conn.CommandText = "select * from [" & strTableName & "]"
                dt = conn.GetDataTable
                If Not Common.CheckEmpty(dt) AndAlso dt.Rows.Count >= 4 Then
                Else
                    Continue For
                End If
                If iYear = 0 Then Continue For
                If strCompany = CurrentRowItem.CompanyName AndAlso iYear = CurrentRowItem.Year Then
                Else
                    Continue For
                End If
                If lstD.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                lstD.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)
                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("KMDM", -1)
                dictIndex.Add("KMMC", -1)


                dictIndex.Add("BZ", -1)
                dictIndex.Add("QCJFYB", -1)
                dictIndex.Add("BQJFYB", -1)
                dictIndex.Add("BNJFYBLJ", -1)
                dictIndex.Add("QMJFYB", -1)

                ' Each amount header covers four columns; only the first column's index is stored,
                ' and AddReadForeigncurrencyRow reads the next three by offset. The 本年累计发生额 group
                ' is optional; the others are required.
                For iRow As Integer = 2 To dt.Rows.Count - 1
                    If iRow > 10 Then Exit For
                    If Not dictIndex("QMJFYB") = -1 Then Exit For
                    For iColumn As Integer = 0 To dt.Columns.Count - 1
                        Dim strColumnName = FormatValue(dt.Rows(iRow)(iColumn), iDataFormat.iString).ToString.Trim

                        If strColumnName = "科目编码" AndAlso dictIndex("KMDM") = -1 Then dictIndex("KMDM") = iColumn
                        If strColumnName = "科目名称" AndAlso dictIndex("KMMC") = -1 Then dictIndex("KMMC") = iColumn


                        If strColumnName = "币种" AndAlso dictIndex("BZ") = -1 Then dictIndex("BZ") = iColumn
                        If strColumnName = "期初余额" AndAlso dictIndex("QCJFYB") = -1 Then
                            dictIndex("QCJFYB") = iColumn
                        End If
                        If strColumnName = "本期发生额" AndAlso dictIndex("BQJFYB") = -1 Then
                            dictIndex("BQJFYB") = iColumn
                        End If
                        If strColumnName = "期末余额" AndAlso dictIndex("QMJFYB") = -1 Then
                            dictIndex("QMJFYB") = iColumn
                        End If
                        If strColumnName = "本年累计发生额" AndAlso dictIndex("BNJFYBLJ") = -1 Then
                            dictIndex("BNJFYBLJ") = iColumn
                        End If
                    Next

                Next
                ' A required column that is not found returns from the method without trying
                ' further sheets.
                If dictIndex("KMDM") = -1 Then Return
                If dictIndex("KMMC") = -1 Then Return

                If dictIndex("BZ") = -1 Then Return

                If dictIndex("QCJFYB") = -1 Then Return

                If dictIndex("BQJFYB") = -1 Then Return

                If dictIndex("QMJFYB") = -1 Then Return


                '读取数据行
                For iRow2 As Integer = 2 To dt.Rows.Count - 1
                    AddReadForeigncurrencyRow(dictIndex, iPeriod, dt.Rows(iRow2))
                Next
                Return
            Next

        Next
    End Sub

    ''' <summary>
    ''' Records one foreign-currency row and merges it into BalList. The header column of each
    ''' amount group and the three columns after it fill that group's four fields in declaration
    ''' order. code keeps the full code text, and KMDM is cut to the part before the first "-".
    ''' </summary>
    Private Sub AddReadForeigncurrencyRow(dictIndex As Dictionary(Of String, Integer), iPeriod As Integer, dr As DataRow)
        Dim ReadForeigncurrency = New Foreigncurrency
        If FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "" OrElse FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString) = "" Then Return
        If Not FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "科目编码" Then
        Else
            Return
        End If
        Dim DimBal As Balance
        Dim code As String = ""
        ReadForeigncurrency.IntPeriod = iPeriod
        ReadForeigncurrency.KMDM = FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString)
        code = FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString)

        ReadForeigncurrency.KMMC = FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString)

        ReadForeigncurrency.BZ = FormatValue(dr.Item(dictIndex("BZ")), iDataFormat.iString)

        ' Example: with 期初余额 in column 4, QCJFYB comes from column 4, QCJFBWB from 5, QCDFYB from
        ' 6 and QCDFBWB from 7.
        ReadForeigncurrency.QCJFYB = FormatValue(dr.Item(dictIndex("QCJFYB")), iDataFormat.iDouble)
        ReadForeigncurrency.QCJFBWB = FormatValue(dr.Item(dictIndex("QCJFYB") + 1), iDataFormat.iDouble)
        ReadForeigncurrency.QCDFYB = FormatValue(dr.Item(dictIndex("QCJFYB") + 2), iDataFormat.iDouble)
        ReadForeigncurrency.QCDFBWB = FormatValue(dr.Item(dictIndex("QCJFYB") + 3), iDataFormat.iDouble)

        ReadForeigncurrency.BQJFYB = FormatValue(dr.Item(dictIndex("BQJFYB")), iDataFormat.iDouble)
        ReadForeigncurrency.BQJFBWB = FormatValue(dr.Item(dictIndex("BQJFYB") + 1), iDataFormat.iDouble)
        ReadForeigncurrency.BQDFYB = FormatValue(dr.Item(dictIndex("BQJFYB") + 2), iDataFormat.iDouble)
        ReadForeigncurrency.BQDFBWB = FormatValue(dr.Item(dictIndex("BQJFYB") + 3), iDataFormat.iDouble)

        ' Without the cumulative group these four fields stay 0, and the accumulated amounts
        ' derived from them below are set to 0.
        If Not dictIndex("BNJFYBLJ") = -1 Then
            ReadForeigncurrency.BNJFYBLJ = FormatValue(dr.Item(dictIndex("BNJFYBLJ")), iDataFormat.iDouble)
            ReadForeigncurrency.BNJFBWBLJ = FormatValue(dr.Item(dictIndex("BNJFYBLJ") + 1), iDataFormat.iDouble)
            ReadForeigncurrency.BNDFYBLJ = FormatValue(dr.Item(dictIndex("BNJFYBLJ") + 2), iDataFormat.iDouble)
            ReadForeigncurrency.BNDFBNWLJ = FormatValue(dr.Item(dictIndex("BNJFYBLJ") + 3), iDataFormat.iDouble)
        End If

        ReadForeigncurrency.QMJFYB = FormatValue(dr.Item(dictIndex("QMJFYB")), iDataFormat.iDouble)
        ReadForeigncurrency.QMJFBWB = FormatValue(dr.Item(dictIndex("QMJFYB") + 1), iDataFormat.iDouble)
        ReadForeigncurrency.QMDFYB = FormatValue(dr.Item(dictIndex("QMJFYB") + 2), iDataFormat.iDouble)
        ReadForeigncurrency.QMDFBWB = FormatValue(dr.Item(dictIndex("QMJFYB") + 3), iDataFormat.iDouble)

        If ReadForeigncurrency.KMDM.Contains("-") Then
            ReadForeigncurrency.KMDM = ReadForeigncurrency.KMDM.Split("-")(0)
        End If
        ' An account not in the balance sheet gets a new Balance per full code with IntPeriod 0 and
        ' zero period amounts. Only opening and accumulated values come from this sheet.
        If Not CurrentRowItem.ExpPara(TotalAccountCode).Contains(ReadForeigncurrency.KMDM) OrElse Not HasMatchingBalance(ReadForeigncurrency.KMDM, code) Then
            DimBal = New Balance(AcctFrom.iWB)
            DimBal.IntPeriod = 0
            DimBal.AcctCode = ReadForeigncurrency.KMDM
            DimBal.code = code
            DimBal.AcctName = ReadForeigncurrency.KMMC
            ' The opening group's columns at offsets 1 and 3 become B_D and B_C, and those at
            ' offsets 0 and 2 become B_WB_D and B_WB_C, which TransferBalance signs by account
            ' direction.
            DimBal.B_D = ReadForeigncurrency.QCJFBWB
            DimBal.B_C = ReadForeigncurrency.QCDFBWB
            DimBal.D = 0
            DimBal.C = 0
            DimBal.E_D = 0
            DimBal.E_C = 0
            DimBal.B_Num = 0

            DimBal.B_WB_D = ReadForeigncurrency.QCJFYB
            DimBal.B_WB_C = ReadForeigncurrency.QCDFYB
            DimBal.FX_Acct_SFQMTH = 0
            DimBal.FX_Acct_SFSLHS = 0
            DimBal.FX_Acct_SLHSDW = ""
            DimBal.FX_Acct_WBBZ = ReadForeigncurrency.BZ
            If Not dictIndex("BNJFYBLJ") = -1 Then
                ' Accumulated amounts before this period are the cumulative group minus this
                ' period's group: BNJFYBLJ 900 and BQJFYB 200 give FX_BAL_WBLJJF 700.
                DimBal.FX_BAL_LJJF = ReadForeigncurrency.BNJFBWBLJ - ReadForeigncurrency.BQJFBWB
                DimBal.FX_BAL_LJDF = ReadForeigncurrency.BNDFBNWLJ - ReadForeigncurrency.BQDFBWB
                DimBal.FX_BAL_WBLJJF = ReadForeigncurrency.BNJFYBLJ - ReadForeigncurrency.BQJFYB
                DimBal.FX_BAL_WBLJDF = ReadForeigncurrency.BNDFYBLJ - ReadForeigncurrency.BQDFYB
            Else
                DimBal.FX_BAL_LJJF = 0
                DimBal.FX_BAL_LJDF = 0
                DimBal.FX_BAL_WBLJJF = 0
                DimBal.FX_BAL_WBLJDF = 0
            End If


            ' FX_BAL_YBQC takes the offset-2 opening amount when it is positive and otherwise the
            ' offset-0 amount, so a negative offset-2 value falls through to the other column.
            DimBal.FX_BAL_YBQC = IIf(ReadForeigncurrency.QCDFYB > 0, ReadForeigncurrency.QCDFYB, ReadForeigncurrency.QCJFYB)

            DimBal.FX_BAL_SLLJDF = 0
            DimBal.FX_BAL_SLLJJF = 0

            DimBal.ProjCode = ""
            DimBal.ProjName = ""
            ' ProjCode here is only the second "-" segment: "1002-01-03" gives 01, where AddBalRow
            ' would keep 01-03.
            If code.Contains("-") Then
                DimBal.ProjCode = code.Split("-")(1)
                DimBal.ProjName = ReadForeigncurrency.KMMC
            End If

            CurrentRowItem.ExpPara(BalList).Add(DimBal)
            If Not CurrentRowItem.ExpPara(TotalAccountCode).Contains(DimBal.AcctCode) Then CurrentRowItem.ExpPara(TotalAccountCode).Add(DimBal.AcctCode)
        Else
            ' Balance rows created by ReadVch and ReadQtyBall do not set `code`, so only rows from
            ' AddBalRow or this reader can match. When nothing matches, DimBal stays a default value
            ' whose Nothing AcctCode compares equal to "", and no update is made.
            Dim dl As List(Of Balance) = CurrentRowItem.ExpPara(BalList)
            Dim itemP As Integer
            For itemP = 0 To dl.Count - 1
                Dim _sub As Balance = dl(itemP)
                If _sub.code = code Then
                    DimBal = dl(itemP)
                    Exit For
                End If
            Next

            ' Only the foreign-currency fields are refreshed; the amounts and accumulated values
            ' already set by AddBalRow stay as they were.
            If Not DimBal.AcctCode = "" Then
                DimBal.B_WB_D = ReadForeigncurrency.QCJFYB
                DimBal.B_WB_C = ReadForeigncurrency.QCDFYB
                DimBal.FX_Acct_WBBZ = ReadForeigncurrency.BZ
                If Not dictIndex("BNJFYBLJ") = -1 Then

                    DimBal.FX_BAL_WBLJJF = ReadForeigncurrency.BNJFYBLJ - ReadForeigncurrency.BQJFYB

                    DimBal.FX_BAL_WBLJDF = ReadForeigncurrency.BNDFYBLJ - ReadForeigncurrency.BQDFYB

                Else
                    DimBal.FX_BAL_WBLJJF = 0
                    DimBal.FX_BAL_WBLJDF = 0
                End If
                ' Balance is a structure, so the changed copy is written back by index.
                dl(itemP) = DimBal
                CurrentRowItem.ExpPara(BalList) = dl
            End If
        End If

        ' The row is kept in ForeigncurrencyList whether or not a Balance was created or updated.
        CurrentRowItem.ExpPara(ForeigncurrencyList).Add(ReadForeigncurrency)
    End Sub

    ''' <summary>
    ''' True when a Balance already has this full code, or the account has a Balance that did not
    ''' come from the foreign-currency sheet.
    ''' </summary>
    Private Function HasMatchingBalance(sAcctCode As String, sCode As String) As Boolean
        For Each b As Balance In CurrentRowItem.ExpPara(BalList)
            If b.code = sCode Then Return True
            If b.AcctCode = sAcctCode AndAlso Not b.AcctFrom = AcctFrom.iWB Then Return True
        Next
        Return False
    End Function
#End Region
#Region "提取数量余额表内的数据行"
    ''' <summary>
    ''' Reads the quantity balance sheet. The company and the year are compared with the current
    ''' row. As in the other readers, the first sheet with headers ends the method.
    ''' </summary>
    Private Sub ReadQtyBall()

        Dim conn As DataProvider
        Dim lstD As New List(Of String)
        Dim src As DataTable, dt As DataTable
        Dim iYear, iPeriod As Integer
        Dim dictIndex As New Dictionary(Of String, Integer)
        Dim strCompany As String = ""

        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFileName As String = GetFileNameWOExt(sFile)
            If Not sFileName.Contains("数量金额式余额表_") Or Not sFileName.Contains("年") Or Not sFileName.Contains("月_") Then Continue For
            Dim strValues() As String = sFileName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            If strValues.Length <> 3 Or Not strValues(1).Contains("年") Or Not strValues(1).Contains("月") Then
                Continue For
            End If
            iYear = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(0), iDataFormat.iInteger)
            iPeriod = FormatValue(strValues(1).Split(New String() {"年", "月"}, StringSplitOptions.RemoveEmptyEntries)(1), iDataFormat.iInteger)
            strCompany = strValues(2)
            conn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.ExtendProperty, sFile)

            src = SQLOperator.GetTables(conn, "")

            If Common.CheckEmpty(src) Then Continue For
            For iSheet As Integer = 0 To src.Rows.Count - 1
                Dim strTableName As String = src.Rows(iSheet).Item("TABLE_NAME")
                conn.CommandText = "select * from [" & strTableName & "]"
                dt = conn.GetDataTable
                If Not Common.CheckEmpty(dt) AndAlso dt.Rows.Count >= 4 Then
                Else
                    Continue For
                End If
                ' A company part that formats empty skips the sheet, as does one that differs from
                ' the current row's company or year.
                If strCompany = "" Then Continue For
                If Not strCompany = CurrentRowItem.CompanyName OrElse Not iYear = CurrentRowItem.Year Then Continue For
                If lstD.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                lstD.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)
                dictIndex = New Dictionary(Of String, Integer)
                dictIndex.Add("KMDM", -1)
                dictIndex.Add("KMMC", -1)
                dictIndex.Add("JLDW", -1)
                dictIndex.Add("QCSL", -1)
                dictIndex.Add("BQRKSL", -1)
                dictIndex.Add("QMSL", -1)
                dictIndex.Add("BNRKSL", -1)
                ' The header search here starts at row index 1, one row earlier than in the other
                ' balance readers, and looks for 科目编号 rather than 科目编码 as the code header. 本年累计发生额
                ' only has to appear somewhere inside the header text.
                For iRow As Integer = 1 To dt.Rows.Count - 1
                    If iRow > 10 Then Exit For
                    If Not dictIndex("QMSL") = -1 Then Exit For
                    For iColumn As Integer = 0 To dt.Columns.Count - 1
                        Dim strColumnName = FormatValue(dt.Rows(iRow)(iColumn), iDataFormat.iString).ToString.Trim
                        If strColumnName = "科目编号" AndAlso dictIndex("KMDM") = -1 Then dictIndex("KMDM") = iColumn
                        If strColumnName = "科目名称" AndAlso dictIndex("KMMC") = -1 Then dictIndex("KMMC") = iColumn
                        If strColumnName = "计量单位" AndAlso dictIndex("JLDW") = -1 Then dictIndex("JLDW") = iColumn
                        If strColumnName = "期初余额" AndAlso dictIndex("QCSL") = -1 Then dictIndex("QCSL") = iColumn
                        If strColumnName = "本期发生额" AndAlso dictIndex("BQRKSL") = -1 Then dictIndex("BQRKSL") = iColumn
                        If strColumnName = "期末余额" AndAlso dictIndex("QMSL") = -1 Then dictIndex("QMSL") = iColumn

                        If strColumnName.IndexOf("本年累计发生额") > -1 AndAlso dictIndex("BNRKSL") = -1 Then dictIndex("BNRKSL") = iColumn

                    Next

                Next
                ' Six columns are required; the cumulative group is optional.
                If dictIndex("KMDM") = -1 Then Return
                If dictIndex("KMMC") = -1 Then Return
                If dictIndex("JLDW") = -1 Then Return
                If dictIndex("QCSL") = -1 Then Return
                If dictIndex("BQRKSL") = -1 Then Return
                If dictIndex("QMSL") = -1 Then Return
                '读取数据行
                For iRow2 As Integer = 2 To dt.Rows.Count - 1
                    ' Data rows start at index 2 even when headers are found at index 1;
                    ' AddReadQtyBallRow drops header rows by their code cell.
                    AddReadQtyBallRow(dictIndex, iPeriod, dt.Rows(iRow2))
                Next
                Return
            Next

        Next
    End Sub
    ''' <summary>
    ''' Records one quantity-balance row and merges it into BalList. The opening group is laid out
    ''' unlike the others: its header column holds a direction marker, the next two fill QCSL and
    ''' QCDJ, and the third after it holds the amount, which goes to QCJF when the marker is 借 and
    ''' to QCDF for any other text, empty included.
    ''' </summary>
    Private Sub AddReadQtyBallRow(dictIndex As Dictionary(Of String, Integer), iPeriod As Integer, dr As DataRow)
        Dim ReadQtyBall = New QtyBal
        If FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "" OrElse FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString) = "" Then Return
        If Not FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString) = "科目编号" Then
        Else
            Return
        End If
        Dim DimBal As Balance
        Dim code As String = ""
        ReadQtyBall.IntPeriod = iPeriod
        ReadQtyBall.KMDM = FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString)
        code = FormatValue(dr.Item(dictIndex("KMDM")), iDataFormat.iString)
        ReadQtyBall.KMMC = FormatValue(dr.Item(dictIndex("KMMC")), iDataFormat.iString)
        ' KMDM and KMMC are both cut before the first "-", so a line "1405-01" named "A-B" is
        ' stored under 1405 and A, while code keeps 1405-01.
        If ReadQtyBall.KMDM.Contains("-") Then ReadQtyBall.KMDM = ReadQtyBall.KMDM.Substring(0, ReadQtyBall.KMDM.IndexOf("-"))
        If ReadQtyBall.KMMC.Contains("-") Then ReadQtyBall.KMMC = ReadQtyBall.KMMC.Substring(0, ReadQtyBall.KMMC.IndexOf("-"))
        ReadQtyBall.JLDW = FormatValue(dr.Item(dictIndex("JLDW")), iDataFormat.iString)

        ReadQtyBall.QCSL = FormatValue(dr.Item(dictIndex("QCSL") + 1), iDataFormat.iDouble)
        ReadQtyBall.QCDJ = FormatValue(dr.Item(dictIndex("QCSL") + 2), iDataFormat.iDouble)

        ReadQtyBall.QCJF = 0
        ReadQtyBall.QCDF = 0
        ' Example: marker 借 with 3000 at offset 3 gives QCJF 3000 and QCDF 0; marker 贷 gives QCDF
        ' 3000 instead.
        If FormatValue(dr.Item(dictIndex("QCSL")), iDataFormat.iString) = "借" Then
            ReadQtyBall.QCJF = FormatValue(dr.Item(dictIndex("QCSL") + 3), iDataFormat.iDouble)
        Else
            ReadQtyBall.QCDF = FormatValue(dr.Item(dictIndex("QCSL") + 3), iDataFormat.iDouble)
        End If

        ReadQtyBall.BQRKSL = FormatValue(dr.Item(dictIndex("BQRKSL")), iDataFormat.iDouble)
        ReadQtyBall.BQRKJE = FormatValue(dr.Item(dictIndex("BQRKSL") + 1), iDataFormat.iDouble)
        ReadQtyBall.BQCKSL = FormatValue(dr.Item(dictIndex("BQRKSL") + 2), iDataFormat.iDouble)
        ReadQtyBall.BQCKJE = FormatValue(dr.Item(dictIndex("BQRKSL") + 3), iDataFormat.iDouble)

        If Not dictIndex("BNRKSL") = -1 Then
            ReadQtyBall.BNRKSL = FormatValue(dr.Item(dictIndex("BNRKSL")), iDataFormat.iDouble)
            ReadQtyBall.BNRKJE = FormatValue(dr.Item(dictIndex("BNRKSL") + 1), iDataFormat.iDouble)
            ReadQtyBall.BNCKSL = FormatValue(dr.Item(dictIndex("BNRKSL") + 2), iDataFormat.iDouble)
            ReadQtyBall.BNCKJE = FormatValue(dr.Item(dictIndex("BNRKSL") + 3), iDataFormat.iDouble)
        End If
        ' The closing group has no marker column: QMSL, QMDJ, QMJF and QMDF come from offsets 0 to
        ' 3.
        ReadQtyBall.QMSL = FormatValue(dr.Item(dictIndex("QMSL")), iDataFormat.iDouble)
        ReadQtyBall.QMDJ = FormatValue(dr.Item(dictIndex("QMSL") + 1), iDataFormat.iDouble)
        ReadQtyBall.QMJF = FormatValue(dr.Item(dictIndex("QMSL") + 2), iDataFormat.iDouble)
        ReadQtyBall.QMDF = FormatValue(dr.Item(dictIndex("QMSL") + 3), iDataFormat.iDouble)

        ' Only the account code is tested here, not HasMatchingBalance as in the foreign-currency
        ' reader, so a second line of an account this method added goes to the update branch,
        ' finds no Balance by code and changes nothing.
        If Not CurrentRowItem.ExpPara(TotalAccountCode).Contains(ReadQtyBall.KMDM) Then
            DimBal = New Balance(AcctFrom.iQty)
            DimBal.IntPeriod = 0
            DimBal.AcctCode = ReadQtyBall.KMDM
            DimBal.AcctName = ReadQtyBall.KMMC
            DimBal.B_D = ReadQtyBall.QCJF
            DimBal.B_C = ReadQtyBall.QCDF
            DimBal.D = 0
            DimBal.C = 0
            DimBal.E_D = 0
            DimBal.E_C = 0
            DimBal.B_WB_D = 0
            DimBal.B_WB_C = 0
            ' B_Num carries the opening quantity, which TransferBalance writes as BegQty.
            DimBal.B_Num = ReadQtyBall.QCSL
            DimBal.FX_Acct_SFQMTH = 0
            DimBal.FX_Acct_SFSLHS = 1
            DimBal.FX_Acct_SLHSDW = ReadQtyBall.JLDW
            DimBal.FX_Acct_WBBZ = ""
            If Not dictIndex("BNRKSL") = -1 Then
                ' Values accumulated before this period: BNRKJE 800 minus BQRKJE 200 gives
                ' FX_BAL_LJJF 600, and quantities follow the same pattern.
                DimBal.FX_BAL_LJJF = ReadQtyBall.BNRKJE - ReadQtyBall.BQRKJE
                DimBal.FX_BAL_LJDF = ReadQtyBall.BNCKJE - ReadQtyBall.BQCKJE
                DimBal.FX_BAL_SLLJJF = ReadQtyBall.BNRKSL - ReadQtyBall.BQRKSL
                DimBal.FX_BAL_SLLJDF = ReadQtyBall.BNCKSL - ReadQtyBall.BQCKSL
            Else
                DimBal.FX_BAL_LJJF = 0
                DimBal.FX_BAL_LJDF = 0
                DimBal.FX_BAL_SLLJJF = 0
                DimBal.FX_BAL_SLLJDF = 0
            End If


            DimBal.FX_BAL_YBQC = 0
            DimBal.FX_BAL_WBLJJF = 0
            DimBal.FX_BAL_WBLJDF = 0

            DimBal.ProjCode = ""
            DimBal.ProjName = ""
            If code.Contains("-") Then
                DimBal.ProjCode = code.Split("-")(1)
                DimBal.ProjName = ReadQtyBall.KMMC
            End If

            CurrentRowItem.ExpPara(BalList).Add(DimBal)
            ' Added without a Contains check, because this branch runs only when the code is not
            ' yet listed.
            CurrentRowItem.ExpPara(TotalAccountCode).Add(DimBal.AcctCode)
        Else
            Dim dl As List(Of Balance) = CurrentRowItem.ExpPara(BalList)
            Dim itemP As Integer
            For itemP = 0 To dl.Count - 1
                Dim _sub As Balance = dl(itemP)
                If _sub.code = code Then
                    DimBal = dl(itemP)
                    Exit For
                End If
            Next

            ' When a Balance matches the full code, only its quantity fields are set; the amounts
            ' from the balance sheet stay.
            If Not DimBal.AcctCode = "" Then
                DimBal.B_Num = ReadQtyBall.QCSL
                DimBal.FX_Acct_SFSLHS = 1
                DimBal.FX_Acct_SLHSDW = ReadQtyBall.JLDW
                If Not dictIndex("BNRKSL") = -1 Then

                    DimBal.FX_BAL_SLLJJF = ReadQtyBall.BNRKSL - ReadQtyBall.BQRKSL

                    DimBal.FX_BAL_SLLJDF = ReadQtyBall.BNCKSL - ReadQtyBall.BQCKSL

                Else
                    DimBal.FX_BAL_SLLJJF = 0
                    DimBal.FX_BAL_SLLJDF = 0
                End If
                dl(itemP) = DimBal
                CurrentRowItem.ExpPara(BalList) = dl
            End If
        End If

        ' Every row that passes the filters is kept in QtyBalList, merged or not.
        CurrentRowItem.ExpPara(QtyBalList).Add(ReadQtyBall)
    End Sub
#End Region
#Region "提取凭证表内的数据行"
    ''' <summary>
    ''' Loads voucher lines into VchList from sheets whose name contains 凭证序时簿, in files whose name
    ''' contains the current year and 凭证表, with no company check. Unlike the balance readers, it
    ''' reads every qualifying sheet of every qualifying file; the file-plus-sheet key only stops
    ''' the same sheet from being read twice.
    ''' </summary>
    Private Sub ReadVch()
        Dim conn As DataProvider
        Dim dt As DataTable, src As DataTable
        Dim lstD As New List(Of String)
        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            Dim sFileName As String = GetFileNameWOExt(sFile)
            If Not sFileName.Contains(CurrentRowItem.Year.ToString) Or GetFileNameWOExt(sFile).IndexOf("凭证表") <= -1 Then Continue For
            conn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.ExtendProperty, sFile)

            src = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(src) Then Continue For
            For iSheet As Integer = 0 To src.Rows.Count - 1
                Dim strTableName As String = src.Rows(iSheet).Item("TABLE_NAME")
                If Not strTableName Like "*凭证序时簿*" Then Continue For
                conn.CommandText = "select * from [" & strTableName & "]"
                dt = conn.GetDataTable
                ' A voucher sheet needs at least three rows, since data rows start at index 2.
                If Not Common.CheckEmpty(dt) AndAlso dt.Rows.Count >= 3 Then
                Else
                    Continue For
                End If
                If lstD.Contains(GetFileNameWOExt(sFile) & strTableName) Then Continue For
                lstD.Add(GetFileNameWOExt(sFile) & strTableName)
                For iRow2 As Integer = 2 To dt.Rows.Count - 1
                    AddVchRow(dt.Rows(iRow2))
                Next
            Next

        Next
    End Sub
    ''' <summary>
    ''' Maps one voucher row by fixed column positions: 0 date, 2 voucher number, 4 summary, 5 and 6
    ''' account code and name, 7 and 8 debit and credit, 9 ForCode, 10 and 11 the amounts behind
    ''' ForAmount, 12 Exchange, 13 to 15 unit, quantity and price, 16 to 28 auxiliary pairs, 29
    ''' attachments, 30 and 31 persons. A row needs at least 32 columns; column 22 is not read.
    ''' </summary>
    Private Sub AddVchRow(dr As DataRow)
        Dim VchDimBal As Vch = New Vch
        ' Rows without a date or voucher number are dropped, as is a repeated header whose number
        ' cell reads 凭证号.
        If FormatValue(dr.Item(0), iDataFormat.iString) = "" OrElse FormatValue(dr.Item(2), iDataFormat.iString) = "" Then Return
        If Not FormatValue(dr.Item(2), iDataFormat.iString) = "凭证号" Then
        Else
            Return
        End If
        VchDimBal.VchNO = FormatValue(dr.Item(2), iDataFormat.iString)
        VchDimBal.VchDate = FormatValue(dr.Item(0), iDataFormat.iString)

        VchDimBal.AttachCount = FormatValue(dr.Item(29), iDataFormat.iInteger)
        VchDimBal.Summary = FormatValue(dr.Item(4), iDataFormat.iString)
        ' The month is the two characters from position 5, so a date like 2020-03-15 gives 3, and
        ' a date shorter than seven characters throws. AcctInfo_CurrentMonth keeps the highest
        ' month seen so far.
        Dim mmonth As Integer = FormatValue(VchDimBal.VchDate.Substring(5, 2), iDataFormat.iInteger)
        CurrentRowItem.AcctInfo_CurrentMonth = IIf(mmonth > CurrentRowItem.AcctInfo_CurrentMonth, mmonth, CurrentRowItem.AcctInfo_CurrentMonth)
        VchDimBal.AcctCode = FormatValue(dr.Item(5), iDataFormat.iString)
        VchDimBal.AcctName = FormatValue(dr.Item(6), iDataFormat.iString)
        ' Amounts in parentheses are negative: the parentheses are stripped before conversion and
        ' the sign is flipped afterwards. Example: "(150)" converts to 150 and then becomes -150.
        VchDimBal.Debit = FormatValue(FormatValue(dr.Item(7), iDataFormat.iString).ToString.Replace("(", "").Trim.Replace(")", "").Trim, iDataFormat.iDouble)
        VchDimBal.Credit = FormatValue(FormatValue(dr.Item(8), iDataFormat.iString).ToString.Replace("(", "").Trim.Replace(")", "").Trim, iDataFormat.iDouble)

        If FormatValue(dr.Item(8), iDataFormat.iString).ToString.Contains("(") Then VchDimBal.Credit = VchDimBal.Credit * -1
        If FormatValue(dr.Item(7), iDataFormat.iString).ToString.Contains("(") Then VchDimBal.Debit = VchDimBal.Debit * -1

        VchDimBal.Num = FormatValue(dr.Item(14), iDataFormat.iDouble)
        VchDimBal.Unit = FormatValue(dr.Item(13), iDataFormat.iString)

        VchDimBal.Price = FormatValue(dr.Item(15), iDataFormat.iDouble)

        Dim tbF As Double = FormatValue(FormatValue(dr.Item(10), iDataFormat.iString).ToString.Replace("(", "").Trim.Replace(")", "").Trim, iDataFormat.iDouble)
        Dim tbs As Double = FormatValue(FormatValue(dr.Item(11), iDataFormat.iString).ToString.Replace("(", "").Trim.Replace(")", "").Trim, iDataFormat.iDouble)
        If FormatValue(dr.Item(10), iDataFormat.iString).ToString.Contains("(") Then
            tbF = tbF * -1
        End If
        If FormatValue(dr.Item(11), iDataFormat.iString).ToString.Contains("(") Then
            tbs = tbs * -1
        End If

        ' ForAmount is the column-10 value minus the column-11 value after the same parenthesis
        ' rule: 200 and (50) give 250.
        VchDimBal.ForAmount = tbF - tbs
        VchDimBal.ForCode = FormatValue(dr.Item(9), iDataFormat.iString)
        VchDimBal.Exchange = FormatValue(dr.Item(12), iDataFormat.iDouble)
        VchDimBal.Person1 = FormatValue(dr.Item(30), iDataFormat.iString)
        VchDimBal.Person2 = FormatValue(dr.Item(31), iDataFormat.iString)
        Dim projecttypecode As String = ""
        ' Only the first pair with both cells filled is taken, in the order KH, GYS, CH, XM, ZY,
        ' BM; the code is in the pair's first column and the name in its second, and either way
        ' they go to ProjCode1 and ProjName1.
        If FormatValue(dr.Item(17), iDataFormat.iString) <> "" And FormatValue(dr.Item(16), iDataFormat.iString) <> "" Then
            VchDimBal.ProjName1 = FormatValue(dr.Item(17), iDataFormat.iString)
            VchDimBal.ProjCode1 = FormatValue(dr.Item(16), iDataFormat.iString)
            projecttypecode = "KH"
        ElseIf FormatValue(dr.Item(19), iDataFormat.iString) <> "" And FormatValue(dr.Item(18), iDataFormat.iString) <> "" Then
            VchDimBal.ProjName1 = FormatValue(dr.Item(19), iDataFormat.iString)
            VchDimBal.ProjCode1 = FormatValue(dr.Item(18), iDataFormat.iString)
            projecttypecode = "GYS"
        ElseIf FormatValue(dr.Item(20), iDataFormat.iString) <> "" And FormatValue(dr.Item(21), iDataFormat.iString) <> "" Then
            VchDimBal.ProjName1 = FormatValue(dr.Item(21), iDataFormat.iString)
            VchDimBal.ProjCode1 = FormatValue(dr.Item(20), iDataFormat.iString)
            projecttypecode = "CH"
        ElseIf FormatValue(dr.Item(23), iDataFormat.iString) <> "" And FormatValue(dr.Item(24), iDataFormat.iString) <> "" Then
            VchDimBal.ProjName1 = FormatValue(dr.Item(24), iDataFormat.iString)
            VchDimBal.ProjCode1 = FormatValue(dr.Item(23), iDataFormat.iString)
            projecttypecode = "XM"
        ElseIf FormatValue(dr.Item(25), iDataFormat.iString) <> "" And FormatValue(dr.Item(26), iDataFormat.iString) <> "" Then
            VchDimBal.ProjName1 = FormatValue(dr.Item(26), iDataFormat.iString)
            VchDimBal.ProjCode1 = FormatValue(dr.Item(25), iDataFormat.iString)
            projecttypecode = "ZY"
        ElseIf FormatValue(dr.Item(27), iDataFormat.iString) <> "" And FormatValue(dr.Item(28), iDataFormat.iString) <> "" Then
            VchDimBal.ProjName1 = FormatValue(dr.Item(28), iDataFormat.iString)
            VchDimBal.ProjCode1 = FormatValue(dr.Item(27), iDataFormat.iString)
            projecttypecode = "BM"
        End If
        '维度 主要用于 减少重复判断，提高速度
        If Not projecttypecode = "" Then
            ' dictype keeps the first type per account, and UpdateProjectTypeCode later applies it
            ' to every ProjName1 match on that account.
            If Not dictype.ContainsKey(VchDimBal.AcctCode) Then
                dictype.Add(VchDimBal.AcctCode, projecttypecode)
            End If
            If Not dichs.ContainsKey(projecttypecode) Then
                dichs.Add(projecttypecode, New Dictionary(Of String, String))
                dichs(projecttypecode).Add(VchDimBal.ProjCode1, VchDimBal.ProjName1)
            Else
                If Not dichs(projecttypecode).ContainsKey(VchDimBal.ProjCode1) Then
                    dichs(projecttypecode).Add(VchDimBal.ProjCode1, VchDimBal.ProjName1)
                End If
            End If
        End If


        ' listslhs records accounts with a unit or a non-zero quantity; dicDW is not touched here,
        ' so a unit from a voucher reaches TransferAccount only through the Balance.
        If Not VchDimBal.Unit = "" Or Not VchDimBal.Num = 0 Then
            If Not listslhs.Contains(VchDimBal.AcctCode) Then
                listslhs.Add(VchDimBal.AcctCode)
            End If
        End If
        ' An account missing from every balance sheet gets a Balance from its first voucher line
        ' only: that line's debit and credit become D and C, and once the account is listed, later
        ' lines only add to VchList. Example: debit lines of 100 and 40 on a new account leave D
        ' at 100.
        If Not CurrentRowItem.ExpPara(TotalAccountCode).Contains(VchDimBal.AcctCode) Then
            Dim DimBal = New Balance(AcctFrom.iVch)
            DimBal.IntPeriod = 0
            DimBal.AcctCode = VchDimBal.AcctCode
            DimBal.AcctName = VchDimBal.AcctName
            DimBal.B_D = 0
            DimBal.B_C = 0
            DimBal.D = VchDimBal.Debit
            DimBal.C = VchDimBal.Credit
            DimBal.E_D = 0
            DimBal.E_C = 0
            If Not VchDimBal.ProjName1 = "" And Not VchDimBal.ProjCode1 = "" Then
                DimBal.ProjName = VchDimBal.ProjName1
                DimBal.ProjCode = VchDimBal.ProjCode1
                DimBal.ProjTypeCode = projecttypecode
            End If
            If Not VchDimBal.Unit = "" Then
                DimBal.FX_Acct_SFSLHS = 1
                DimBal.FX_Acct_SLHSDW = VchDimBal.Unit
            End If
            CurrentRowItem.ExpPara(BalList).Add(DimBal)
            CurrentRowItem.ExpPara(TotalAccountCode).Add(DimBal.AcctCode)
        Else
            ' For a listed account, a unit marks the first Balance of that account as
            ' quantity-tracked; the found copy is written back because Balance is a structure.
            If Not VchDimBal.Unit = "" Then
                Dim _sub As Balance = New Balance
                Dim dl As List(Of Balance) = CurrentRowItem.ExpPara(BalList)
                Dim itemP As Integer
                For itemP = 0 To dl.Count - 1
                    Dim b As Balance = dl(itemP)
                    If b.AcctCode = VchDimBal.AcctCode Then
                        _sub = dl(itemP)
                        Exit For
                    End If
                Next
                If Not _sub.AcctCode = "" Then
                    _sub.FX_Acct_SFSLHS = 1
                    _sub.FX_Acct_SLHSDW = VchDimBal.Unit
                    dl(itemP) = _sub
                    CurrentRowItem.ExpPara(BalList) = dl
                End If
            End If
        End If
        CurrentRowItem.ExpPara(VchList).Add(VchDimBal)
    End Sub
#End Region
#Region "提取固定资产表内的数据行"
    ''' <summary>
    ''' Loads fixed-asset rows from sheets whose name contains 固定资产, in every file of the list. The
    ''' company comes from a cell containing 编制单位 in row indexes 0 to 5, and the year and period
    ''' from the sheet name. Sheets of other companies or years are skipped, and each period is read
    ''' once.
    ''' </summary>
    Private Sub ReadFA()
        Dim conn As DataProvider
        Dim src As DataTable, dt As DataTable

        Dim lstD As New List(Of String)
        Dim strCompany As String = ""

        Dim bFlgTitle As Boolean = False
        For Each sFile As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            conn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.ExtendProperty, sFile)
            src = SQLOperator.GetTables(conn, "")
            If Common.CheckEmpty(src) Then Continue For
            For iSheet As Integer = 0 To src.Rows.Count - 1
                Dim strTableName As String = src.Rows(iSheet).Item("TABLE_NAME")
                If Not strTableName Like "*固定资产*" Then Continue For
                conn.CommandText = "select * from [" & strTableName & "]"
                dt = conn.GetDataTable
                If Not Common.CheckEmpty(dt) AndAlso dt.Rows.Count >= 4 Then
                Else
                    Continue For
                End If
                strCompany = ""
                Dim year As Integer = 0, period As Integer = 0
                bFlgTitle = False
                For iRow As Integer = 0 To dt.Rows.Count - 1
                    If iRow > 5 Then Exit For
                    For iColumn As Integer = 0 To dt.Columns.Count - 1
                        Dim strvalue As String = FormatValue(dt.Rows(iRow)(iColumn), iDataFormat.iString)
                        ' The first such cell wins; the 编制单位 prefix with its full-width colon is
                        ' removed and the rest is trimmed to give the company name.
                        If strCompany = "" AndAlso strvalue.IndexOf("编制单位") > -1 Then
                            strCompany = strvalue.Replace("编制单位：", "").Trim
                        End If
                        If strvalue = "资产编码" Then bFlgTitle = True
                    Next
                Next

                ' A sheet with no company cell is passed over, but a sheet that has one without a
                ' 资产编码 cell stops the run with an exception.
                If strCompany = "" Then Continue For
                If bFlgTitle = False Then Throw New System.Exception("固定资产文件格式有误，需要在[资产名称]列前添加[资产编码]列")
                ' The year is the four characters after 固定资产_ and the period the two after those,
                ' converted implicitly. Example: sheet 固定资产_202003 gives year 2020 and period 3. A
                ' name of ten characters or fewer leaves the year 0, and the sheet is skipped.
                If strTableName.IndexOf("固定资产_") > -1 AndAlso strTableName.Length > 10 Then
                    year = strTableName.Substring(strTableName.IndexOf("固定资产_") + 5, 4)
                    period = strTableName.Substring(strTableName.IndexOf("固定资产_") + 9, 2)
                End If
                If year = 0 Then Continue For
                If strCompany = CurrentRowItem.CompanyName AndAlso year = CurrentRowItem.Year Then
                Else
                    Continue For
                End If
                If lstD.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & period) Then Continue For
                lstD.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & period)
                For iRow2 As Integer = 2 To dt.Rows.Count - 1
                    AddFA(period, dt.Rows(iRow2))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Maps one asset row by fixed columns 0 to 15, skipping 6 and 9; rows without a code or name,
    ''' and a repeated 资产编码 header, are dropped. The period comes from the sheet name, not from the
    ''' row.
    ''' </summary>
    Private Sub AddFA(iPeriod As Integer, dr As DataRow)
        Dim FADimBal = New FA
        If FormatValue(dr.Item(0), iDataFormat.iString) = "" OrElse FormatValue(dr.Item(1), iDataFormat.iString) = "" Then Return
        If Not FormatValue(dr.Item(0), iDataFormat.iString) = "资产编码" Then
        Else
            Return
        End If
        FADimBal.IntPeriod = iPeriod
        FADimBal.FACode = FormatValue(dr.Item(0), iDataFormat.iString) ' 资产编码
        FADimBal.FAName = FormatValue(dr.Item(1), iDataFormat.iString) '资产名称
        FADimBal.FADate = FormatValue(dr.Item(2), iDataFormat.iString) '开始使用日期
        FADimBal.FAOrgValue = FormatValue(dr.Item(3), iDataFormat.iDouble) ' 原值
        FADimBal.FAYear = FormatValue(dr.Item(4), iDataFormat.iDouble) ' 使用年限
        FADimBal.FADeprMethod = FormatValue(dr.Item(5), iDataFormat.iString) '折旧方法
        FADimBal.FARate = FormatValue(dr.Item(7), iDataFormat.iDouble) '折旧率

        FADimBal.QCLJZJ = FormatValue(dr.Item(8), iDataFormat.iDouble) 'LJZJ
        FADimBal.JZ = FormatValue(dr.Item(10), iDataFormat.iDouble) '净值= 原值-累计折旧

        FADimBal.MonthZJ = FormatValue(dr.Item(11), iDataFormat.iDouble) ' 本月折旧额
        FADimBal.QMLJZJ = FormatValue(dr.Item(12), iDataFormat.iDouble) '累计折旧
        FADimBal.FYKM = FormatValue(dr.Item(13), iDataFormat.iString) '累折科目
        FADimBal.ZJKM = FormatValue(dr.Item(14), iDataFormat.iString) '折旧费用科目
        FADimBal.RLDate = FormatValue(dr.Item(15), iDataFormat.iString) '入帐日期
        CurrentRowItem.ExpPara(FAList).Add(FADimBal)
    End Sub
#End Region
    ''' <summary>
    ''' Returns the ProjCode of the first Balance whose ProjName equals the given name, or "" for an
    ''' empty name or when nothing matches.
    ''' </summary>
    Private Function GetProjectCode(sName As String) As String
        If sName = "" Then Return ""
        Dim b As Balance
        For Each b In CurrentRowItem.ExpPara(BalList)
            If b.ProjName = sName Then Return b.ProjCode
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Gives a type to Balance auxiliary lines that still have none, by matching ProjName against
    ''' the six project names on each voucher. The first slot takes the type registered in dictype
    ''' for the voucher's account; the others pick S, D, E, Y or I.
    ''' Each Do pass updates one row and starts over, and the loop ends when no untyped row matches
    ''' any voucher.
    ''' </summary>
    Private Sub UpdateProjectTypeCode()
        Do
            Dim iBalIndex As Integer
            Dim _bal As Balance
            Dim _found As Balance = New Balance
            Dim bFound As Boolean = False
            Dim _vch As Vch
            Dim balls As List(Of Balance) = CurrentRowItem.ExpPara(BalList)
            For iIndex As Integer = 0 To balls.Count - 1
                ' _bal is a copy of the list item, so a type set on it reaches the list only
                ' through the write-back after the search.
                _bal = balls(iIndex)
                If _bal.ProjCode = "" Then Continue For
                If Not _bal.ProjTypeCode = "" Then Continue For

                For Each _vch In CurrentRowItem.ExpPara(VchList)
                    If _vch.ProjName1 = "" AndAlso _
                        _vch.ProjName2 = "" AndAlso _
                        _vch.ProjName3 = "" AndAlso _
                        _vch.ProjName4 = "" AndAlso _
                        _vch.ProjName5 = "" AndAlso _
                        _vch.ProjName6 = "" Then Continue For


                    If _bal.ProjName = _vch.ProjName1 Then
                        ' AddVchRow fills only ProjName1 and registers its type in dictype under the
                        ' voucher's account.
                        _bal.ProjTypeCode = dictype(_vch.AcctCode)
                    ElseIf _bal.ProjName = _vch.ProjName2 Then
                        _bal.ProjTypeCode = "S"
                    ElseIf _bal.ProjName = _vch.ProjName3 Then
                        _bal.ProjTypeCode = "D"
                    ElseIf _bal.ProjName = _vch.ProjName4 Then
                        _bal.ProjTypeCode = "E"
                    ElseIf _bal.ProjName = _vch.ProjName5 Then
                        _bal.ProjTypeCode = "Y"
                    ElseIf _bal.ProjName = _vch.ProjName6 Then
                        _bal.ProjTypeCode = "I"
                    End If

                    ' When no name matches, the type stays empty and the search goes on to the
                    ' next voucher.
                    If Not _bal.ProjTypeCode = "" Then
                        iBalIndex = iIndex
                        _found = _bal
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then Exit For
            Next
            ' Ends when a whole pass finds no untyped auxiliary line matching any voucher; each
            ' fix takes one row out of the candidates, so the number of passes is bounded.
            If Not bFound Then Exit Do
            If _found.AcctCode = "" Then
                Exit Do
            End If
            ' Stores the typed copy back at its index.
            CurrentRowItem.ExpPara(BalList)(iBalIndex) = _found
        Loop
    End Sub

#Region "未找到时自动添加，可以是科目表，科目余额表或辅助表末尾，目前未加入，查找在凭证表内时"
    ''' <summary>
    ''' Linear search of AccountList by exact code. Return Nothing yields a default Account whose
    ''' fields are Nothing, and callers detect that with AcctCode = "", which VB treats as equal to
    ''' Nothing.
    ''' </summary>
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account
        Dim ar As List(Of Account) = CurrentRowItem.ExpPara(AccountList)
        For iItem As Integer = 0 To ar.Count - 1
            If ar(iItem).AcctCode = sAcctCode Then
                Return ar(iItem)
            End If
        Next
        Return Nothing
    End Function

#End Region
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(MyBase.GetDefineData())
    End Function
    Protected Overrides Function TransferPeriod() As Boolean
        Return CurrentTransfer.TranData(MyBase.GetPeriodSQL())
    End Function

    ''' <summary>
    ''' Runs UpdateProjectTypeCode on BalList, then writes one level-1 detail project for each code
    ''' under each type in dichs, as collected by uptype and AddVchRow. The table goes to a
    ''' temporary XML file with schema, and TranData receives its path. Returns True whatever
    ''' TranData reports.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean

        Dim strTmpFile As String = ""
        UpdateProjectTypeCode()
        Dim tartb As DataTable = New DataTable("Project")
        tartb.Columns.Add("ProjTypeCode", GetType(String))
        tartb.Columns.Add("ProjCode", GetType(String))
        tartb.Columns.Add("ProjName", GetType(String))
        tartb.Columns.Add("ProjParentCode", GetType(String))
        tartb.Columns.Add("ProjLevel", GetType(String))
        tartb.Columns.Add("ProjIsDetail", GetType(String))
        Dim row As DataRow
        For Each key As String In dichs.Keys
            For Each _code As String In dichs(key).Keys
                row = tartb.NewRow
                row("ProjTypeCode") = key
                row("ProjCode") = _code
                row("ProjName") = dichs(key)(_code)
                row("ProjParentCode") = ""
                row("ProjLevel") = "1"
                row("ProjIsDetail") = "1"
                tartb.Rows.Add(row)
            Next
        Next

        ' GetTempFileName creates an empty file and returns its path; WriteXml with WriteSchema
        ' overwrites it with the rows and the table schema.
        strTmpFile = IO.Path.GetTempFileName
        tartb.WriteXml(strTmpFile, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(strTmpFile)

        ' Clear empties the table in memory only; the temporary file is not deleted here.
        tartb.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Writes one row per type code in dichs with its display name. Only the six codes that uptype
    ''' and AddVchRow can add ever reach dichs, and each has a case below.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim row As DataRow
        Dim strTmpFile As String = ""
        Dim tartb As DataTable = New DataTable("ProjectType")
        tartb.Columns.Add("ProjTypeCode", GetType(String))
        tartb.Columns.Add("ProjTypeName", GetType(String))
        For Each key As String In dichs.Keys
            row = tartb.NewRow
            row.Item(0) = key
            Select Case key
                Case "KH" : row.Item(1) = "客户"
                Case "GYS" : row.Item(1) = "供应商"
                Case "ZY" : row.Item(1) = "员工"
                Case "BM" : row.Item(1) = "部门"
                Case "XM" : row.Item(1) = "项目"
                Case "CH" : row.Item(1) = "存货"
            End Select
            tartb.Rows.Add(row)
        Next

        strTmpFile = IO.Path.GetTempFileName
        tartb.WriteXml(strTmpFile, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(strTmpFile)

        tartb.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Builds the account table from BalList rather than from the account table: each Balance
    ''' either adds an account row or, as an auxiliary line after its account, sets that row's first
    ''' auxiliary type. Category and direction come from AccountList through GetOutAccount. Parent
    ''' levels not yet present are then added from AccountList, using the code lengths seen in
    ''' BalList.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim _acc As Account

        Dim iCodeLens As New List(Of Integer)
        Dim strTmpFile As String = ""
        Dim balls As List(Of Balance) = CurrentRowItem.ExpPara(BalList)
        Dim tartb As DataTable = New DataTable("Account")
        tartb.Columns.Add("AcctCode", GetType(String))
        tartb.Columns.Add("AcctName", GetType(String))
        tartb.Columns.Add("AcctCate", GetType(String))
        tartb.Columns.Add("AcctDC", GetType(String))
        tartb.Columns.Add("AcctProjCount", GetType(String))
        tartb.Columns.Add("AcctProjTypeCode1", GetType(String))
        tartb.Columns.Add("AcctProjTypeCode2", GetType(String))
        tartb.Columns.Add("AcctProjTypeCode3", GetType(String))
        tartb.Columns.Add("AcctProjTypeCode4", GetType(String))
        tartb.Columns.Add("AcctProjTypeCode5", GetType(String))
        tartb.Columns.Add("AcctProjTypeCode6", GetType(String))
        tartb.Columns.Add("AcctIsDetail", GetType(String))
        tartb.Columns.Add("AcctLevel", GetType(String))
        tartb.Columns.Add("AcctParent", GetType(String))
        tartb.Columns.Add("FX_SFSLHS", GetType(String))
        tartb.Columns.Add("FX_SLHSUnit", GetType(String))
        tartb.Columns.Add("FX_SFQMTH", GetType(String))
        tartb.Columns.Add("FX_WBBZ", GetType(String))
        For iAcc = 0 To balls.Count - 1

            ' The distinct code lengths of all Balances, sorted later, define the levels
            ' GetParentCode cuts codes to.
            If iCodeLens.Contains(balls(iAcc).AcctCode.Length) = False Then iCodeLens.Add(balls(iAcc).AcctCode.Length)
            ' A Balance with ProjCode is treated as an auxiliary line of the account written just
            ' before it when their codes agree. It only sets that row's first auxiliary type. An
            ' auxiliary line that is the first for its account gets its own account row.
            If Not balls(iAcc).ProjCode = "" AndAlso iAcc > 0 AndAlso balls(iAcc).AcctCode = tartb.Rows(tartb.Rows.Count - 1).Item("AcctCode") Then
                tartb.Rows(tartb.Rows.Count - 1).Item("AcctProjTypeCode1") = balls(iAcc).ProjTypeCode

            Else
                Dim nrow As DataRow = tartb.NewRow
                nrow.Item("AcctCode") = balls(iAcc).AcctCode

                Dim strAcctCode As String = balls(iAcc).AcctCode
                _acc = GetOutAccount(strAcctCode)
                ' Category text maps to 1 through 6; any other value, including the Nothing of an
                ' account not in AccountList, throws here before the account check below.
                Select Case _acc.AcctLB
                    Case "资产" : nrow("AcctCate") = 1
                    Case "负债" : nrow("AcctCate") = 2
                    Case "权益" : nrow("AcctCate") = 3
                    Case "成本" : nrow("AcctCate") = 4
                    Case "损益" : nrow("AcctCate") = 5
                    Case "共同" : nrow("AcctCate") = 6
                    Case Else : Throw New System.Exception(balls(iAcc).AcctCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
                End Select

                If _acc.AcctCode = "" Then
                    Throw New System.Exception("在科目表中未找到科目[" & balls(iAcc).AcctCode & "],无法初始化科目方向！")
                End If
                nrow.Item("AcctName") = balls(iAcc).AcctName


                ' The direction is "-1" when the account table says 贷 and "1" for any other text.
                If Not _acc.AcctCode = "" Then
                    '暂不考虑一个科目在不同年度之间的方向变化
                    nrow.Item("AcctDC") = IIf(_acc.AcctDC = "贷", "-1", "1")
                Else
                    '余额表中不一定要有科目表中的内容
                    If balls(iAcc).AcctFrom > 0 Then
                        Dim strF As String = balls(iAcc).AcctCode.Substring(0, 1)
                        If strF = "1" OrElse strF = "4" OrElse strF = "5" Then
                            nrow.Item("AcctDC") = 1
                        ElseIf strF = "2" OrElse strF = "3" Then
                            nrow.Item("AcctDC") = -1
                        Else
                            nrow.Item("AcctDC") = 1
                        End If
                    Else
                        nrow.Item("AcctDC") = IIf(Not balls(iAcc).B_C = 0, "-1", "1")
                    End If
                End If
                ' Every account row declares six auxiliary slots but only the first is filled, and
                ' all rows are written flat at level 1 as detail accounts.
                nrow.Item("AcctProjCount") = "6"
                nrow.Item("AcctProjTypeCode1") = balls(iAcc).ProjTypeCode
                nrow.Item("AcctProjTypeCode2") = ""
                nrow.Item("AcctProjTypeCode3") = ""
                nrow.Item("AcctProjTypeCode4") = ""
                nrow.Item("AcctProjTypeCode5") = ""
                nrow.Item("AcctProjTypeCode6") = ""
                nrow.Item("AcctParent") = ""
                nrow.Item("AcctLevel") = "1"
                nrow.Item("AcctIsDetail") = "1"
                nrow.Item("FX_SFSLHS") = balls(iAcc).FX_Acct_SFSLHS
                nrow.Item("FX_SLHSUnit") = balls(iAcc).FX_Acct_SLHSDW
                ' The first unit uptype saw for the account replaces the Balance's own unit.
                If dicDW.ContainsKey(balls(iAcc).AcctCode) Then
                    nrow.Item("FX_SLHSUnit") = dicDW(balls(iAcc).AcctCode)
                End If
                nrow.Item("FX_SFQMTH") = balls(iAcc).FX_Acct_SFQMTH
                nrow.Item("FX_WBBZ") = balls(iAcc).FX_Acct_WBBZ
                tartb.Rows.Add(nrow)
            End If

        Next
        Dim strParentCode As String = ""
        Dim lstp As New List(Of String)
        iCodeLens.Sort()
        ' Filling in parents needs at least two rows and at least one code length.
        If tartb.Rows.Count > 1 AndAlso iCodeLens.Count > 0 Then
            Dim _ll As List(Of String) = CurrentRowItem.ExpPara(TotalAccountCode)
            ' Loops over a sorted copy made by ToTable, so rows added to tartb inside the loop are
            ' not visited. Codes of the shortest length are top level and skipped.
            Dim dv As New DataView(tartb, "", "AcctCode desc", DataViewRowState.CurrentRows)
            Dim src = dv.ToTable
            For dvn As Integer = 0 To src.Rows.Count - 1
                Dim code As String = src.Rows(dvn).Item("AcctCode").ToString()
                If code.Length = iCodeLens(0) Then
                    Continue For
                Else
                    strParentCode = GetParentCode(iCodeLens, code)
                End If
                ' Walks up the ancestors. Example: lengths 4, 6 and 8 with code 11220101 give
                ' 112201, then 1122, then "", which ends the walk. An ancestor in TotalAccountCode
                ' already has its own row; one added earlier in this loop is in lstp and passed
                ' over; any other is fetched from AccountList, and the method throws when it is
                ' not there.
                Do While Not strParentCode = ""
                    If Not _ll.Contains(strParentCode) = True Then
                        If lstp.Contains(strParentCode) Then
                            strParentCode = GetParentCode(iCodeLens, strParentCode)
                            Continue Do
                        End If
                        _acc = GetOutAccount(strParentCode)
                        If _acc.AcctCode = "" Then Throw New System.Exception("发现缺失的科目[" & strParentCode & "]，请在科目表或科目余额表中进行添加！")
                        Dim nrow As DataRow = tartb.NewRow
                        nrow.Item("AcctCode") = _acc.AcctCode
                        nrow.Item("AcctName") = _acc.AcctName
                        Select Case _acc.AcctLB
                            Case "资产" : nrow("AcctCate") = 1
                            Case "负债" : nrow("AcctCate") = 2
                            Case "权益" : nrow("AcctCate") = 3
                            Case "成本" : nrow("AcctCate") = 4
                            Case "损益" : nrow("AcctCate") = 5
                            Case "共同" : nrow("AcctCate") = 6
                            Case Else : Throw New System.Exception(_acc.AcctCode & "无科目类别或不在*资产、负债、权益、成本、损益、共同*范围内！")
                        End Select

                        nrow.Item("AcctDC") = IIf(_acc.AcctDC = "贷", "-1", "1")
                        nrow.Item("AcctProjCount") = "6"

                        nrow.Item("AcctProjTypeCode1") = ""
                        nrow.Item("AcctProjTypeCode2") = ""
                        nrow.Item("AcctProjTypeCode3") = ""
                        nrow.Item("AcctProjTypeCode4") = ""
                        nrow.Item("AcctProjTypeCode5") = ""
                        nrow.Item("AcctProjTypeCode6") = ""
                        nrow.Item("AcctParent") = ""
                        nrow.Item("AcctLevel") = "1"
                        nrow.Item("AcctIsDetail") = "1"
                        nrow.Item("FX_SFSLHS") = 0
                        nrow.Item("FX_SLHSUnit") = ""
                        nrow.Item("FX_SFQMTH") = 0
                        nrow.Item("FX_WBBZ") = ""
                        tartb.Rows.Add(nrow)
                        lstp.Add(strParentCode)
                    End If
                    strParentCode = GetParentCode(iCodeLens, strParentCode)
                Loop

            Next
        End If

        strTmpFile = IO.Path.GetTempFileName()
        tartb.WriteXml(strTmpFile, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(strTmpFile)
        tartb.Clear()
        Return True

    End Function

    ''' <summary>
    ''' Cuts a code to the next shorter length in the ascending list. A code whose length is the
    ''' shortest, or not in the list, gives "". Example: lengths 4, 6, 8 and code 112201 give 1122;
    ''' with only lengths 4 and 8, 11220101 gives 1122 directly.
    ''' </summary>
    Private Function GetParentCode(lenList As List(Of Integer), sAcctCode As String) As String
        Dim Str As String = ""
        If sAcctCode = "" Then Return Str
        If lenList Is Nothing OrElse lenList.Count < 1 Then Return Str
        For i = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(i) Then
                Return sAcctCode.Substring(0, lenList(i - 1))
            End If
        Next
        Return Str
    End Function

    ''' <summary>
    ''' Writes one opening-balance row per Balance, auxiliary lines included, with ProjCode1 as the
    ''' only project code. The account's direction from AccountList sets the sign, and an account
    ''' not found there throws.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim _acc As Account

        Dim balls As List(Of Balance) = CurrentRowItem.ExpPara(BalList)
        Dim nrow As DataRow
        Dim strTmpFile As String = ""
        Dim tartb As DataTable = New DataTable("Balance")
        tartb.Columns.Add("AcctCode", GetType(String))
        tartb.Columns.Add("ProjCode1", GetType(String))
        tartb.Columns.Add("ProjCode2", GetType(String))
        tartb.Columns.Add("ProjCode3", GetType(String))
        tartb.Columns.Add("ProjCode4", GetType(String))
        tartb.Columns.Add("ProjCode5", GetType(String))
        tartb.Columns.Add("ProjCode6", GetType(String))
        tartb.Columns.Add("BegBal", GetType(String))
        tartb.Columns.Add("BegQty", GetType(String))
        tartb.Columns.Add("FX_CurNO", GetType(String))
        tartb.Columns.Add("FX_CurName", GetType(String))
        tartb.Columns.Add("FX_BAmount_s", GetType(String))
        tartb.Columns.Add("FX_LJ_JF", GetType(String))
        tartb.Columns.Add("FX_LJ_DF", GetType(String))
        tartb.Columns.Add("FX_LJ_JF_WB", GetType(String))
        tartb.Columns.Add("FX_LJ_DF_WB", GetType(String))
        tartb.Columns.Add("FX_LJ_JF_SL", GetType(String))
        tartb.Columns.Add("FX_LJ_DF_SL", GetType(String))

        For iBal = 0 To balls.Count - 1
            nrow = tartb.NewRow
            nrow.Item("AcctCode") = balls(iBal).AcctCode
            nrow.Item("ProjCode1") = balls(iBal).ProjCode
            _acc = GetOutAccount(balls(iBal).AcctCode)
            If _acc.AcctCode = "" Then
                Throw New System.Exception("在科目表中未找到科目[" & balls(iBal).AcctCode & "],无法初始化科目方向！")
            End If
            ' A non-zero credit opening takes precedence over the debit side, and the amount is
            ' positive on the account's own side. Examples: direction 借 with B_C 300 gives -300;
            ' any other direction gives -200 for B_D 200 and 300 for B_C 300.
            If Not balls(iBal).B_C = 0 Then
                If _acc.AcctDC = "借" Then
                    nrow.Item("BegBal") = balls(iBal).B_C * -1
                Else
                    nrow.Item("BegBal") = balls(iBal).B_C
                End If
            Else
                If _acc.AcctDC = "借" Then
                    nrow.Item("BegBal") = balls(iBal).B_D
                Else
                    nrow.Item("BegBal") = balls(iBal).B_D * -1
                End If
            End If
            nrow.Item("BegQty") = balls(iBal).B_Num
            ' The currency text from the foreign-currency sheet fills both the number and the name
            ' column.
            nrow.Item("FX_CurNO") = balls(iBal).FX_Acct_WBBZ
            nrow.Item("FX_CurName") = balls(iBal).FX_Acct_WBBZ
            ' The foreign opening amount follows the same sign rule, using B_WB_C and B_WB_D.
            If Not balls(iBal).B_WB_C = 0 Then
                If _acc.AcctDC = "借" Then
                    nrow.Item("FX_BAmount_s") = balls(iBal).B_WB_C * -1
                Else
                    nrow.Item("FX_BAmount_s") = balls(iBal).B_WB_C
                End If
            Else
                If _acc.AcctDC = "借" Then
                    nrow.Item("FX_BAmount_s") = balls(iBal).B_WB_D
                Else
                    nrow.Item("FX_BAmount_s") = balls(iBal).B_WB_D * -1
                End If
            End If
            nrow.Item("FX_LJ_JF") = balls(iBal).FX_BAL_LJJF
            nrow.Item("FX_LJ_DF") = balls(iBal).FX_BAL_LJDF
            nrow.Item("FX_LJ_JF_WB") = balls(iBal).FX_BAL_WBLJJF
            nrow.Item("FX_LJ_DF_WB") = balls(iBal).FX_BAL_WBLJDF

            nrow.Item("FX_LJ_JF_SL") = balls(iBal).FX_BAL_SLLJJF
            nrow.Item("FX_LJ_DF_SL") = balls(iBal).FX_BAL_SLLJDF

            tartb.Rows.Add(nrow)
        Next
        strTmpFile = IO.Path.GetTempFileName()
        tartb.WriteXml(strTmpFile, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(strTmpFile)
        tartb.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Passes an empty path to TranData and builds no table for this part.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function

    ''' <summary>
    ''' Writes one row per voucher line in VchList. IntPeriod is the two-character month from the
    ''' date text, so 2020-03-15 gives "03". MakeUser is Person1; Person2 is not written.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strTmpFile As String = ""
        Dim tartb As DataTable = New DataTable("Voucher")
        tartb.Columns.Add("Flag", GetType(String))
        tartb.Columns.Add("MakeDate", GetType(String))
        tartb.Columns.Add("IntPeriod", GetType(String))
        tartb.Columns.Add("VchGroup", GetType(String))
        tartb.Columns.Add("GroupNum", GetType(String))
        tartb.Columns.Add("AttachmentCount", GetType(String))
        tartb.Columns.Add("AcctCode", GetType(String))
        tartb.Columns.Add("ProjCode1", GetType(String))
        tartb.Columns.Add("ProjCode2", GetType(String))
        tartb.Columns.Add("ProjCode3", GetType(String))
        tartb.Columns.Add("ProjCode4", GetType(String))
        tartb.Columns.Add("ProjCode5", GetType(String))
        tartb.Columns.Add("ProjCode6", GetType(String))
        tartb.Columns.Add("Summary", GetType(String))
        tartb.Columns.Add("DebitBal", GetType(String))
        tartb.Columns.Add("CreditBal", GetType(String))
        tartb.Columns.Add("DebitQty", GetType(String))
        tartb.Columns.Add("CreditQty", GetType(String))
        tartb.Columns.Add("MakeUser", GetType(String))
        tartb.Columns.Add("FX_CurNO", GetType(String))
        tartb.Columns.Add("FX_CurName", GetType(String))
        tartb.Columns.Add("FX_Price", GetType(String))
        tartb.Columns.Add("FX_Rate", GetType(String))
        tartb.Columns.Add("FX_UnitID", GetType(String))
        tartb.Columns.Add("FX_Amount_s", GetType(String))

        Dim row As DataRow
        Dim _vch As List(Of Vch) = CurrentRowItem.ExpPara(VchList)
        For iVch = 0 To _vch.Count - 1
            row = tartb.NewRow
            row.Item("Flag") = ""
            row.Item("MakeDate") = _vch(iVch).VchDate
            row.Item("IntPeriod") = _vch(iVch).VchDate.Substring(5, 2)
            row.Item("VchGroup") = ""
            row.Item("GroupNum") = _vch(iVch).VchNO
            row.Item("AttachmentCount") = _vch(iVch).AttachCount
            row.Item("AcctCode") = _vch(iVch).AcctCode

            row.Item("Summary") = _vch(iVch).Summary
            row.Item("DebitBal") = _vch(iVch).Debit
            row.Item("CreditBal") = _vch(iVch).Credit
            ' The quantity goes to the debit side when Credit is 0 and to the credit side
            ' otherwise: Credit 0 and Num 5 give DebitQty 5 and CreditQty 0.
            row.Item("DebitQty") = IIf(_vch(iVch).Credit = 0, _vch(iVch).Num, 0)
            row.Item("CreditQty") = IIf(_vch(iVch).Credit = 0, 0, _vch(iVch).Num)
            row.Item("MakeUser") = _vch(iVch).Person1

            row.Item("ProjCode1") = _vch(iVch).ProjCode1
            row.Item("ProjCode2") = _vch(iVch).ProjCode2
            row.Item("ProjCode3") = _vch(iVch).ProjCode3
            row.Item("ProjCode4") = _vch(iVch).ProjCode4
            row.Item("ProjCode5") = _vch(iVch).ProjCode5
            row.Item("ProjCode6") = _vch(iVch).ProjCode6

            ' ForCode fills both currency columns.
            row.Item("FX_CurNO") = _vch(iVch).ForCode
            row.Item("FX_CurName") = _vch(iVch).ForCode
            row.Item("FX_Price") = _vch(iVch).Price
            row.Item("FX_Rate") = _vch(iVch).Exchange

            row.Item("FX_UnitID") = _vch(iVch).Unit
            row.Item("FX_Amount_s") = _vch(iVch).ForAmount
            tartb.Rows.Add(row)
        Next
        strTmpFile = IO.Path.GetTempFileName()
        tartb.WriteXml(strTmpFile, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(strTmpFile)

        tartb.Clear()
        Return True
    End Function

    ''' <summary>
    ''' The inventory, wage and asset-category transfers below likewise pass an empty path and build
    ''' no table.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim strTmpFile As String = ""
        strTmpFile = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    Protected Overrides Function TransferICBal() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    Protected Overrides Function TransferWage() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strTmpFile As String = ""
        Return CurrentTransfer.TranData(strTmpFile)
    End Function
    ''' <summary>
    ''' Writes one card per fixed-asset row read, with the asset code used as both the card number
    ''' and the code.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim _fa As List(Of FA) = CurrentRowItem.ExpPara(FAList)
        Dim nrow As DataRow
        Dim strTmpFile As String = ""
        Dim tartb As DataTable = New DataTable("FACard")
        tartb.Columns.Add("FACate", GetType(String))
        tartb.Columns.Add("FACardNO", GetType(String))
        tartb.Columns.Add("FACode", GetType(String))
        tartb.Columns.Add("FAName", GetType(String))
        tartb.Columns.Add("FAModel", GetType(String))
        tartb.Columns.Add("FAUnit", GetType(String))
        tartb.Columns.Add("FAQty", GetType(String))
        tartb.Columns.Add("FADate", GetType(String))
        tartb.Columns.Add("FADeprMethod", GetType(String))
        tartb.Columns.Add("FAYear", GetType(String))
        tartb.Columns.Add("FAOrgValue", GetType(String))
        tartb.Columns.Add("FASumDepr", GetType(String))
        tartb.Columns.Add("FARate", GetType(String))
        tartb.Columns.Add("FX_WUseMonths", GetType(String))
        tartb.Columns.Add("FX_DeprMonths", GetType(String))
        tartb.Columns.Add("FX_AssetValue", GetType(String))
        tartb.Columns.Add("FX_AssetDecPreValueT", GetType(String))
        tartb.Columns.Add("FX_AssetCheckAcct", GetType(String))
        tartb.Columns.Add("FX_DeprSumCheckAcctv", GetType(String))
        tartb.Columns.Add("FX_AMiuValueRead", GetType(String))
        For iFA = 0 To _fa.Count - 1
            nrow = tartb.NewRow
            nrow("FACate") = ""
            nrow("FACardNO") = _fa(iFA).FACode
            nrow("FACode") = _fa(iFA).FACode
            nrow("FAName") = _fa(iFA).FAName
            nrow("FAModel") = ""
            nrow("FAUnit") = ""
            nrow("FAQty") = "0"
            nrow("FADate") = _fa(iFA).FADate
            nrow("FADeprMethod") = _fa(iFA).FADeprMethod
            nrow("FAYear") = _fa(iFA).FAYear
            nrow("FAOrgValue") = _fa(iFA).FAOrgValue
            ' FASumDepr takes QMLJZJ from column 12, and FX_AssetValue below takes JZ from column
            ' 10.
            nrow("FASumDepr") = _fa(iFA).QMLJZJ
            nrow("FARate") = _fa(iFA).FARate
            nrow("FX_WUseMonths") = _fa(iFA).FADeprMethod
            nrow("FX_DeprMonths") = "0"
            nrow("FX_AssetValue") = _fa(iFA).JZ
            nrow("FX_AssetDecPreValueT") = "0"
            ' An account cell may hold a code followed by a space and more text; only the text
            ' before the first space is kept. Example: "1602 X" gives 1602.
            If _fa(iFA).FYKM.IndexOf(" ") > -1 Then
                nrow("FX_AssetCheckAcct") = Split(_fa(iFA).FYKM, " ")(0)
            Else
                nrow("FX_AssetCheckAcct") = _fa(iFA).FYKM
            End If
            If _fa(iFA).ZJKM.IndexOf(" ") > -1 Then
                nrow("FX_DeprSumCheckAcctv") = Split(_fa(iFA).ZJKM, " ")(0)
            Else
                nrow("FX_DeprSumCheckAcctv") = _fa(iFA).ZJKM
            End If
            nrow("FX_AMiuValueRead") = ""
            tartb.Rows.Add(nrow)
        Next

        strTmpFile = IO.Path.GetTempFileName()
        tartb.WriteXml(strTmpFile, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(strTmpFile)
        tartb.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Writes one depreciation row per asset row, using the period taken from the sheet name and
    ''' MonthZJ as the current depreciation.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim _fa As List(Of FA) = CurrentRowItem.ExpPara(FAList)
        Dim row As DataRow
        Dim strTmpFile As String = ""
        Dim tartb As DataTable = New DataTable("FADepreciation")
        tartb.Columns.Add("FAPeriod", GetType(String))
        tartb.Columns.Add("FADate", GetType(String))
        tartb.Columns.Add("FACardNo", GetType(String))
        tartb.Columns.Add("FABegOrgValue", GetType(String))
        tartb.Columns.Add("FACurRate", GetType(String))
        tartb.Columns.Add("FACurDepr", GetType(String))
        tartb.Columns.Add("FAGroup", GetType(String))
        tartb.Columns.Add("FAGroupNum", GetType(String))
        For iFA = 0 To _fa.Count - 1
            row = tartb.NewRow
            row("FAPeriod") = _fa(iFA).IntPeriod
            row("FADate") = _fa(iFA).FADate
            row("FACardNo") = _fa(iFA).FACode
            row("FABegOrgValue") = _fa(iFA).FAOrgValue
            row("FACurRate") = _fa(iFA).FARate
            row("FACurDepr") = _fa(iFA).MonthZJ
            row("FAGroup") = ""
            row("FAGroupNum") = ""
            tartb.Rows.Add(row)
        Next

        strTmpFile = IO.Path.GetTempFileName
        tartb.WriteXml(strTmpFile, XmlWriteMode.WriteSchema)
        CurrentTransfer.TranData(strTmpFile)
        tartb.Clear()
        Return True
    End Function

#Region "内部结构定义"
    ''' <summary>
    ''' One voucher line as AddVchRow reads it; of the six project slots, only ProjCode1 and
    ''' ProjName1 are filled there.
    ''' </summary>
    Public Structure Vch
        Public VchNO As String
        Public VchDate As String
        Public AttachCount As Integer '附件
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
    ''' <summary>
    ''' Records which reader created a Balance; HasMatchingBalance uses it to tell foreign-currency
    ''' Balances from the others.
    ''' </summary>
    Public Enum AcctFrom
        iBal = 0 '科目余额表
        iVch = 1 '凭证表
        iQty = 2 '数量金额表
        iWB = 3 '外币余额表
    End Enum
    ''' <summary>
    ''' Balance is a structure, so reading one from a List gives a copy, and each method that
    ''' changes one writes it back by index. New Balance without an argument gives AcctFrom iBal,
    ''' the enum's zero value; the other readers pass their own source to the constructor.
    ''' </summary>
    Public Structure Balance
        Public IntPeriod As Integer
        ''' <summary>
        ''' code holds the full code as read, suffix included, while AcctCode holds the part before
        ''' "-".
        ''' </summary>
        Public code As String
        Public AcctCode As String
        Public AcctName As String
        Public ProjTypeCode As String
        Public ProjCode As String
        Public ProjName As String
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
        Public FX_Acct_SFSLHS As Integer '是否属于数量核算
        Public FX_Acct_SLHSDW As String '数量核算单位
        Public FX_Acct_SFQMTH As Integer '是否期末调汇
        Public FX_Acct_WBBZ As String


        Public FX_BAL_YBQC As Double
        Public FX_BAL_LJJF As Double
        Public FX_BAL_LJDF As Double
        Public FX_BAL_WBLJJF As Double
        Public FX_BAL_WBLJDF As Double
        Public FX_BAL_SLLJJF As Double
        Public FX_BAL_SLLJDF As Double

        ''' <summary>
        ''' Set only by the constructor; the read-only property keeps it fixed afterwards.
        ''' </summary>
        Private _AcctFrom As AcctFrom
        Public ReadOnly Property AcctFrom As AcctFrom
            Get
                Return _AcctFrom
            End Get
        End Property
        Public Sub New(_v As AcctFrom)
            _AcctFrom = _v
        End Sub
    End Structure
    ''' <summary>
    ''' One account table row; AcctDC and AcctLB keep the sheet's direction and category text, which
    ''' are mapped only on export.
    ''' </summary>
    Public Structure Account
        Public AcctCode As String
        Public AcctName As String
        Public AcctDC As String
        Public AcctLB As String
    End Structure

    ''' <summary>
    ''' One foreign-currency row; each group of four fields is filled from a header column and the
    ''' three columns after it.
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
    ''' One quantity-balance row; QCJF and QCDF hold the opening amount, split by the direction
    ''' marker.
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
    ''' One fixed-asset row, with IntPeriod taken from the sheet name.
    ''' </summary>
    Public Structure FA
        Public IntPeriod As Integer
        Public FACode As String '资产编码
        Public FAName As String '资产名称
        Public FADate As String '开始使用日期
        Public FAOrgValue As Double '原值
        ''' <summary>
        ''' FAYear is Integer while AddFA formats the cell as Double, so the value is converted on
        ''' assignment.
        ''' </summary>
        Public FAYear As Integer '使用年限
        Public FADeprMethod As String '折旧方法
        Public FARate As Double '折旧率
        Public QCLJZJ As Double 'beginSumDeprValue
        Public JZ As Double   'beginValue =原值-累计折旧
        Public MonthZJ As Double    'DEPRVALUE 当月折旧额
        Public QMLJZJ As Double    'SumDeprValue 累计折旧
        Public FYKM As String '累折科目
        Public ZJKM As String '折旧费用科目
        Public RLDate As String
    End Structure
#End Region

End Class
