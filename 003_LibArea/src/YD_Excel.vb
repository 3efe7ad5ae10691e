' Collects one company's books for one year from a set of Excel exports chosen by the user and
' hands them on as XML-serialised DataTables. GetAccounts finds one account per company and year
' from the 科目表 file names. CustomizeDataRow then fills the per-account lists kept in the row
' item's ExpPara under the key constants declared at the top, reading auxiliary items first, then
' balances, vouchers, fixed assets and stock movements. Later readers rely on what earlier ones
' stored: dicHs supplies the project columns of balances and vouchers, TotalAccountCode stops
' vouchers from duplicating balance rows, and stock rows update vouchers and balances already in
' the lists. The Transfer overrides read those lists back, write each table with its schema to a
' temporary file and pass the path to CurrentTransfer.TranData.
Imports Core
Imports Core.Common
Imports Core.Enums
Imports System.IO
Imports System.Data.OleDb
Imports Objects.Define
Imports Std

Public Class YD_Excel
    Inherits LibFinCollect

    ''' <summary>
    ''' Period where GetPeriods starts counting. GetAccounts sets it from the two month digits of
    ''' each accepted 科目表 name. GetPeriods replaces it with the value stored under ExpPara("startP")
    ''' when the row item has one, and turns 0 into 1.
    ''' </summary>
    Private startP As Integer = 1 '当前文件时间段 默认1

    ''' <summary>
    ''' Keys into FinRowItem.ExpPara. GetAccounts puts an empty list under every one of these keys
    ''' except AccountList. The readers cast ExpPara(key) straight to the list type and append to
    ''' it, so these lists must exist before CustomizeDataRow runs the readers.
    ''' </summary>
    Private Const VchList As String = "VchList"
    Private Const BalList As String = "BalList"
    Private Const FAList As String = "FAList"
    Private Const TotalAccountCode As String = "TotalAccountCode"
    Private Const AccountList As String = "AccountList"
    Private Const ForeigncurrencyList As String = "ForeigncurrencyList"
    Private Const QtyBalList As String = "QtyBalList"

    '相对整账套不变数据
    Dim dicHs As New Dictionary(Of String, Hs)
    ''' <summary>
    ''' dicHs is filled by AddHsRow and read by AddBalRow and AddVchRow. dicHsLB maps the company name
    ''' and a base account code, joined by '/', to its item type codes joined by '_'. Nothing here
    ''' clears either dictionary, so entries stay across accounts read by the same instance.
    ''' </summary>
    Dim dicHsLB As New Dictionary(Of String, String)

    '科目余额表
    Public Enum AcctFrom
        ''' <summary>
        ''' Origin tag of a Balance row. Only AddVchRow passes a value (iVch). Rows built with New
        ''' Balance and no argument keep the default 0, which is iBal.
        ''' </summary>
        iBal = 0     '科目余额表'
        iVch = 1     '记账凭证'
        iQty = 2     '数量金额账'
        iWB = 3      '外币'
    End Enum
    ''' <summary>
    ''' One row per account, or per account and auxiliary-item combination. AddBalRow fills it from
    ''' the 科目表 sheet, and AddVchRow adds a zero-opening row for a voucher account code the sheet
    ''' lacked. AddReadQtyBallRow later marks matched rows as quantity-tracked. The six project
    ''' slots are filled in the order of the '_' segments of the account code.
    ''' </summary>
    Public Structure Balance
        Public IntPeriod As Integer
        Public AcctCode As String
        Public AcctName As String
        Public Name As String

        Public AcctLB As String
        Public FX As String
        Public kmmc As String

        ''' <summary>
        ''' True only for rows built from a 科目表 code containing '_'. TransferAccount skips these
        ''' rows, while TransferBalance writes them with their project codes.
        ''' </summary>
        Public isHS As Boolean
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
        ''' Only one of B_D and B_C receives the 期初余额 value, chosen by the direction text.
        ''' TransferBalance folds the pair into one signed BegBal.
        ''' </summary>
        Public B_D As Double
        Public B_C As Double
        Public D As Double
        Public C As Double
        Public E_D As Double
        Public E_C As Double
        '本年累计
        Public Y_D As Double
        Public Y_C As Double
        '根本不需要用到
        Public B_WB_D As Double
        Public B_WB_C As Double

        ''' <summary>
        ''' Set only when AddReadQtyBallRow matches a stock row marked 期初 to this balance;
        ''' TransferBalance writes it as BegQty.
        ''' </summary>
        Public B_Num As Double

        ''' <summary>
        ''' AddReadQtyBallRow sets FX_Acct_SFSLHS to 1 and FX_Acct_SLHSDW to the stock unit on a
        ''' matched row. AddBalRow and AddVchRow set 0 and "", and TransferAccount copies both into
        ''' the account table.
        ''' </summary>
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
        ''' Value types keep a parameterless constructor, so New Balance without an argument leaves
        ''' this field at iBal.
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

    '记账凭证
    Public Structure Vch
        ''' <summary>
        ''' One voucher entry line. AddVchRow copies the block header (number, date, attachment
        ''' count, bookkeeper) onto every line read under it, so these four fields repeat across the
        ''' lines of one voucher.
        ''' </summary>
        Public VchNO As String
        Public VchDate As String
        Public AttachCount As Integer
        Public Summary As String
        Public AcctCode As String
        Public AcctName As String
        Public Debit As Double
        Public Credit As Double

        ''' <summary>
        ''' Full account name text from the 科目 cell, underscores included. AddReadQtyBallRow
        ''' compares it with the stock item name to find the line a movement belongs to.
        ''' </summary>
        Public kmmc As String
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
        ''' Zero until AddReadQtyBallRow matches a stock movement to this line. A non-zero value
        ''' marks the line as taken, so a second identical movement goes to the next matching line.
        ''' </summary>
        Public Num As Double
        Public Unit As String
        Public Price As Double

        Public ForCode As String
        Public ForAmount As Double
        Public Exchange As Double

        Public Person1 As String
        Public Person2 As String
    End Structure

    '数量金额账
    Public Structure QtyBal
        ''' <summary>
        ''' One stock movement row. AddReadQtyBallRow normalises KMMC and RQ (':' to '_', '/' to
        ''' '-') so they can be compared as plain strings with Vch.kmmc, Balance.Name and
        ''' Vch.VchDate.
        ''' </summary>
        Public IntPeriod As Integer
        Public KMMC As String
        Public RQ As String
        Public DW As String
        Public SL As Double
        Public DJ As Double
        Public JE As Double
    End Structure

    '汇率与单位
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

    '辅助核算余额表
    Public Structure Hs
        ''' <summary>
        ''' LB is the sheet name with 辅助核算余额表 and '$' removed, and LBtype is the short type code
        ''' ReadFZHS derives from it. AcctCode and AcctName come from the 关联科目 cell.
        ''' </summary>
        Public LB As String
        Public LBtype As String
        Public AcctCode As String
        Public AcctName As String
        Public HsCode As String
        Public HsName As String
    End Structure

    '固定资产
    Public Structure FA
        ''' <summary>
        ''' One asset row from a 固定资产 sheet. AddFA reads each field from a fixed column position,
        ''' and IntPeriod is the month taken from the sheet name, not from the row.
        ''' </summary>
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
    ''' Sets the connection to the Excel 97-2003 type with blank credentials and offers *.xls files
    ''' in the picker. The chosen paths end up in ConnectParamter.DataBase joined by ';', which
    ''' every reader below splits.
    ''' </summary>
    Protected Overrides Sub Initial()
        '默认显示
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.ExcelDB03

        '默认为空
        Me.CurrentMainConfig.ConnectParamter.User = ""
        Me.CurrentMainConfig.ConnectParamter.Password = ""

        '添加搜索文件类型
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "*.xls", True))
    End Sub

    '是否自动取值
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of SearchParameter)
        Return New List(Of SearchParameter)
    End Function
    '获取账套
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of FinRowItem)
        ' Builds one account per distinct company and year found in 科目表 file names. The names
        ' carry the year, the first month, the company and the accounting system, and each
        ' accepted file must also expose at least one sheet. Throws when no account results.
        Dim res As New List(Of FinRowItem) '返回结果
        Dim tabList As DataTable '表列表
        Dim lstHasGet As New List(Of String) '文件年度信息

        Dim ret As FinRowItem
        Dim num As Integer = 0
        Dim year As Integer = 0 '账套年份 输出
        Dim comName As String = ""
        Dim accts As List(Of FinRowItem) = res
        Dim kjzd As String = ""
        Dim dataprovider As DataProvider
        '遍历所有文件
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, Me.CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")
        For Each strFilename As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            '判断刚取出的文件是否为"科目表.xls"，不是就跳过
            If Not strFilename Like "*科目表*" Then Continue For

            Dim sTableName As String = Path.GetFileNameWithoutExtension(strFilename)
            ' Names of 13 characters or fewer are not parsed. year, num, comName and kjzd then
            ' keep the values of the previous file, or 0 and "" when no file has been parsed yet.
            If sTableName.IndexOf("科目表") > -1 AndAlso sTableName.Length > 13 Then
                '读取账套信息为4位年度+月份+日期_账套名称
                Dim kmbNamess As String = sTableName
                ' The name must split on '-' into exactly three non-empty parts, for example
                ' "yyyyMM甲公司-科目表-2007会计准则": digits and the company in the first part, and the
                ' accounting system in the third.
                Dim kmbName As String() = kmbNamess.Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
                If kmbName.Length <> 3 Then
                    Throw New Exception("读取账套信息失败，科目表文件命名有误！")
                End If
                Try
                    ' The first four characters are the year and the next two the month.
                    ' Non-digits make CType throw, and that is turned into the same naming error.
                    year = CType(sTableName.Substring(0, 4), Integer)
                    num = CType(sTableName.Substring(4, 2), Integer)
                Catch ex As Exception
                    Throw New Exception("读取账套信息失败，科目表文件命名有误！")
                End Try
                ' Removes the leading six characters of the first part. Replace drops every
                ' occurrence of that six-character text, so "yyyyMM甲公司" gives the company "甲公司".
                comName = sTableName.Split("-")(0).Replace(sTableName.Split("-")(0).Substring(0, 6), "").Trim()
                kjzd = sTableName.Split("-")(2)
                ' Called only to check the accounting system: an unknown one throws here. Code "0"
                ' gives the call a valid first character, and the returned category is discarded.
                getKMLB(kjzd, "0")
            End If

            ' Re-points the main connection at this file so GetTables lists its sheets.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.ExcelConn, strFilename)

            '获取文件内的表列表(即科目表所在的Sheet)
            tabList = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")

            '若无科目数据表，跳过该文件
            If Common.CheckEmpty(tabList) Then Continue For

            '账套名重复判断
            If lstHasGet.Contains(comName & year) Then Continue For
            '已记录
            lstHasGet.Add(comName & year)
            ' Reached once per company and year. A later 科目表 for the same pair is skipped above,
            ' whatever its month. The month of the accepted file is kept with the account, and
            ' GetPeriods takes its first period from there.
            startP = num

            '添加至账套列表
            ret = New FinRowItem
            ret.Code = ""
            ret.Name = comName
            ret.CompanyName = comName
            ' Each list starts empty here. CustomizeDataRow's readers cast these lists back and
            ' append to them, and the Transfer overrides read them.
            ret.ExpPara.Add(VchList, New List(Of Vch))
            ret.ExpPara.Add(BalList, New List(Of Balance))
            ret.ExpPara.Add(FAList, New List(Of FA))
            ret.ExpPara.Add(TotalAccountCode, New List(Of String))
            ret.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
            ret.ExpPara.Add(QtyBalList, New List(Of QtyBal))
            ' kjzd lets TransferAccount classify each account code with getKMLB; GetPeriods reads
            ' startP back.
            ret.ExpPara.Add("kjzd", kjzd)
            ret.ExpPara.Add("startP", num)
            ' CustomizeDataRow later sets YearEnd to 0.
            ret.YearEnd = 1
            ret.Year = year

            res.Add(ret)
        Next

        If res.Count = 0 Then Throw New Exception("读取账套信息失败，选择文件中未发现科目表或格式有误！")
        Return res
    End Function

    ''' <summary>
    ''' Maps an account code to a category number by its first character, under the given accounting
    ''' system. Example: code "4001" gives 3 under "2007会计准则" but 4 under "2013小企业", and under
    ''' "民非会计准则" both "4" and "5" give 5. Any other first character gives 0. A system name not
    ''' matched exactly throws, and an empty or blank code makes Substring(0, 1) throw.
    ''' </summary>
    Function getKMLB(ByVal KJZZ As String, ByVal code As String) As Integer
        Dim kmlb As Integer = 0
        Select Case KJZZ
            Case "2007会计准则"
                Select Case code.Trim.Substring(0, 1)
                    Case "1"
                        kmlb = 1
                    Case "2"
                        kmlb = 2
                    Case "3"
                        kmlb = 6
                    Case "4"
                        kmlb = 3
                    Case "5"
                        kmlb = 4
                    Case "6"
                        kmlb = 5
                    Case Else
                        kmlb = 0
                End Select
            Case "2013小企业"
                Select Case code.Trim.Substring(0, 1)
                    Case "1"
                        kmlb = 1
                    Case "2"
                        kmlb = 2
                    Case "3"
                        kmlb = 3
                    Case "4"
                        kmlb = 4
                    Case "5"
                        kmlb = 5
                    Case "6"
                        kmlb = 6
                    Case Else
                        kmlb = 0
                End Select
            Case "民非会计准则"
                Select Case code.Trim.Substring(0, 1)
                    Case "1"
                        kmlb = 1
                    Case "2"
                        kmlb = 2
                    Case "3"
                        kmlb = 3
                    Case "4"
                        kmlb = 5
                    Case "5"
                        kmlb = 5
                    Case Else
                        kmlb = 0
                End Select
            Case Else
                Throw New Exception("采集失败，科目表名称中未发现会计制度或会计格式错误！《2007会计准则、2013小企业、民非会计准则》")
        End Select
        Return kmlb
    End Function

    Protected Overrides Function GetCompanyName() As String
        '已在 GetAccounts 中获取,并指定账套名称
        Return ""
    End Function

    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim res As New List(Of Integer)

        '建议沿用已经在 GetAccounts 中获取的年度
        res.Add(Me.CurrentRowItem.Year)

        Return res
    End Function

    ''' <summary>
    ''' Lists the periods from startP to 12. Example: a row item stored with startP 3 gives 3 to 12,
    ''' ten periods. A stored 0 gives 1 to 12, and a month above 12 gives an empty list.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim res As New List(Of Integer)

        ' Without a current row item or the key, the field value left by the last GetAccounts call
        ' is used.
        If CurrentRowItem IsNot Nothing AndAlso CurrentRowItem.ExpPara.ContainsKey("startP") Then startP = CType(CurrentRowItem.ExpPara("startP"), Integer)
        If startP = 0 Then startP = 1 '默认期间为1
        For i = startP To 12
            res.Add(i)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Fills the current row item's lists, and the order matters. ReadFZHS fills dicHs before
    ''' ReadBal and ReadVch look items up. ReadBal fills TotalAccountCode so that ReadVch only adds
    ''' balance rows for codes the sheet lacked. ReadQtyBall runs after both because it matches
    ''' stock rows against vouchers and balances already stored.
    ''' </summary>
    Protected Overrides Sub CustomizeDataRow(ByRef r As FinRowItem)
        MyBase.CustomizeDataRow(r)

        '年结传入0,默认为1月
        r.YearEnd = 0
        ' Starting month; AddVchRow raises it to the largest month found in voucher dates.
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = r.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = r.Year

        '读取辅助核算编码表
        ReadFZHS()

        '读取科目余额表
        ReadBal()

        '读取记账凭证
        ReadVch()

        '读取固定资产
        ReadFA()

        '读取数量金额账
        ReadQtyBall()

        '若无科目信息，不再继续操作
        If CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Count = 0 Then
            ' BalList also receives rows from AddVchRow, so this throws only when neither the 科目表
            ' sheet nor any voucher yielded an account.
            Throw New Exception("选择文件中未发现科目表或格式有误！")
        End If
    End Sub

#Region "读取科目余额表"
    '读取科目余额表
    Private Sub ReadBal()
        ' Reads opening and year-to-date figures from the 科目表 file of the current company and
        ' year. The first sheet with at least four rows decides everything: its header captions
        ' are located, its rows go to AddBalRow, and the method returns, so no further sheet or
        ' file is read. A missing caption also returns, with nothing added.
        Dim dataprovider As DataProvider
        Dim selectID As String
        Dim row As String
        Dim year As Integer = 0 '账套年份 输出
        Dim num As Integer = 0
        Dim comName As String = ""
        Dim accounthandled As New List(Of String) '文件年度信息
        Dim accountinfomationList As DataTable
        Dim accountdata As DataTable
        Dim Index As New Dictionary(Of String, Integer) 'key,index

        '遍历所有文件
        For Each strFilename As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            '判断刚取出的文件是否为"科目表.xls"，不是就跳过
            If Not strFilename Like "*科目表*" Then Continue For

            Dim sTableName As String = Path.GetFileNameWithoutExtension(strFilename)
            ' Parsing here has no length check and no Try, so a file name GetAccounts did not
            ' parse throws a conversion or range error.
            If sTableName.IndexOf("科目表") > -1 Then
                year = CType(sTableName.Substring(0, 4), Integer)
                num = CType(sTableName.Substring(4, 2), Integer)
                comName = sTableName.Split("-")(0).Replace(sTableName.Split("-")(0).Substring(0, 6), "").Trim()
            End If

            '框选不是当前账套跳过
            If comName <> Me.CurrentRowItem.CompanyName OrElse year <> Me.CurrentRowItem.Year Then Continue For

            ' Company, year and month form the key, so a second file for the same month is not
            ' read again.
            If accounthandled.Contains(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & num) Then Continue For
            '已记录
            accounthandled.Add(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & num)

            '读取科目表表列表
            dataprovider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.ExcelConn, strFilename)
            ' Each TABLE_NAME is a sheet name, used in brackets in the query below.
            accountinfomationList = SQLOperator.GetTables(dataprovider, "")

            '若无科目数据表，跳过该文件
            If Common.CheckEmpty(accountinfomationList) Then Continue For

            For i As Integer = 0 To accountinfomationList.Rows.Count - 1
                selectID = CType(accountinfomationList.Rows(i)("TABLE_NAME"), String)
                dataprovider.CommandText = "select * from [" & selectID & "]"
                accountdata = dataprovider.GetDataTable

                '若无科目数据表，跳过该文件(excel表头数据所需Center 大约12行)
                If Common.CheckEmpty(accountdata) OrElse accountdata.Rows.Count < 4 Then Continue For

                ' With no parsed year every sheet of the file is skipped.
                If year = 0 Then Continue For
                '判断起始行
                Index = New Dictionary(Of String, Integer)
                Index.Add("AcctCode", -1)
                Index.Add("AcctName", -1)
                Index.Add("FX", -1)
                Index.Add("QC", -1)
                Index.Add("Y_D", -1)
                Index.Add("Y_C", -1)
                For r As Integer = 0 To accountdata.Rows.Count - 1
                    If r > 10 Then Exit For
                    If Index("FX") <> -1 Then Exit For
                    For col As Integer = 0 To accountdata.Columns.Count - 1
                        row = FormatValue(accountdata.Rows(r)(col), iDataFormat.iString).ToString.Trim
                        If row = "编号" AndAlso Index("AcctCode") = -1 Then Index("AcctCode") = col
                        If row = "科目名称" AndAlso Index("AcctName") = -1 Then Index("AcctName") = col
                        If row = "期初余额" AndAlso Index("QC") = -1 Then Index("QC") = col
                        If row = "方向" AndAlso Index("FX") = -1 Then Index("FX") = col

                        ' 财政
                        If row = "本年累计借方" AndAlso Index("Y_D") = -1 Then Index("Y_D") = col
                        If row = "本年累计贷方" AndAlso Index("Y_C") = -1 Then Index("Y_C") = col
                    Next

                Next
                ' A missing caption ends the whole method, not only this sheet.
                If Index("AcctCode") = -1 Then Return
                If Index("AcctName") = -1 Then Return
                If Index("QC") = -1 Then Return
                If Index("FX") = -1 Then Return
                If Index("Y_D") = -1 Then Return
                If Index("Y_C") = -1 Then Return
                '添加科目余额
                For r As Integer = 1 To accountdata.Rows.Count - 1
                    AddBalRow(Index, num, accountdata.Rows(r))
                Next

                ' Only this first qualifying sheet is read.
                Return
            Next
        Next
    End Sub

    '添加科目余额
    Private Sub AddBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal iPeriod As Integer, ByVal dr As DataRow)
        ' Builds one Balance from a data row and appends it to BalList. A code holding '_' marks
        ' an auxiliary row: code and name are split on '_', and each extra segment is looked up in
        ' dicHs together with the base code and name. Example: code "1122_C01" with name
        ' "应收账款_甲公司" looks up "1122_应收账款_C01_甲公司". On a hit, slot 1 gets the item's LBtype, "C01"
        ' and "甲公司", and the row is stored under code "1122" with isHS set.
        Dim bal As New Balance

        ' Rows with an empty code, name or direction are skipped, which also drops blank and title
        ' rows.
        If FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString) = "" _
                OrElse FormatValue(dr(dictIndex("FX")), iDataFormat.iString) = "" Then Exit Sub '方向为空的返回

        ' A repeated header row is skipped.
        If FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString) = "编号" Then Exit Sub

        '基本信息赋值
        bal.IntPeriod = iPeriod

        bal.AcctCode = FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString)
        bal.Name = FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString)
        bal.AcctName = FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString)
        bal.FX = FormatValue(dr(dictIndex("FX")), iDataFormat.iString)

        bal.B_D = 0
        bal.B_C = 0
        ' Direction "借" puts the 期初余额 value into B_D; any other direction text puts it into B_C.
        ' Example: "借" with 1500 gives B_D 1500 and B_C 0.
        If bal.FX = "借" Then
            bal.B_D = FormatValue(dr(dictIndex("QC")), iDataFormat.iDouble)
        Else
            bal.B_C = FormatValue(dr(dictIndex("QC")), iDataFormat.iDouble)
        End If
        bal.D = 0
        bal.C = 0
        bal.E_D = 0
        bal.E_C = 0
        '本年累计
        If dictIndex("Y_D") <> -1 Then bal.Y_D = FormatValue(dr(dictIndex("Y_D")), iDataFormat.iDouble)
        If dictIndex("Y_C") <> -1 Then bal.Y_C = FormatValue(dr(dictIndex("Y_C")), iDataFormat.iDouble)
        '根本不需要用到
        bal.B_Num = 0
        bal.FX_Acct_SFSLHS = 0
        bal.FX_Acct_SLHSDW = ""

        bal.FX_BAL_SLLJDF = 0
        bal.FX_BAL_SLLJJF = 0

        bal.kmmc = FormatValue(dr(dictIndex("AcctName")), iDataFormat.iString)
        bal.isHS = False
        If bal.AcctCode.IndexOf("_") > -1 Then
            '具有项目辅助核算属性
            bal.isHS = True

            Dim hasHs As Boolean = False
            ' Empty segments are removed. The name needs at least as many segments as the code,
            ' otherwise the index into strLeib below throws.
            Dim strLeib() As String = bal.AcctName.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
            Dim strKmdm() As String = bal.AcctCode.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)

            Dim key6 As String
            Dim key5 As String
            Dim key4 As String
            Dim key3 As String
            Dim key2 As String
            Dim key1 As String
            Dim hs As Hs
            Dim hslbs As String = ""

            ' Each segment is looked up on its own. A miss leaves that slot empty while later
            ' segments still fill theirs, and hslbs then starts with '_', which TransferAccount's
            ' split with RemoveEmptyEntries drops. Only segments 1 to 6 are examined.
            If strKmdm.Length > 1 Then
                key1 = strKmdm(0) & "_" & strLeib(0) & "_" & strKmdm(1) & "_" & strLeib(1)
                If dicHs.ContainsKey(key1) Then
                    hs = dicHs(key1)
                    bal.ProjTypeCode1 = hs.LBtype
                    bal.ProjCode1 = strKmdm(1)
                    bal.ProjName1 = strLeib(1)

                    hs = dicHs(key1)
                    hslbs = hs.LBtype

                    hasHs = True
                End If
            End If
            If strKmdm.Length > 2 Then
                key2 = strKmdm(0) & "_" & strLeib(0) & "_" & strKmdm(2) & "_" & strLeib(2)
                If dicHs.ContainsKey(key2) Then
                    hs = dicHs(key2)
                    bal.ProjTypeCode2 = hs.LBtype
                    bal.ProjCode2 = strKmdm(2)
                    bal.ProjName2 = strLeib(2)

                    hs = dicHs(key2)
                    hslbs = hslbs & "_" & hs.LBtype

                    hasHs = True
                End If
            End If
            If strKmdm.Length > 3 Then
                key3 = strKmdm(0) & "_" & strLeib(0) & "_" & strKmdm(3) & "_" & strLeib(3)
                If dicHs.ContainsKey(key3) Then
                    hs = dicHs(key3)
                    bal.ProjTypeCode3 = hs.LBtype
                    bal.ProjCode3 = strKmdm(3)
                    bal.ProjName3 = strLeib(3)

                    hs = dicHs(key3)
                    hslbs = hslbs & "_" & hs.LBtype

                    hasHs = True
                End If
            End If
            If strKmdm.Length > 4 Then
                key4 = strKmdm(0) & "_" & strLeib(0) & "_" & strKmdm(4) & "_" & strLeib(4)
                If dicHs.ContainsKey(key4) Then
                    hs = dicHs(key4)
                    bal.ProjTypeCode4 = hs.LBtype
                    bal.ProjCode4 = strKmdm(4)
                    bal.ProjName4 = strLeib(4)

                    hs = dicHs(key4)
                    hslbs = hslbs & "_" & hs.LBtype

                    hasHs = True
                End If
            End If
            If strKmdm.Length > 5 Then
                key5 = strKmdm(0) & "_" & strLeib(0) & "_" & strKmdm(5) & "_" & strLeib(5)
                If dicHs.ContainsKey(key5) Then
                    hs = dicHs(key5)
                    bal.ProjTypeCode5 = hs.LBtype
                    bal.ProjCode5 = strKmdm(5)
                    bal.ProjName5 = strLeib(5)

                    hs = dicHs(key5)
                    hslbs = hslbs & "_" & hs.LBtype

                    hasHs = True
                End If
            End If
            If strKmdm.Length > 6 Then
                key6 = strKmdm(0) & "_" & strLeib(0) & "_" & strKmdm(6) & "_" & strLeib(6)
                If dicHs.ContainsKey(key6) Then
                    hs = dicHs(key6)
                    bal.ProjTypeCode6 = hs.LBtype
                    bal.ProjCode6 = strKmdm(6)
                    bal.ProjName6 = strLeib(6)

                    hs = dicHs(key6)
                    hslbs = hslbs & "_" & hs.LBtype

                    hasHs = True
                End If
            End If

            ' When no segment matched dicHs, the row is dropped entirely rather than kept as a
            ' plain account.
            If Not hasHs Then Exit Sub '代码_名称与辅助核算不匹配的跳过

            ' The row is stored under the base code and name, so several auxiliary rows share one
            ' AcctCode and differ only in their project slots.
            bal.AcctCode = strKmdm(0)
            bal.AcctName = strLeib(0)

            ' The first auxiliary row for a base code fixes the type list recorded for it. Later
            ' rows with a different combination leave it unchanged.
            If hslbs <> "" Then
                '保存辅助核算与核算项目关系
                If Not dicHsLB.ContainsKey(CurrentRowItem.CompanyName & "/" & bal.AcctCode) Then dicHsLB.Add(CurrentRowItem.CompanyName & "/" & bal.AcctCode, hslbs)
            End If
        End If
        bal.FX_Acct_WBBZ = ""

        If dictIndex("Y_D") <> -1 Then
            bal.FX_BAL_LJJF = bal.Y_D
        Else
            bal.FX_BAL_LJJF = 0
        End If
        If dictIndex("Y_C") <> -1 Then
            bal.FX_BAL_LJDF = bal.Y_C
        Else
            bal.FX_BAL_LJDF = 0
        End If
        bal.FX_BAL_YBQC = 0
        bal.FX_BAL_WBLJJF = 0
        bal.FX_BAL_WBLJDF = 0

        ' Records each code once; AddVchRow checks this list before adding a balance row for a
        ' voucher account.
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(bal.AcctCode) Then
            CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bal.AcctCode)
        End If
        '添加
        CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bal)
    End Sub

#End Region

#Region "读取辅助核算余额表"
    '读取辅助核算余额表
    Private Sub ReadFZHS()
        ' Fills dicHs from every 辅助核算余额表 file whose first '-' part, trimmed, equals the current
        ' company; no six-character prefix is removed, unlike the 科目表 and 记账凭证 names. Each sheet
        ' whose name contains 辅助核算余额表 holds one item category. The rest of its name chooses the
        ' type code, and all its rows go to AddHsRow.
        Dim dataprovider As DataProvider
        Dim Index As New Dictionary(Of String, Integer) 'key,index
        Dim selectID As String '查询到的表名称
        Dim sheet As String = "" '辅助核算类别
        Dim row As String
        Dim comName As String = ""

        '遍历所有文件
        For Each strFilename As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            '判断刚取出的文件是否为"辅助核算余额表.xls"，不是就跳过
            If Not strFilename Like "*辅助核算余额表*" Then Continue For

            Dim sTableName As String = Path.GetFileNameWithoutExtension(strFilename)
            comName = sTableName.Split("-")(0).Trim

            '框选不是当前账套跳过
            If comName <> Me.CurrentRowItem.CompanyName Then Continue For

            '读取辅助核算余额表表列表
            dataprovider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.ExcelConn, strFilename)
            Dim accountinfomationList As DataTable = SQLOperator.GetTables(dataprovider, "")

            '若无科目数据表，跳过该文件
            If Common.CheckEmpty(accountinfomationList) Then Continue For

            '添加辅助核算余额表
            Dim accountdata As DataTable
            For i As Integer = 0 To accountinfomationList.Rows.Count - 1
                selectID = CType(accountinfomationList.Rows(i)("TABLE_NAME"), String)
                ' Sheets with other names in the same workbook are ignored.
                If Not selectID Like "*辅助核算余额表*" Then Continue For

                dataprovider.CommandText = "select * from [" & selectID & "]"
                accountdata = dataprovider.GetDataTable

                '若无科目数据表，跳过该文件
                If Common.CheckEmpty(accountdata) OrElse accountdata.Rows.Count < 3 Then Continue For

                '判断起始行
                Index = New Dictionary(Of String, Integer)
                Index.Add("AcctCode", -1)
                Index.Add("HsCode", -1)
                Index.Add("HsName", -1)
                ' Example: a sheet "客户辅助核算余额表$" gives category "客户" and type "KH", and "员工" gives
                ' "ZY". An unlisted name gives "ZDY". A sheet named only 辅助核算余额表 gives "" and is
                ' skipped below.
                sheet = selectID.Replace("辅助核算余额表", "").Replace("$", "").Trim
                Dim LeiBtype As String = ""
                For r As Integer = 0 To accountdata.Rows.Count - 1
                    If r > 10 Then Exit For
                    ' The search stops after the row holding 辅助核算编码 or after row 10, so the other
                    ' two captions must be on that row or above it.
                    If Index("HsCode") <> -1 Then Exit For
                    For col As Integer = 0 To accountdata.Columns.Count - 1
                        row = FormatValue(accountdata.Rows(r)(col), iDataFormat.iString).ToString.Trim
                        If row = "辅助核算编码" AndAlso Index("HsCode") = -1 Then Index("HsCode") = col
                        If row = "辅助核算名称" AndAlso Index("HsName") = -1 Then Index("HsName") = col
                        If row = "关联科目" AndAlso Index("AcctCode") = -1 Then Index("AcctCode") = col

                        ' Sits inside the cell loop but runs only once, on the first cell visited;
                        ' it depends on the sheet name, not on the cell.
                        If LeiBtype = "" And sheet <> "" Then

                            Select Case sheet
                                Case "供应商"
                                    LeiBtype = "GYS"
                                Case "员工"
                                    LeiBtype = "ZY"
                                Case "部门"
                                    LeiBtype = "BM"
                                Case "客户"
                                    LeiBtype = "KH"
                                Case "存货"
                                    LeiBtype = "CH"
                                Case "项目"
                                    LeiBtype = "XM"
                                Case "第三方支付"
                                    LeiBtype = "DSFZF"
                                Case "职位"
                                    LeiBtype = "ZW"
                                Case Else
                                    LeiBtype = "ZDY"
                            End Select
                        End If
                    Next
                Next
                If sheet = "" Or LeiBtype = "" Then Continue For
                If comName <> Me.CurrentRowItem.CompanyName Then Continue For
                If Index("AcctCode") = -1 Then Continue For
                If Index("HsCode") = -1 Then Continue For
                If Index("HsName") = -1 Then Continue For

                ' Starts at row 0; AddHsRow drops the header row and any row with a blank cell.
                For r As Integer = 0 To accountdata.Rows.Count - 1
                    AddHsRow(Index, accountdata.Rows(r), sheet, LeiBtype)
                Next
            Next
        Next
    End Sub

    '添加辅助核算
    Private Sub AddHsRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow, LeiB As String, LeiBtype As String)
        ' Turns one data row into an Hs entry in dicHs.
        Dim hs As New Hs

        If FormatValue(dr(dictIndex("HsCode")), iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString) = "" _
                OrElse FormatValue(dr(dictIndex("HsName")), iDataFormat.iString) = "" Then Exit Sub

        ' A header row, first or repeated, is skipped.
        If FormatValue(dr(dictIndex("HsCode")), iDataFormat.iString).ToString.IndexOf("辅助核算编码") > -1 Then Exit Sub

        '基本信息赋值
        hs.AcctCode = FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString).ToString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)(0)
        hs.AcctName = FormatValue(dr(dictIndex("AcctCode")), iDataFormat.iString).ToString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)(1)
        hs.HsCode = FormatValue(dr(dictIndex("HsCode")), iDataFormat.iString)
        hs.HsName = FormatValue(dr(dictIndex("HsName")), iDataFormat.iString)
        hs.LB = LeiB
        hs.LBtype = LeiBtype

        '添加
        Dim k As String = hs.AcctCode & "_" & hs.AcctName & "_" & hs.HsCode & "_" & hs.HsName
        If Not dicHs.ContainsKey(k) Then dicHs.Add(k, hs)
    End Sub

#End Region

#Region "读取数量金额账"
    '读取数量金额账
    Private Sub ReadQtyBall()
        ' Reads stock movements for the current company from the first 出入库明细表 file whose first '-'
        ' part equals the company. Only sheets containing "Worksheet" are read, and the first one
        ' with at least three rows decides. Its captions are searched, rows from 3 on go to
        ' AddReadQtyBallRow, and the method returns. A missing caption also returns.
        Dim dataprovider As DataProvider
        Dim selectID As String '查询到的表名称
        Dim row As String

        Dim sheet As String = "" '文件名称对应科目名称
        Dim comName As String = "" '文件名称

        Dim Index As New Dictionary(Of String, Integer) 'key,index

        Dim companylist As New List(Of String)

        '遍历所有文件
        For Each strFilename As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            '判断刚取出的文件是否为"出入库明细表.xls"，不是就跳过
            Dim sTableName As String = Path.GetFileNameWithoutExtension(strFilename)
            If Not sTableName Like "*出入库明细表*" Then Continue For

            ' No Trim here, unlike ReadFZHS, so a space before the '-' makes the company check
            ' fail.
            comName = sTableName.Split("-")(0)

            '框选不是当前账套跳过
            If comName <> Me.CurrentRowItem.CompanyName Then Continue For

            ' Only one stock file is read per company.
            If companylist.Contains(CurrentRowItem.CompanyName) Then Continue For
            companylist.Add(CurrentRowItem.CompanyName)

            '读取出入库明细表表列表
            dataprovider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.ExcelConn, strFilename)
            Dim accountinfomationList As DataTable = SQLOperator.GetTables(dataprovider, "")

            '若无科目数据表，跳过该文件
            If Common.CheckEmpty(accountinfomationList) Then Continue For

            Dim accountdata As DataTable

            For i As Integer = 0 To accountinfomationList.Rows.Count - 1
                selectID = CType(accountinfomationList.Rows(i)("TABLE_NAME"), String)
                If Not selectID.Contains("Worksheet") Then Continue For
                dataprovider.CommandText = "select * from [" & selectID & "]"
                accountdata = dataprovider.GetDataTable

                '若无科目数据表，跳过该文件
                If Common.CheckEmpty(accountdata) OrElse accountdata.Rows.Count < 3 Then Continue For

                '判断起始行
                Index = New Dictionary(Of String, Integer)
                Index.Add("CH", -1)
                Index.Add("RQ", -1)
                Index.Add("JXPZH", -1)
                Index.Add("JZPZH", -1)
                Index.Add("CRKDH", -1)
                Index.Add("DW", -1)
                Index.Add("SL", -1)
                Index.Add("DJ", -1)
                Index.Add("JE", -1)
                Index.Add("FX", -1)

                ' Row 0 is not searched for captions. The scan covers rows 1 to 10 and stops after
                ' the row holding 存货.
                For r As Integer = 1 To accountdata.Rows.Count - 1
                    If r > 10 Then Exit For
                    If Index("CH") <> -1 Then Exit For
                    For col As Integer = 0 To accountdata.Columns.Count - 1
                        row = FormatValue(accountdata.Rows(r)(col), iDataFormat.iString).ToString.Trim
                        If row = "存货" AndAlso Index("CH") = -1 Then Index("CH") = col
                        If row = "日期" AndAlso Index("RQ") = -1 Then Index("RQ") = col
                        If row = "进销凭证号" AndAlso Index("JXPZH") = -1 Then Index("JXPZH") = col
                        If row = "结转凭证号" AndAlso Index("JZPZH") = -1 Then Index("JZPZH") = col
                        If row = "单位" AndAlso Index("DW") = -1 Then Index("DW") = col
                        If row = "数量" AndAlso Index("SL") = -1 Then Index("SL") = col
                        If row = "单价" AndAlso Index("DJ") = -1 Then Index("DJ") = col
                        ' These three use substring matching, so the first column whose caption
                        ' contains 金额, 方向 or 出入库单号 is taken.
                        If row.IndexOf("金额") > -1 AndAlso Index("JE") = -1 Then Index("JE") = col
                        If row.IndexOf("方向") > -1 AndAlso Index("FX") = -1 Then Index("FX") = col
                        If row.IndexOf("出入库单号") > -1 AndAlso Index("CRKDH") = -1 Then Index("CRKDH") = col
                    Next
                Next
                If Index("CH") = -1 Then Return
                If Index("RQ") = -1 Then Return
                If Index("JXPZH") = -1 Then Return
                If Index("JZPZH") = -1 Then Return
                If Index("CRKDH") = -1 Then Return
                If Index("DW") = -1 Then Return
                If Index("SL") = -1 Then Return
                If Index("DJ") = -1 Then Return
                If Index("JE") = -1 Then Return
                If Index("FX") = -1 Then Return

                ' Rows 0 to 2 are skipped; AddReadQtyBallRow drops a header repeated further down.
                For r As Integer = 3 To accountdata.Rows.Count - 1
                    AddReadQtyBallRow(Index, accountdata.Rows(r))
                Next
                ' Only the first qualifying sheet is read.
                Return
            Next
        Next
    End Sub

    '添加数量金额账
    Private Sub AddReadQtyBallRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As DataRow)
        ' Records one stock movement and uses it to enrich rows already stored. For 入库 it looks
        ' for a voucher line with the same kmmc, date and number (from 进销凭证号 with "记-" removed)
        ' whose Debit equals the amount. For 出库 it uses 结转凭证号 and Credit instead. The first
        ' unclaimed match gets quantity, unit and price. The movement is then compared with
        ' balances by name and opening amount to flag quantity tracking.
        Dim qty As New QtyBal
        Dim bal As New Balance
        ' Rows without an item or a date are skipped.
        If FormatValue(dr(dictIndex("CH")), iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("RQ")), iDataFormat.iString) = "" Then Exit Sub

        If FormatValue(dr(dictIndex("CH")), iDataFormat.iString) = "存货" Then Exit Sub

        '基本信息赋值
        qty.KMMC = FormatValue(dr(dictIndex("CH")), iDataFormat.iString).ToString.Replace(":", "_")
        ' Dates are compared as text with the voucher header date. After '/' becomes '-', both
        ' sides must still use the same digits and padding.
        qty.RQ = FormatValue(dr(dictIndex("RQ")), iDataFormat.iString).ToString.Replace("/", "-")
        qty.DW = FormatValue(dr(dictIndex("DW")), iDataFormat.iString)
        qty.SL = FormatValue(dr(dictIndex("SL")), iDataFormat.iDouble)
        qty.DJ = FormatValue(dr(dictIndex("DJ")), iDataFormat.iDouble)
        qty.JE = FormatValue(dr(dictIndex("JE")), iDataFormat.iDouble)

        ' A row without a unit is dropped before any matching and is not added to QtyBalList.
        If qty.DW = "" Then
            Exit Sub
        End If

        '更新科目余额数量列
        Dim i As Integer

        Dim olstVch As List(Of Vch)
        Dim olstBAL As List(Of Balance)
        ' A fresh Vch has AcctCode Nothing, and VB string comparison treats Nothing as "", so the
        ' check below fails when no voucher line matched.
        Dim vch As New Vch
        Dim ntmpindex As Integer
        Dim strvchno As String

        If FormatValue(dr(dictIndex("FX")), iDataFormat.iString) <> "" Then
            '添加凭证内容
            olstVch = CurrentRowItem.ExpPara(VchList)
            Select Case FormatValue(dr(dictIndex("FX")), iDataFormat.iString)
                Case "入库"
                    strvchno = FormatValue(dr(dictIndex("JXPZH")), iDataFormat.iString).ToString.Replace("记-", "").Trim
                    For ntmpindex = 0 To olstVch.Count - 1
                        ' Amounts are compared as Doubles for exact equality, and And evaluates
                        ' all four comparisons.
                        If olstVch(ntmpindex).kmmc = qty.KMMC And olstVch(ntmpindex).VchDate = qty.RQ And olstVch(ntmpindex).VchNO = strvchno And olstVch(ntmpindex).Debit = qty.JE Then
                            ' A line already given a quantity by an earlier movement is passed
                            ' over.
                            If olstVch(ntmpindex).Num <> 0 Then Continue For
                            vch = olstVch(ntmpindex)
                            Exit For
                        End If
                    Next
                Case "出库"
                    strvchno = FormatValue(dr(dictIndex("JZPZH")), iDataFormat.iString).ToString.Replace("记-", "").Trim
                    For ntmpindex = 0 To olstVch.Count - 1
                        If olstVch(ntmpindex).kmmc = qty.KMMC And olstVch(ntmpindex).VchDate = qty.RQ And olstVch(ntmpindex).VchNO = strvchno And olstVch(ntmpindex).Credit = qty.JE Then
                            If olstVch(ntmpindex).Num <> 0 Then Continue For
                            vch = olstVch(ntmpindex)
                            Exit For
                        End If
                    Next
            End Select
            ' Vch is a structure, so the copy is changed and then written back to the list by
            ' index. The ExpPara assignment stores the same list again.
            If vch.AcctCode <> "" Then
                vch.Num = qty.SL
                vch.Unit = qty.DW
                vch.Price = qty.DJ

                olstVch(ntmpindex) = vch
                CurrentRowItem.ExpPara(VchList) = olstVch
            End If
        End If

        olstBAL = CurrentRowItem.ExpPara(BalList)
        For i = 0 To olstBAL.Count - 1
            ' Only the opening amount on the row's direction side is compared. Example: a row with
            ' direction "借", Name "库存商品_A材料" and B_D 2000 matches a movement of that item for
            ' 2000, and the first such row wins. IIf evaluates both of its branches.
            If olstBAL(i).Name = qty.KMMC And (IIf(olstBAL(i).FX = "借", olstBAL(i).B_D, olstBAL(i).B_C) = qty.JE) Then
                bal = olstBAL(i)
                Exit For
            End If
        Next
        ' As with the voucher, an unmatched Balance keeps AcctCode Nothing and the check fails.
        If bal.AcctCode <> "" Then
            ' Only a 期初 row sets the opening quantity. Other matches just mark the account as
            ' quantity-tracked, with the unit.
            If FormatValue(dr(dictIndex("CRKDH")), iDataFormat.iString) = "期初" Then
                bal.B_Num = qty.SL
            End If
            bal.FX_Acct_SFSLHS = 1
            bal.FX_Acct_SLHSDW = qty.DW
            olstBAL(i) = bal
            CurrentRowItem.ExpPara(BalList) = olstBAL
        End If

        ' Every row that reaches this point is kept, matched or not.
        CType(CurrentRowItem.ExpPara(QtyBalList), List(Of QtyBal)).Add(qty)
    End Sub
#End Region

#Region "读取记账凭证"
    '读取记账凭证
    Private Sub ReadVch()
        ' Reads every 记账凭证 file of the current company, with the company parsed as in GetAccounts;
        ' the year in the name is not checked and files are not deduplicated. In each sheet whose
        ' name contains 凭证, the 摘要, 科目, 借方金额 and 贷方金额 columns are located in rows 0 to 10, and a
        ' sheet lacking one is skipped. A row whose 摘要 cell contains all four header markers
        ' starts a voucher block, which AddVchRow reads.
        Dim dataprovider As DataProvider
        Dim selectID As String '查询到的表名称
        Dim row As String

        Dim comName As String '文件名称

        Dim Index As New Dictionary(Of String, Integer) 'key,index

        Dim companylist As New List(Of String)

        '遍历所有文件
        For Each strFilename As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            '判断刚取出的文件是否为"记账凭证.xls"，不是就跳过
            If Not strFilename Like "*记账凭证*" Then Continue For
            Dim sTableName As String = Path.GetFileNameWithoutExtension(strFilename)

            ' A first part shorter than six characters makes Substring throw.
            comName = sTableName.Split("-")(0).Replace(sTableName.Split("-")(0).Substring(0, 6), "").Trim()

            '框选不是当前账套跳过
            If comName <> Me.CurrentRowItem.CompanyName Then Continue For

            '读取记账凭证表列表
            dataprovider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.ExcelConn, strFilename)
            Dim accountinfomationList As DataTable = SQLOperator.GetTables(dataprovider, "")

            '若无科目数据表，跳过该文件
            If Common.CheckEmpty(accountinfomationList) Then Continue For

            Dim accountdata As DataTable

            For i As Integer = 0 To accountinfomationList.Rows.Count - 1
                selectID = CType(accountinfomationList.Rows(i)("TABLE_NAME"), String)
                If Not selectID Like "*凭证*" Then Continue For

                dataprovider.CommandText = "select * from [" & selectID & "]"
                ' An empty sheet is not checked first; the header search then finds nothing and
                ' the sheet is skipped.
                accountdata = dataprovider.GetDataTable

                '判断起始行
                Index = New Dictionary(Of String, Integer)
                Index.Add("zy", -1)
                Index.Add("km", -1)
                Index.Add("jfje", -1)
                Index.Add("dfje", -1)

                For r As Integer = 0 To accountdata.Rows.Count - 1
                    If r > 10 Then Exit For
                    If Index("dfje") <> -1 Then Exit For
                    For col As Integer = 0 To accountdata.Columns.Count - 1
                        row = FormatValue(accountdata.Rows(r)(col), iDataFormat.iString).ToString.Trim
                        If row = "摘要" AndAlso Index("zy") = -1 Then Index("zy") = col
                        If row = "科目" AndAlso Index("km") = -1 Then Index("km") = col
                        If row = "借方金额" AndAlso Index("jfje") = -1 Then Index("jfje") = col
                        If row = "贷方金额" AndAlso Index("dfje") = -1 Then Index("dfje") = col
                    Next
                Next
                If Index("zy") = -1 Then Continue For
                If Index("km") = -1 Then Continue For
                If Index("jfje") = -1 Then Continue For
                If Index("dfje") = -1 Then Continue For
                ' Only the Else branch acts, so only voucher header rows reach AddVchRow, which
                ' reads the lines below each header itself.
                For r As Integer = 1 To accountdata.Rows.Count - 1
                    If Not (FormatValue(accountdata.Rows(r)(Index("zy")), iDataFormat.iString).ToString.Contains("日期") And
                        FormatValue(accountdata.Rows(r)(Index("zy")), iDataFormat.iString).ToString.Contains("凭证字号") And
                        FormatValue(accountdata.Rows(r)(Index("zy")), iDataFormat.iString).ToString.Contains("记账人") And
                        FormatValue(accountdata.Rows(r)(Index("zy")), iDataFormat.iString).ToString.Contains("附单据")) Then
                    Else
                        AddVchRow(r, Index, accountdata)
                    End If
                Next
            Next
        Next
    End Sub

    '添加记账凭证
    Private Sub AddVchRow(ByVal iIndex As Integer, ByVal dictIndex As Dictionary(Of String, Integer), ByVal table As DataTable)
        ' Reads one voucher block starting at a header row. Example header: "日期:yyyy-MM-dd
        ' 凭证字号:记-12 记账人:甲 附单据:2张" splits on spaces into date, number, bookkeeper and attachment
        ' parts, giving VchNO "12" and AttachCount 2. Each following row up to 合计： becomes a Vch.
        ' An account code not yet in TotalAccountCode also gets a Balance row.
        Dim n As Integer

        '凭证基本信息
        Dim str() As String
        Dim vch As New Vch
        Dim bal As Balance
        Dim kmbm() As String
        Dim hs() As String

        Dim LBtype As String = ""

        If ((FormatValue(table.Rows(iIndex)(dictIndex("zy")), iDataFormat.iString).ToString.Contains("日期") And
            FormatValue(table.Rows(iIndex)(dictIndex("zy")), iDataFormat.iString).ToString.Contains("凭证字号") And
            FormatValue(table.Rows(iIndex)(dictIndex("zy")), iDataFormat.iString).ToString.Contains("记账人") And
            FormatValue(table.Rows(iIndex)(dictIndex("zy")), iDataFormat.iString).ToString.Contains("附单据"))) = True Then
            Dim zy As String = FormatValue(table.Rows(iIndex)(dictIndex("zy")), iDataFormat.iString).ToString

            ' Parts are taken by position, so a space inside one part shifts the rest and breaks
            ' the field mapping.
            str = zy.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)

            vch.VchNO = CType(FormatValue(str(1).Replace("凭证字号:记-", "").Trim, iDataFormat.iString), String)
            vch.VchDate = CType(FormatValue(str(0).Replace("日期:", "").Trim, iDataFormat.iString), String)
            vch.AttachCount = CInt(FormatValue(str(3).Replace("附单据:", "").Replace("张", "").Trim, iDataFormat.iInteger))
            vch.Person1 = CType(FormatValue(str(2).Replace("记账人:", "").Trim, iDataFormat.iString), String)

            ' The loop has no row limit. It ends on a 摘要 of exactly "合计：" with a full-width colon,
            ' or at the segment-count exit below. Reading Rows(i) past the table end throws.
            Dim i As Integer = iIndex
            Do While True
                i += 1
                If FormatValue(table.Rows(i)(dictIndex("zy")), iDataFormat.iString).ToString = "合计：" Then Exit Sub
                ' vch is reused from line to line: the project fields are reset below and the
                ' account fields overwritten. Since Vch is a structure, the Add at the end stores
                ' a copy.
                vch.Summary = FormatValue(table.Rows(i)(dictIndex("zy")), iDataFormat.iString).ToString

                ' Characters 6 and 7 of the date give the month, e.g. "03" from a yyyy-MM-dd date.
                ' The row item keeps the largest month seen.
                Dim num As Integer = CType(FormatValue(vch.VchDate.Substring(5, 2), iDataFormat.iInteger), Integer)
                CurrentRowItem.AcctInfo_CurrentMonth = IIf(num > CurrentRowItem.AcctInfo_CurrentMonth, num, CurrentRowItem.AcctInfo_CurrentMonth)

                vch.Debit = CType(FormatValue(table.Rows(i)(dictIndex("jfje")), iDataFormat.iDouble), Double)
                vch.Credit = CType(FormatValue(table.Rows(i)(dictIndex("dfje")), iDataFormat.iDouble), Double)

                vch.Price = 0
                vch.Num = 0
                vch.Unit = ""
                vch.ForAmount = 0
                vch.ForCode = ""
                vch.Exchange = 0
                vch.ProjTypeCode1 = ""
                vch.ProjName1 = ""
                vch.ProjCode1 = ""
                vch.ProjTypeCode2 = ""
                vch.ProjName2 = ""
                vch.ProjCode2 = ""
                vch.ProjTypeCode3 = ""
                vch.ProjName3 = ""
                vch.ProjCode3 = ""
                vch.ProjTypeCode4 = ""
                vch.ProjName4 = ""
                vch.ProjCode4 = ""
                vch.ProjTypeCode5 = ""
                vch.ProjName5 = ""
                vch.ProjCode5 = ""
                vch.ProjTypeCode6 = ""
                vch.ProjName6 = ""
                vch.ProjCode6 = ""
                LBtype = ""
                ' The 科目 cell holds code and name separated by a space, and kmmc keeps the whole
                ' name text with its underscores. A cell without a space makes kmbm(1) throw.
                kmbm = FormatValue(table.Rows(i)(dictIndex("km")), iDataFormat.iString).ToString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                vch.kmmc = kmbm(1).ToString.Trim
                ' Auxiliary example: "1122_C01 应收账款_甲公司" gives hs = {"1122", "C01"} and name parts
                ' {"应收账款", "甲公司"}. That yields AcctCode "1122" and the key "1122_应收账款_C01_甲公司".
                If kmbm(0).Contains("_") And kmbm(1).Contains("_") Then  '辅助科目匹配
                    hs = FormatValue(kmbm(0), iDataFormat.iString).ToString.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
                    kmbm = FormatValue(kmbm(1), iDataFormat.iString).ToString.Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)
                    ' A count mismatch ends the whole block; lines already added stay.
                    If kmbm.Length <> hs.Length Then Exit Sub

                    ' Segments past index 6 are not stored.
                    For n = 0 To kmbm.Length - 1
                        Select Case n
                            Case 0
                                vch.AcctCode = hs(0)
                                ' Keeps only the text after the last '-': "应交税费-应交增值税" gives
                                ' "应交增值税". dicHs keys use the name from the 关联科目 cell, so the two
                                ' forms must agree.
                                vch.AcctName = kmbm(0).Split("-")(kmbm(0).Split("-").Length - 1)
                            Case 1
                                ' Unlike AddBalRow, the item code and name are stored even when
                                ' the lookup misses; only the type code and LBtype need a hit. A
                                ' miss leaves the type "", which the "" key in TransferProject's
                                ' dicCodes covers.
                                If dicHs.ContainsKey((vch.AcctCode & "_" & vch.AcctName & "_" & hs(1) & "_" & kmbm(1))) Then
                                    vch.ProjTypeCode1 = dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(1) & "_" & kmbm(1))).LBtype
                                    LBtype = dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(1) & "_" & kmbm(1))).LBtype
                                End If
                                vch.ProjCode1 = hs(1)
                                vch.ProjName1 = kmbm(1)
                            Case 2
                                If dicHs.ContainsKey((vch.AcctCode & "_" & vch.AcctName & "_" & hs(2) & "_" & kmbm(2))) Then
                                    vch.ProjTypeCode2 = dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(2) & "_" & kmbm(2))).LBtype
                                    LBtype = LBtype & "_" & dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(2) & "_" & kmbm(2))).LBtype
                                End If
                                vch.ProjCode2 = hs(2)
                                vch.ProjName2 = kmbm(2)
                            Case 3
                                If dicHs.ContainsKey((vch.AcctCode & "_" & vch.AcctName & "_" & hs(3) & "_" & kmbm(3))) Then
                                    vch.ProjTypeCode3 = dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(3) & "_" & kmbm(3))).LBtype
                                    LBtype = LBtype & "_" & dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(3) & "_" & kmbm(3))).LBtype
                                End If
                                vch.ProjCode3 = hs(3)
                                vch.ProjName3 = kmbm(3)
                            Case 4
                                If dicHs.ContainsKey((vch.AcctCode & "_" & vch.AcctName & "_" & hs(4) & "_" & kmbm(4))) Then
                                    vch.ProjTypeCode4 = dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(4) & "_" & kmbm(4))).LBtype
                                    LBtype = LBtype & "_" & dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(4) & "_" & kmbm(4))).LBtype
                                End If
                                vch.ProjCode4 = hs(4)
                                vch.ProjName4 = kmbm(4)
                            Case 5
                                If dicHs.ContainsKey((vch.AcctCode & "_" & vch.AcctName & "_" & hs(5) & "_" & kmbm(5))) Then
                                    vch.ProjTypeCode5 = dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(5) & "_" & kmbm(5))).LBtype
                                    LBtype = LBtype & "_" & dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(5) & "_" & kmbm(5))).LBtype
                                End If
                                vch.ProjCode5 = hs(5)
                                vch.ProjName5 = kmbm(5)
                            Case 6
                                If dicHs.ContainsKey((vch.AcctCode & "_" & vch.AcctName & "_" & hs(6) & "_" & kmbm(6))) Then
                                    vch.ProjTypeCode6 = dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(6) & "_" & kmbm(6))).LBtype
                                    LBtype = LBtype & "_" & dicHs((vch.AcctCode & "_" & vch.AcctName & "_" & hs(6) & "_" & kmbm(6))).LBtype
                                End If
                                vch.ProjCode6 = hs(6)
                                vch.ProjName6 = kmbm(6)
                        End Select
                    Next
                Else
                    vch.AcctCode = kmbm(0).Trim
                    vch.AcctName = kmbm(1).Trim
                End If

                ' Only the first line seen for a code not in the list creates a balance row, with
                ' zero opening and this line's Debit and Credit copied into D and C. Direction,
                ' Name and kmmc stay unset, and isHS stays False even for an auxiliary code.
                If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(vch.AcctCode) Then
                    bal = New Balance(AcctFrom.iVch)
                    bal.IntPeriod = 0
                    bal.AcctCode = vch.AcctCode
                    bal.AcctName = vch.AcctName
                    bal.isHS = False
                    bal.B_D = 0
                    bal.B_C = 0
                    bal.D = vch.Debit
                    bal.C = vch.Credit
                    bal.E_D = 0
                    bal.E_C = 0
                    bal.ProjTypeCode1 = vch.ProjTypeCode1
                    bal.ProjCode1 = vch.ProjCode1
                    bal.ProjName1 = vch.ProjName1
                    bal.ProjTypeCode2 = vch.ProjTypeCode2
                    bal.ProjCode2 = vch.ProjCode2
                    bal.ProjName2 = vch.ProjName2
                    bal.ProjTypeCode3 = vch.ProjTypeCode3
                    bal.ProjCode3 = vch.ProjCode3
                    bal.ProjName3 = vch.ProjName3
                    bal.ProjTypeCode4 = vch.ProjTypeCode4
                    bal.ProjCode4 = vch.ProjCode4
                    bal.ProjName4 = vch.ProjName4
                    bal.ProjTypeCode5 = vch.ProjTypeCode5
                    bal.ProjCode5 = vch.ProjCode5
                    bal.ProjName5 = vch.ProjName5
                    bal.ProjTypeCode6 = vch.ProjTypeCode6
                    bal.ProjCode6 = vch.ProjCode6
                    bal.ProjName6 = vch.ProjName6
                    bal.FX_Acct_SFSLHS = 0
                    bal.FX_Acct_SLHSDW = ""

                    ' dicHsLB keeps the first type list recorded for a base code, whether it came
                    ' from the balance sheet or from a voucher.
                    If LBtype <> "" Then
                        '保存辅助核算与核算项目关系
                        If Not dicHsLB.ContainsKey(CurrentRowItem.CompanyName & "/" & bal.AcctCode) Then dicHsLB.Add(CurrentRowItem.CompanyName & "/" & bal.AcctCode, LBtype)
                    End If

                    CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bal)
                    CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bal.AcctCode)
                End If

                ' Every line is added, whether or not a balance row was created.
                CType(CurrentRowItem.ExpPara(VchList), List(Of Vch)).Add(vch)
            Loop
        End If
    End Sub
#End Region

#Region "读取固定资产"
    '读取固定资产
    Private Sub ReadFA()
        ' Looks for 固定资产 sheets in every selected file, whatever its name. A sheet counts when
        ' rows 0 to 5 hold a cell with 编制单位, which gives the company, and a 资产编码 caption. A sheet
        ' with the company cell but no 资产编码 throws and stops the collection. Year and month come
        ' from the sheet name, and only sheets of the current company and year are read, once per
        ' month.
        Dim dataprovider As DataProvider
        Dim selectID As String '查询到的表名称
        Dim row As String
        Dim year As Integer '账套年份 输出
        Dim num As Integer
        Dim comName As String = ""
        Dim accounthandled As New List(Of String) '文件年度信息
        Dim accountinfomationList As DataTable
        Dim accountdata As DataTable

        Dim HasFACard As Boolean = False


        '遍历所有文件
        For Each strFilename As String In Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            ' Every file is opened here, including the balance, voucher and stock workbooks; only
            ' their sheet names decide.
            dataprovider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.ExcelConn, strFilename)

            accountinfomationList = SQLOperator.GetTables(dataprovider, "")

            '若无科目数据表，跳过该文件
            If Common.CheckEmpty(accountinfomationList) Then Continue For

            '判断起始行
            For i As Integer = 0 To accountinfomationList.Rows.Count - 1
                selectID = CType(accountinfomationList.Rows(i)("TABLE_NAME"), String)

                If Not selectID Like "*固定资产*" Then Continue For

                dataprovider.CommandText = "select * from [" & selectID & "]"
                accountdata = dataprovider.GetDataTable

                '若无科目数据表，跳过该文件
                If Common.CheckEmpty(accountdata) OrElse accountdata.Rows.Count < 4 Then Continue For
                ' Reset for each sheet so that values from an earlier sheet do not carry over.
                comName = ""
                num = 0
                year = 0
                HasFACard = False
                '年月
                For r As Integer = 0 To accountdata.Rows.Count - 1
                    If r > 5 Then Exit For
                    For col As Integer = 0 To accountdata.Columns.Count - 1
                        row = CType(FormatValue(accountdata.Rows(r)(col), iDataFormat.iString), String)
                        ' The full-width "编制单位：" prefix is removed. With a half-width colon the
                        ' prefix stays and the company check fails.
                        If comName = "" AndAlso row.IndexOf("编制单位") > -1 Then comName = row.Replace("编制单位：", "").Trim
                        If row = "资产编码" Then HasFACard = True
                        'GD_资产清单_201502.xls
                    Next
                Next
                If comName = "" Then Continue For
                If Not HasFACard Then Throw New Exception("固定资产文件格式有误，需要在[资产名称]列前添加[资产编码]列")

                ' Example: in a sheet name containing "固定资产_yyyyMM", the four characters after
                ' "固定资产_" are the year and the next two the month. Non-digits there make CType
                ' throw.
                If selectID.IndexOf("固定资产_") > -1 AndAlso selectID.Length > 10 Then
                    year = CType(selectID.Substring(selectID.IndexOf("固定资产_") + 5, 4), Integer)
                    num = CType(selectID.Substring(selectID.IndexOf("固定资产_") + 9, 2), Integer)
                End If
                ' A sheet name without the year part is skipped.
                If year = 0 Then Continue For
                '框选不是当前账套跳过
                If comName <> Me.CurrentRowItem.CompanyName OrElse year <> Me.CurrentRowItem.Year Then Continue For

                ' Company, year and month form the key, so a second sheet for the same month is
                ' skipped.
                If accounthandled.Contains(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & num) Then Continue For
                '已记录
                accounthandled.Add(Me.CurrentRowItem.CompanyName & "/" & Me.CurrentRowItem.Year & "/" & num)

                ' Rows 0 and 1 are skipped; AddFA drops a header row and rows without a code or a
                ' name.
                For r As Integer = 2 To accountdata.Rows.Count - 1
                    AddFA(num, accountdata.Rows(r))
                Next
            Next
        Next
    End Sub

    '添加固定资产
    Private Sub AddFA(ByVal iPeriod As Integer, ByVal dr As DataRow)
        ' Maps fixed columns 0 to 15 onto FA fields, leaving columns 6 and 9 unread. The asset
        ' goes into FAList with the sheet's month as IntPeriod.
        Dim FAb As New FA
        If FormatValue(dr(0), iDataFormat.iString) = "" OrElse FormatValue(dr(1), iDataFormat.iString) = "" Then Exit Sub

        If FormatValue(dr(0), iDataFormat.iString) = "资产编码" Then Exit Sub

        FAb.IntPeriod = iPeriod
        FAb.FACode = FormatValue(dr(0), iDataFormat.iString)
        FAb.FAName = FormatValue(dr(1), iDataFormat.iString)
        FAb.FADate = FormatValue(dr(2), iDataFormat.iString)
        FAb.FAOrgValue = FormatValue(dr(3), iDataFormat.iDouble)
        FAb.FAYear = FormatValue(dr(4), iDataFormat.iDouble)
        FAb.FADeprMethod = FormatValue(dr(5), iDataFormat.iString)
        FAb.FARate = FormatValue(dr(7), iDataFormat.iDouble)
        FAb.QCLJZJ = FormatValue(dr(8), iDataFormat.iDouble)
        FAb.JZ = FormatValue(dr(10), iDataFormat.iDouble)
        FAb.MonthZJ = FormatValue(dr(11), iDataFormat.iDouble)
        FAb.QMLJZJ = FormatValue(dr(12), iDataFormat.iDouble)
        FAb.FYKM = FormatValue(dr(13), iDataFormat.iString)
        FAb.ZJKM = FormatValue(dr(14), iDataFormat.iString)
        FAb.RLDate = FormatValue(dr(15), iDataFormat.iString)

        CType(CurrentRowItem.ExpPara(FAList), List(Of FA)).Add(FAb)
    End Sub
#End Region

    '转储账套定义
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(GetDefineData(CodeCate.Subject))
    End Function

    '转储期间
    Protected Overrides Function TransferPeriod() As Boolean
        Return Me.CurrentTransfer.TranData(GetPeriodSQL())
    End Function

    '转储核算项目
    Protected Overrides Function TransferProject() As Boolean
        ' Builds the project list from the six slots of every BalList row: one row per distinct
        ' code within each type code, each at level 1, detail, without a parent. Codes are
        ' deduplicated per type, so the same code under two types gives two rows.
        Dim tmpCode As String = ""
        Dim dtb As DataTable
        Dim dr As DataRow

        dtb = New DataTable("Project")
        dtb.Columns.Add("ProjTypeCode", GetType(String))
        dtb.Columns.Add("ProjCode", GetType(String))
        dtb.Columns.Add("ProjName", GetType(String))
        dtb.Columns.Add("ProjParentCode", GetType(String))
        dtb.Columns.Add("ProjLevel", GetType(String))
        dtb.Columns.Add("ProjIsDetail", GetType(String))

        Dim nindexCount As Integer

        Dim olstBAL As List(Of Balance)
        olstBAL = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))

        '使用列表缓存数据，方便快速比较查询
        Dim dicCodes As New Dictionary(Of String, List(Of String))
        ' Every type code ReadFZHS can assign has a key here. "" holds codes from voucher-created
        ' balance rows whose dicHs lookup missed.
        dicCodes.Add("ZY", New List(Of String))
        dicCodes.Add("KH", New List(Of String))
        dicCodes.Add("CH", New List(Of String))
        dicCodes.Add("GYS", New List(Of String))
        dicCodes.Add("XM", New List(Of String))
        dicCodes.Add("ZDY", New List(Of String))
        dicCodes.Add("BM", New List(Of String))
        dicCodes.Add("DSFZF", New List(Of String))
        dicCodes.Add("ZW", New List(Of String))
        dicCodes.Add("", New List(Of String))

        For nindexCount = 0 To olstBAL.Count - 1
            ' The check stops at the first empty slot, so slots after a gap are not examined.
            If olstBAL(nindexCount).ProjCode1 = "" Then Continue For
            If Not dicCodes(olstBAL(nindexCount).ProjTypeCode1).Contains(olstBAL(nindexCount).ProjCode1) Then
                dr = dtb.NewRow()
                dr("ProjTypeCode") = olstBAL(nindexCount).ProjTypeCode1
                dr("ProjCode") = olstBAL(nindexCount).ProjCode1
                dr("ProjName") = olstBAL(nindexCount).ProjName1
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dtb.Rows.Add(dr)

                dicCodes(olstBAL(nindexCount).ProjTypeCode1).Add(olstBAL(nindexCount).ProjCode1)
            End If
            If olstBAL(nindexCount).ProjCode2 = "" Then Continue For
            If Not dicCodes(olstBAL(nindexCount).ProjTypeCode2).Contains(olstBAL(nindexCount).ProjCode2) Then
                dr = dtb.NewRow()
                dr("ProjTypeCode") = olstBAL(nindexCount).ProjTypeCode2
                dr("ProjCode") = olstBAL(nindexCount).ProjCode2
                dr("ProjName") = olstBAL(nindexCount).ProjName2
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dtb.Rows.Add(dr)

                dicCodes(olstBAL(nindexCount).ProjTypeCode2).Add(olstBAL(nindexCount).ProjCode2)
            End If
            If olstBAL(nindexCount).ProjCode3 = "" Then Continue For
            If Not dicCodes(olstBAL(nindexCount).ProjTypeCode3).Contains(olstBAL(nindexCount).ProjCode3) Then
                dr = dtb.NewRow()
                dr("ProjTypeCode") = olstBAL(nindexCount).ProjTypeCode3
                dr("ProjCode") = olstBAL(nindexCount).ProjCode3
                dr("ProjName") = olstBAL(nindexCount).ProjName3
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dtb.Rows.Add(dr)

                dicCodes(olstBAL(nindexCount).ProjTypeCode3).Add(olstBAL(nindexCount).ProjCode3)
            End If
            If olstBAL(nindexCount).ProjCode4 = "" Then Continue For
            If Not dicCodes(olstBAL(nindexCount).ProjTypeCode4).Contains(olstBAL(nindexCount).ProjCode4) Then
                dr = dtb.NewRow()
                dr("ProjTypeCode") = olstBAL(nindexCount).ProjTypeCode4
                dr("ProjCode") = olstBAL(nindexCount).ProjCode4
                dr("ProjName") = olstBAL(nindexCount).ProjName4
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dtb.Rows.Add(dr)

                dicCodes(olstBAL(nindexCount).ProjTypeCode4).Add(olstBAL(nindexCount).ProjCode4)
            End If
            If olstBAL(nindexCount).ProjCode5 = "" Then Continue For
            If Not dicCodes(olstBAL(nindexCount).ProjTypeCode5).Contains(olstBAL(nindexCount).ProjCode5) Then
                dr = dtb.NewRow()
                dr("ProjTypeCode") = olstBAL(nindexCount).ProjTypeCode5
                dr("ProjCode") = olstBAL(nindexCount).ProjCode5
                dr("ProjName") = olstBAL(nindexCount).ProjName5
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dtb.Rows.Add(dr)

                dicCodes(olstBAL(nindexCount).ProjTypeCode5).Add(olstBAL(nindexCount).ProjCode5)
            End If
            If olstBAL(nindexCount).ProjCode6 = "" Then Continue For
            If Not dicCodes(olstBAL(nindexCount).ProjTypeCode6).Contains(olstBAL(nindexCount).ProjCode6) Then
                dr = dtb.NewRow()
                dr("ProjTypeCode") = olstBAL(nindexCount).ProjTypeCode6
                dr("ProjCode") = olstBAL(nindexCount).ProjCode6
                dr("ProjName") = olstBAL(nindexCount).ProjName6
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                dtb.Rows.Add(dr)

                dicCodes(olstBAL(nindexCount).ProjTypeCode6).Add(olstBAL(nindexCount).ProjCode6)
            End If
        Next

        ' The table is written with its schema to a fresh temporary file, and the path is handed
        ' to TranData. The TranData result is not checked and True is returned.
        tmpCode = System.IO.Path.GetTempFileName()
        dtb.WriteXml(tmpCode, XmlWriteMode.WriteSchema)

        '传输临时文件
        Me.CurrentTransfer.TranData(tmpCode)

        '销毁
        dtb.Clear()

        Return True
    End Function

    '转储核算项目类型
    Protected Overrides Function TransferProjectType() As Boolean
        ' Fixed list of type codes and display names, independent of the files read.
        Dim tmpCode As String = ""
        Dim dtb As DataTable
        Dim dr As DataRow

        dtb = New DataTable("ProjectType")
        dtb.Columns.Add("ProjTypeCode", GetType(String))
        dtb.Columns.Add("ProjTypeName", GetType(String))
        dr = dtb.NewRow()
        dr(0) = "ZY"
        dr(1) = "职员"
        dtb.Rows.Add(dr)
        dr = dtb.NewRow()
        dr(0) = "KH"
        dr(1) = "客户"
        dtb.Rows.Add(dr)
        dr = dtb.NewRow()
        dr(0) = "GYS"
        dr(1) = "供应商"
        dtb.Rows.Add(dr)
        dr = dtb.NewRow()
        dr(0) = "CH"
        dr(1) = "存货"
        dtb.Rows.Add(dr)
        dr = dtb.NewRow()
        dr(0) = "XM"
        dr(1) = "项目"
        dtb.Rows.Add(dr)
        dr = dtb.NewRow()
        dr(0) = "BM"
        dr(1) = "部门"
        dtb.Rows.Add(dr)
        dr = dtb.NewRow()
        dr(0) = "DSFZF"
        dr(1) = "第三方支付"
        dtb.Rows.Add(dr)
        dr = dtb.NewRow()
        dr(0) = "ZDY"
        dr(1) = "自定义"
        dtb.Rows.Add(dr)

        tmpCode = System.IO.Path.GetTempFileName()
        dtb.WriteXml(tmpCode, XmlWriteMode.WriteSchema)

        '传输临时文件
        Me.CurrentTransfer.TranData(tmpCode)

        '销毁
        dtb.Clear()

        Return True
    End Function

    '转储科目信息
    Protected Overrides Function TransferAccount() As Boolean
        ' Builds the account table from the BalList rows that are not auxiliary rows. These cover
        ' accounts from the 科目表 sheet and accounts added from vouchers. Every account is flat:
        ' level 1, detail, no parent.
        Dim tmpCode As String = ""
        Dim dtb As DataTable
        Dim dr As DataRow
        Dim dtbXC As DataTable

        dtb = New DataTable("Account")
        dtb.Columns.Add("AcctCode", GetType(String))
        dtb.Columns.Add("AcctName", GetType(String))
        dtb.Columns.Add("AcctCate", GetType(String))
        dtb.Columns.Add("AcctDC", GetType(String))
        dtb.Columns.Add("AcctProjCount", GetType(String))
        dtb.Columns.Add("AcctProjTypeCode1", GetType(String))
        dtb.Columns.Add("AcctProjTypeCode2", GetType(String))
        dtb.Columns.Add("AcctProjTypeCode3", GetType(String))
        dtb.Columns.Add("AcctProjTypeCode4", GetType(String))
        dtb.Columns.Add("AcctProjTypeCode5", GetType(String))
        dtb.Columns.Add("AcctProjTypeCode6", GetType(String))
        dtb.Columns.Add("AcctIsDetail", GetType(String))
        dtb.Columns.Add("AcctLevel", GetType(String))
        dtb.Columns.Add("AcctParent", GetType(String))
        dtb.Columns.Add("FX_SFSLHS", GetType(String))
        dtb.Columns.Add("FX_SLHSUnit", GetType(String))
        dtb.Columns.Add("FX_SFQMTH", GetType(String))
        dtb.Columns.Add("FX_WBBZ", GetType(String))

        dtbXC = New DataTable("Account")
        dtbXC.Columns.Add("AcctCode", GetType(String))
        dtbXC.Columns.Add("AcctName", GetType(String))
        dtbXC.Columns.Add("AcctCate", GetType(String))
        dtbXC.Columns.Add("AcctDC", GetType(String))
        dtbXC.Columns.Add("AcctProjCount", GetType(String))
        dtbXC.Columns.Add("AcctProjTypeCode1", GetType(String))
        dtbXC.Columns.Add("AcctProjTypeCode2", GetType(String))
        dtbXC.Columns.Add("AcctProjTypeCode3", GetType(String))
        dtbXC.Columns.Add("AcctProjTypeCode4", GetType(String))
        dtbXC.Columns.Add("AcctProjTypeCode5", GetType(String))
        dtbXC.Columns.Add("AcctProjTypeCode6", GetType(String))
        dtbXC.Columns.Add("AcctIsDetail", GetType(String))
        dtbXC.Columns.Add("AcctLevel", GetType(String))
        dtbXC.Columns.Add("AcctParent", GetType(String))
        dtbXC.Columns.Add("FX_SFSLHS", GetType(String))
        dtbXC.Columns.Add("FX_SLHSUnit", GetType(String))
        dtbXC.Columns.Add("FX_SFQMTH", GetType(String))
        dtbXC.Columns.Add("FX_WBBZ", GetType(String))
        Dim olstBAL As List(Of Balance)

        '获取余额信息集合
        olstBAL = CurrentRowItem.ExpPara(BalList)

        Dim i As Integer
        Dim names() As String
        For i = 0 To olstBAL.Count - 1
            If olstBAL(i).isHS = True Then Continue For

            dr = dtb.NewRow()
            dr("AcctCode") = olstBAL(i).AcctCode
            ' Example: under "2007会计准则" code "6001" gives 5. The system comes from the file name
            ' via ExpPara("kjzd").
            dr("AcctCate") = getKMLB(CurrentRowItem.ExpPara("kjzd"), olstBAL(i).AcctCode)
            dr("AcctName") = olstBAL(i).AcctName
            ' Only "贷" gives -1. "借", any other text and the unset direction of voucher-created
            ' rows give 1.
            dr("AcctDC") = IIf(olstBAL(i).FX = "贷", "-1", "1")
            '辅助核算项目
            dr("AcctProjTypeCode1") = ""
            dr("AcctProjTypeCode2") = ""
            dr("AcctProjTypeCode3") = ""
            dr("AcctProjTypeCode4") = ""
            dr("AcctProjTypeCode5") = ""
            dr("AcctProjTypeCode6") = ""

            ' The type list stored by AddBalRow or AddVchRow is split on '_'. Example: "KH_BM"
            ' gives KH in slot 1 and BM in slot 2. A leading '_' left by a missed first lookup is
            ' dropped by RemoveEmptyEntries.
            If dicHsLB.ContainsKey(CurrentRowItem.CompanyName & "/" & olstBAL(i).AcctCode) Then
                names = dicHsLB(CurrentRowItem.CompanyName & "/" & olstBAL(i).AcctCode).Split(New String() {"_"}, StringSplitOptions.RemoveEmptyEntries)

                If names.Length > 0 Then dr("AcctProjTypeCode1") = names(0)
                If names.Length > 1 Then dr("AcctProjTypeCode2") = names(1)
                If names.Length > 2 Then dr("AcctProjTypeCode3") = names(2)
                If names.Length > 3 Then dr("AcctProjTypeCode4") = names(3)
                If names.Length > 4 Then dr("AcctProjTypeCode5") = names(4)
                If names.Length > 5 Then dr("AcctProjTypeCode6") = names(5)
            End If

            dr("AcctParent") = ""
            dr("AcctLevel") = "1"
            dr("AcctIsDetail") = "1"
            dr("FX_SFSLHS") = olstBAL(i).FX_Acct_SFSLHS
            dr("FX_SLHSUnit") = olstBAL(i).FX_Acct_SLHSDW
            dr("FX_SFQMTH") = olstBAL(i).FX_Acct_SFQMTH
            dr("FX_WBBZ") = olstBAL(i).FX_Acct_WBBZ

            dtb.Rows.Add(dr)

        Next
        tmpCode = System.IO.Path.GetTempFileName()
        dtb.WriteXml(tmpCode, XmlWriteMode.WriteSchema)

        '传输临时文件
        Me.CurrentTransfer.TranData(tmpCode)

        '销毁
        dtb.Clear()
        dtbXC.Clear()

        Return True

    End Function

    '根据辅助核算编码获取父节点
    Private Function GetParentCode(ByVal lenList As List(Of Integer), ByVal sAcctCode As String) As String
        ' Returns the parent prefix of a code, given ascending level lengths. Example: with {4, 6,
        ' 8}, "112201" has length 6, which matches index 1, so the result is "1122". A code of
        ' length 4, or of a length not in the list, gives "". Index 0 is never compared, because a
        ' first-level code has no parent.
        Dim tmpCode As String = ""
        Dim m As Integer

        If sAcctCode = "" Then Return tmpCode
        If lenList Is Nothing OrElse lenList.Count < 1 Then Return tmpCode

        For m = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(m) Then
                tmpCode = sAcctCode.Substring(0, lenList(m - 1))
                Exit For
            End If
        Next

        Return tmpCode
    End Function

    '转储科目余额表
    Protected Overrides Function TransferBalance() As Boolean
        ' Writes one row per BalList entry, auxiliary rows included, with their project codes.
        Dim tmpCode As String = ""
        Dim dtb As DataTable
        Dim dr As DataRow
        dtb = New DataTable("Balance")
        dtb.Columns.Add("AcctCode", GetType(String))
        dtb.Columns.Add("ProjCode1", GetType(String))
        dtb.Columns.Add("ProjCode2", GetType(String))
        dtb.Columns.Add("ProjCode3", GetType(String))
        dtb.Columns.Add("ProjCode4", GetType(String))
        dtb.Columns.Add("ProjCode5", GetType(String))
        dtb.Columns.Add("ProjCode6", GetType(String))
        dtb.Columns.Add("BegBal", GetType(String))
        dtb.Columns.Add("BegQty", GetType(String))
        dtb.Columns.Add("FX_CurNO", GetType(String))
        dtb.Columns.Add("FX_CurName", GetType(String))
        dtb.Columns.Add("FX_BAmount_s", GetType(String))
        dtb.Columns.Add("FX_LJ_JF", GetType(String))
        dtb.Columns.Add("FX_LJ_DF", GetType(String))
        dtb.Columns.Add("FX_LJ_JF_WB", GetType(String))
        dtb.Columns.Add("FX_LJ_DF_WB", GetType(String))
        dtb.Columns.Add("FX_LJ_JF_SL", GetType(String))
        dtb.Columns.Add("FX_LJ_DF_SL", GetType(String))

        Dim olstBAL As List(Of Balance)
        olstBAL = CurrentRowItem.ExpPara(BalList)
        Dim i As Integer
        For i = 0 To olstBAL.Count - 1
            dr = dtb.NewRow()
            dr("AcctCode") = olstBAL(i).AcctCode
            dr("ProjCode1") = olstBAL(i).ProjCode1
            dr("ProjCode2") = olstBAL(i).ProjCode2
            dr("ProjCode3") = olstBAL(i).ProjCode3
            dr("ProjCode4") = olstBAL(i).ProjCode4
            dr("ProjCode5") = olstBAL(i).ProjCode5
            dr("ProjCode6") = olstBAL(i).ProjCode6
            ' BegBal is signed against the row direction. Example: direction "贷" with B_C 800
            ' gives 800, "借" with B_D 1500 gives 1500, and "借" with a B_C of 300 gives -300. When
            ' B_C is 0, B_D is used, negated for any direction other than "借".
            If olstBAL(i).B_C <> 0 Then
                If olstBAL(i).FX = "借" Then
                    dr("BegBal") = olstBAL(i).B_C * -1
                Else
                    dr("BegBal") = olstBAL(i).B_C
                End If
            Else
                If olstBAL(i).FX = "借" Then
                    dr("BegBal") = olstBAL(i).B_D
                Else
                    dr("BegBal") = olstBAL(i).B_D * -1
                End If
            End If
            ' Non-zero only for balances matched to a 期初 stock row.
            dr("BegQty") = olstBAL(i).B_Num
            dr("FX_CurNO") = olstBAL(i).FX_Acct_WBBZ
            dr("FX_CurName") = olstBAL(i).FX_Acct_WBBZ
            If olstBAL(i).B_WB_C <> 0 Then
                If olstBAL(i).FX = "借" Then
                    dr("FX_BAmount_s") = olstBAL(i).B_WB_C * -1  '02/12的版本只有余额表 其他的都需要数量金额账添加
                Else
                    dr("FX_BAmount_s") = olstBAL(i).B_WB_C
                End If
            Else
                If olstBAL(i).FX = "借" Then
                    dr("FX_BAmount_s") = olstBAL(i).B_WB_D
                Else
                    dr("FX_BAmount_s") = olstBAL(i).B_WB_D * -1
                End If
            End If
            ' Taken from the 本年累计借方 and 本年累计贷方 columns, or 0 for voucher-created rows.
            dr("FX_LJ_JF") = olstBAL(i).FX_BAL_LJJF
            dr("FX_LJ_DF") = olstBAL(i).FX_BAL_LJDF
            dr("FX_LJ_JF_WB") = olstBAL(i).FX_BAL_WBLJJF
            dr("FX_LJ_DF_WB") = olstBAL(i).FX_BAL_WBLJDF
            dr("FX_LJ_JF_SL") = olstBAL(i).FX_BAL_SLLJJF
            dr("FX_LJ_DF_SL") = olstBAL(i).FX_BAL_SLLJDF
            dtb.Rows.Add(dr)
        Next

        tmpCode = System.IO.Path.GetTempFileName()
        dtb.WriteXml(tmpCode, XmlWriteMode.WriteSchema)

        '传输临时文件
        Me.CurrentTransfer.TranData(tmpCode)

        '销毁
        dtb.Clear()

        Return True
    End Function

    '转储期间余额表
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储凭证
    Protected Overrides Function TransferVoucher() As Boolean
        ' Writes one row per voucher line. GroupNum is the number with "记-" removed, and VchGroup
        ' is left blank.
        Dim tmpCode As String = ""
        Dim dtb As DataTable
        Dim dr As DataRow
        dtb = New DataTable("Voucher")
        dtb.Columns.Add("Flag", GetType(String))
        dtb.Columns.Add("MakeDate", GetType(String))
        dtb.Columns.Add("IntPeriod", GetType(String))
        dtb.Columns.Add("VchGroup", GetType(String))
        dtb.Columns.Add("GroupNum", GetType(String))
        dtb.Columns.Add("AttachmentCount", GetType(String))
        dtb.Columns.Add("AcctCode", GetType(String))
        dtb.Columns.Add("ProjCode1", GetType(String))
        dtb.Columns.Add("ProjCode2", GetType(String))
        dtb.Columns.Add("ProjCode3", GetType(String))
        dtb.Columns.Add("ProjCode4", GetType(String))
        dtb.Columns.Add("ProjCode5", GetType(String))
        dtb.Columns.Add("ProjCode6", GetType(String))
        dtb.Columns.Add("Summary", GetType(String))
        dtb.Columns.Add("DebitBal", GetType(String))
        dtb.Columns.Add("CreditBal", GetType(String))
        dtb.Columns.Add("DebitQty", GetType(String))
        dtb.Columns.Add("CreditQty", GetType(String))
        dtb.Columns.Add("MakeUser", GetType(String))
        dtb.Columns.Add("FX_CurNO", GetType(String))
        dtb.Columns.Add("FX_CurName", GetType(String))
        dtb.Columns.Add("FX_Price", GetType(String))
        dtb.Columns.Add("FX_Rate", GetType(String))
        dtb.Columns.Add("FX_UnitID", GetType(String))
        dtb.Columns.Add("FX_Amount_s", GetType(String))

        Dim olstVch As List(Of Vch)
        olstVch = CurrentRowItem.ExpPara(VchList)
        Dim i As Integer
        For i = 0 To olstVch.Count - 1
            dr = dtb.NewRow()
            dr("Flag") = ""
            dr("MakeDate") = olstVch(i).VchDate
            ' Characters 6 and 7 of the date text, e.g. "03". A date shorter than seven characters
            ' makes Substring throw.
            dr("IntPeriod") = olstVch(i).VchDate.Substring(5, 2)
            dr("VchGroup") = ""
            dr("GroupNum") = olstVch(i).VchNO
            dr("AttachmentCount") = olstVch(i).AttachCount
            dr("AcctCode") = olstVch(i).AcctCode
            dr("Summary") = olstVch(i).Summary
            dr("DebitBal") = olstVch(i).Debit
            dr("CreditBal") = olstVch(i).Credit
            ' The quantity goes to the debit side when Credit is 0 and to the credit side
            ' otherwise. Example: Debit 500, Credit 0 and Num 10 give DebitQty 10 and CreditQty 0.
            dr("DebitQty") = IIf(olstVch(i).Credit = 0, olstVch(i).Num, 0)
            dr("CreditQty") = IIf(olstVch(i).Credit = 0, 0, olstVch(i).Num)
            dr("MakeUser") = olstVch(i).Person1
            dr("ProjCode1") = olstVch(i).ProjCode1
            dr("ProjCode2") = olstVch(i).ProjCode2
            dr("ProjCode3") = olstVch(i).ProjCode3
            dr("ProjCode4") = olstVch(i).ProjCode4
            dr("ProjCode5") = olstVch(i).ProjCode5
            dr("ProjCode6") = olstVch(i).ProjCode6
            dr("FX_CurNO") = olstVch(i).ForCode
            dr("FX_CurName") = olstVch(i).ForCode
            ' Price and unit are non-zero only for lines matched to a stock movement.
            dr("FX_Price") = olstVch(i).Price
            dr("FX_Rate") = olstVch(i).Exchange
            dr("FX_UnitID") = olstVch(i).Unit
            dr("FX_Amount_s") = olstVch(i).ForAmount

            dtb.Rows.Add(dr)
        Next

        tmpCode = System.IO.Path.GetTempFileName()
        dtb.WriteXml(tmpCode, XmlWriteMode.WriteSchema)

        '传输临时文件
        Me.CurrentTransfer.TranData(tmpCode)

        '销毁
        dtb.Clear()

        Return True
    End Function

    '转储存货类型
    Protected Overrides Function TransferICCate() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储存货类别
    Protected Overrides Function TransferICType() As Boolean
        Dim sql As String = ""
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储存货档案
    Protected Overrides Function TransferICItem() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储仓库档案
    Protected Overrides Function TransferICStock() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储收发类别
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储期初存货余额
    Protected Overrides Function TransferICBal() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储存货出入库明细表
    Protected Overrides Function TransferICList() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储采购发票
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '转储销售发票
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '工资信息
    Protected Overrides Function TransferWage() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '固定资产类型
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sql As String = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    '固定资产卡片
    Protected Overrides Function TransferFA_Card() As Boolean
        ' Writes one card per FA entry. The asset code serves as both card number and code,
        ' FASumDepr takes QMLJZJ, and FX_AssetValue takes JZ.
        Dim tmpCode As String = ""

        Dim i As Integer
        Dim olstFA As List(Of FA)

        Dim dtb As DataTable
        Dim dr As DataRow
        dtb = New DataTable("FACard")
        dtb.Columns.Add("FACate", GetType(String))
        dtb.Columns.Add("FACardNO", GetType(String))
        dtb.Columns.Add("FACode", GetType(String))
        dtb.Columns.Add("FAName", GetType(String))
        dtb.Columns.Add("FAModel", GetType(String))
        dtb.Columns.Add("FAUnit", GetType(String))
        dtb.Columns.Add("FAQty", GetType(String))
        dtb.Columns.Add("FADate", GetType(String))
        dtb.Columns.Add("FADeprMethod", GetType(String))
        dtb.Columns.Add("FAYear", GetType(String))
        dtb.Columns.Add("FAOrgValue", GetType(String))
        dtb.Columns.Add("FASumDepr", GetType(String))
        dtb.Columns.Add("FARate", GetType(String))
        dtb.Columns.Add("FX_WUseMonths", GetType(String))
        dtb.Columns.Add("FX_DeprMonths", GetType(String))
        dtb.Columns.Add("FX_AssetValue", GetType(String))
        dtb.Columns.Add("FX_AssetDecPreValueT", GetType(String))
        dtb.Columns.Add("FX_AssetCheckAcct", GetType(String))
        dtb.Columns.Add("FX_DeprSumCheckAcctv", GetType(String))
        dtb.Columns.Add("FX_AMiuValueRead", GetType(String))
        olstFA = CurrentRowItem.ExpPara(FAList)

        For i = 0 To olstFA.Count - 1
            dr = dtb.NewRow()
            dr("FACate") = ""
            dr("FACardNO") = olstFA(i).FACode
            dr("FACode") = olstFA(i).FACode
            dr("FAName") = olstFA(i).FAName
            dr("FAModel") = ""
            dr("FAUnit") = ""
            dr("FAQty") = "0"
            dr("FADate") = olstFA(i).FADate
            dr("FADeprMethod") = olstFA(i).FADeprMethod  '平均年限法(二)：ACCELDEPR/1
            dr("FAYear") = olstFA(i).FAYear
            dr("FAOrgValue") = olstFA(i).FAOrgValue
            dr("FASumDepr") = olstFA(i).QMLJZJ
            dr("FARate") = olstFA(i).FARate
            dr("FX_WUseMonths") = olstFA(i).FADeprMethod
            dr("FX_DeprMonths") = "0"
            dr("FX_AssetValue") = olstFA(i).JZ
            dr("FX_AssetDecPreValueT") = "0"
            ' Example: "6602 管理费用" gives "6602"; text without a space is passed on whole.
            If olstFA(i).FYKM.IndexOf(" ") > -1 Then
                dr("FX_AssetCheckAcct") = Split(olstFA(i).FYKM, " ")(0)
            Else
                dr("FX_AssetCheckAcct") = olstFA(i).FYKM
            End If

            If olstFA(i).ZJKM.IndexOf(" ") > -1 Then
                dr("FX_DeprSumCheckAcctv") = Split(olstFA(i).ZJKM, " ")(0)
            Else
                dr("FX_DeprSumCheckAcctv") = olstFA(i).ZJKM
            End If
            dr("FX_AMiuValueRead") = ""
            dtb.Rows.Add(dr)
        Next

        tmpCode = System.IO.Path.GetTempFileName()
        dtb.WriteXml(tmpCode, XmlWriteMode.WriteSchema)

        '传输临时文件
        Me.CurrentTransfer.TranData(tmpCode)

        '销毁
        dtb.Clear()
        Return True
    End Function

    '固定资产折旧
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        ' Writes one depreciation row per asset. The period is the month from the sheet name, and
        ' the amount is MonthZJ.
        Dim tmpCode As String = ""
        Dim i As Integer
        Dim olstFA As List(Of FA)

        Dim dtb As DataTable
        Dim dr As DataRow
        dtb = New DataTable("FADepreciation")
        dtb.Columns.Add("FAPeriod", GetType(String))
        dtb.Columns.Add("FADate", GetType(String))
        dtb.Columns.Add("FACardNo", GetType(String))
        dtb.Columns.Add("FABegOrgValue", GetType(String))
        dtb.Columns.Add("FACurRate", GetType(String))
        dtb.Columns.Add("FACurDepr", GetType(String))
        dtb.Columns.Add("FAGroup", GetType(String))
        dtb.Columns.Add("FAGroupNum", GetType(String))
        olstFA = CurrentRowItem.ExpPara(FAList)
        For i = 0 To olstFA.Count - 1
            dr = dtb.NewRow()
            dr("FAPeriod") = olstFA(i).IntPeriod
            dr("FADate") = olstFA(i).FADate
            dr("FACardNo") = olstFA(i).FACode
            dr("FABegOrgValue") = olstFA(i).FAOrgValue
            dr("FACurRate") = olstFA(i).FARate
            dr("FACurDepr") = olstFA(i).MonthZJ
            dr("FAGroup") = ""
            dr("FAGroupNum") = ""
            dtb.Rows.Add(dr)
        Next

        tmpCode = System.IO.Path.GetTempFileName()
        dtb.WriteXml(tmpCode, XmlWriteMode.WriteSchema)

        '传输临时文件
        Me.CurrentTransfer.TranData(tmpCode)

        '销毁
        dtb.Clear()
        Return True
    End Function
End Class
