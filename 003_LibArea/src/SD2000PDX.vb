' Connects one accounting data source to the LibFinCollect framework: it finds the account sets,
' opens a data connection for each one, and builds Access-style SQL that turns each set's tables
' into the framework's standard columns. Initial sets the provider type, the file search filters
' and the check lists. GetAccounts reads either the ACCSET listing or a single chosen file, builds
' a DataProvider for each set and fills its start and current year and month from accinfo.
' GetYears and GetPeriods turn those values into choices. Each Transfer method then hands its
' query text to CurrentTransfer.TranData, and the queries run against CurrentRowItem's data.
Imports System.IO
Imports Core
Imports Extend
Imports Std

''' <summary>
''' Class SD2000PDX.
''' </summary>
Public Class SD2000PDX
    Inherits LibFinCollect

    ''' <summary>
    ''' FUN_101.
    ''' </summary>
    Protected Overrides Sub Initial()

        'default provider
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.ACCESS

        '数据源定位
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("速达帐套文件 (ACCSET.DB)", "ACCSET.DB", False))
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("请选择速达财务软件数据文件存放路径", "", True))

        'Core
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "subject"))
        ' Each general-ledger checker pairs a number with a table name (subject, balance,
        ' credence, creditem), the same tables the Transfer queries read. Numbers 105, 110 and 106
        ' are each registered twice with different tables.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "balance"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "subject"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "balance"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "subject"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))

        'Sell&Buy
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        'FA
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        'Wage
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    ''' <summary>
    ''' FUN_100.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        ' Returns False without any work, so this override never reports a source as found
        ' automatically.
        Return False
    End Function

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        ' Returns Nothing rather than an empty list.
        Return Nothing
    End Function

    ''' <summary>
    ''' FUN_102.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        ' The two early exits return the function's default value, Nothing, not lst or an empty
        ' list, so callers must handle Nothing when no path is set or the loaded table is empty.
        Dim lst As List(Of FinRowItem) = Nothing
        Dim lstTmp As New List(Of FinRowItem)
        Dim currentItem As FinRowItem
        Dim dt As DataTable = Nothing, dbItemX As DataProvider

        If Common.CheckEmpty(Me.CurrentMainConfig.ConnectParamter.DataBase) Then Exit Function

        ' ACCT mode lists every set named in the ACCSET table. Any other mode treats the
        ' configured path as one data file and yields exactly one row.
        If Me.AccountLoadCate = Std.StdEnum.LoadCate.ACCT Then
            dt = Me.OnLoadAcctFile(Me.CurrentMainConfig.ConnectParamter.DataBase)
        Else
            dt = Me.OnLoadDataFile(Me.CurrentMainConfig.ConnectParamter.DataBase)
        End If
        If Common.CheckEmpty(dt) Then Exit Function

        ' Columns are read by position (0 code, 1 name, 2 company, 3 path), and both loaders build
        ' their tables in that order. In ACCT mode, set A01 of company X in directory C:\SD gives
        ' code "A01", name "A01|X" and path "C:\SD\A01".
        For i = 0 To dt.Rows.Count - 1
            currentItem = New FinRowItem
            currentItem.Code = dt.Rows(i)(0)
            currentItem.Name = dt.Rows(i)(1)
            currentItem.CompanyName = dt.Rows(i)(2)

            ' Each set gets its own provider, built from the path column of its row in ACCT
            ' mode, or from the directory of that column otherwise.
            dbItemX = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.DATAFILE, If(Me.AccountLoadCate = Std.StdEnum.LoadCate.ACCT, CStr(dt.Rows(i)(3)), Path.GetDirectoryName(CStr(dt.Rows(i)(3)))))
            currentItem.ItemConn = dbItemX

            ' The four AcctInfo fields are passed ByRef and reset to 0 before the query. A set
            ' whose accinfo table is empty keeps zeros, and GetYears then returns Nothing for it.
            OnGetKingDeeOption(dbItemX, currentItem.AcctInfo_UseYear, currentItem.AcctInfo_UseMonth, currentItem.AcctInfo_CurrentYear, currentItem.AcctInfo_CurrentMonth)

            ' Items keep the row order of dt, which in ACCT mode is sorted by set name.
            lstTmp.Add(currentItem)
        Next

        lst = lstTmp
        Return lst
    End Function

    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Replaces MainConn with a provider on the directory that holds the ACCSET file. The query
        ' below runs on it, and GetAccounts later derives each set's provider from this same
        ' MainConn.
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.DATAFILE, Path.GetDirectoryName(sFile))
        Dim dt As DataTable = Nothing
        Dim strSQL As String

        strSQL = "SELECT distinct ACCSETNAME"
        strSQL += ",ACCSETNAME + '|' + CORPNAME  "
        strSQL += ",CORPNAME "
        ' The directory is embedded as a SQL literal with single quotes doubled, then joined to
        ' the set name with a backslash. C:\SD and set A01 give C:\SD\A01, which GetAccounts uses
        ' as that set's data path.
        strSQL += ",'" & Replace(Path.GetDirectoryName(sFile), "'", "''") & "\' + ACCSETNAME"
        strSQL += " FROM ACCSET "
        ' DISTINCT drops duplicate rows, and order by 1 sorts the result by set name.
        strSQL += " order by 1"

        Me.CurrentMainConfig.MainConn.CommandText = strSQL
        dt = Me.CurrentMainConfig.MainConn.GetDataTable

        Return dt
    End Function

    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim dr As DataRow

        ' Builds a one-row table shaped like the ACCT query result so that GetAccounts can read
        ' both by column position.
        dt = New DataTable : dt.Columns.Add("Fcode") : dt.Columns.Add("Fname") : dt.Columns.Add("FDWMC") : dt.Columns.Add("FPath")
        ' The code is fixed as "001", and the name and company are both the file name without its
        ' extension. For D:\Data\Co.mdb this gives "Co"; GetAccounts then connects to D:\Data, the
        ' directory of FPath.
        dr = dt.NewRow : dr("Fcode") = "001" : dr("Fname") = FileOperator.GetFileNameWOExt(sFile) : dr("FDWMC") = FileOperator.GetFileNameWOExt(sFile) : dr("FPath") = sFile : dt.Rows.Add(dr)

        Return dt
    End Function

    ''' <summary>
    ''' Only the first row of accinfo is read. Assigning Nothing to an Integer stores 0, which is
    ''' the value the outputs keep if the query returns an empty table.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        FStartYear = Nothing
        FStartPeriod = Nothing
        FCurrYear = Nothing
        FCurrPeriod = Nothing

        db.CommandText = "Select curryear,currmon,startdate from accinfo"

        Dim dt As DataTable = db.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Sub

        ' The start year and period both come from the startdate column. A startdate in April
        ' gives a start period of 4, whatever the current month is.
        FStartYear = CInt(Common.FormatValue(Year(CDate(dt.Rows(0)("startdate"))), Enums.iDataFormat.INTEGER, Nothing, -1))
        FStartPeriod = CInt(Common.FormatValue(Month(CDate(dt.Rows(0)("startdate"))), Enums.iDataFormat.INTEGER, Nothing, -1))

        ' The current year and period come straight from curryear and currmon, each passed through
        ' Common.FormatValue as an integer.
        FCurrYear = CInt(Common.FormatValue(dt.Rows(0)("curryear"), Enums.iDataFormat.INTEGER, Nothing, -1))
        FCurrPeriod = CInt(Common.FormatValue(dt.Rows(0)("currmon"), Enums.iDataFormat.INTEGER, Nothing, -1))

    End Sub

    ''' <summary>
    ''' FUN_201.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        ' Returns an empty string. Company names come from the CompanyName column set in
        ' GetAccounts.
        Return ""
    End Function

    Protected Overrides Function GetYears() As List(Of Integer)
        Dim lst As List(Of Integer) = Nothing

        Dim lstTmp As New List(Of Integer)

        ' A start year of 0 marks a set with no accinfo data, and the method then returns Nothing.
        ' Otherwise the range runs from start to current year inclusive, so Y to Y+2 gives three
        ' years. A current year below the start year gives an empty list.
        If Me.CurrentRowItem.AcctInfo_UseYear <> 0 Then
            For i = Me.CurrentRowItem.AcctInfo_UseYear To Me.CurrentRowItem.AcctInfo_CurrentYear
                lstTmp.Add(i)
            Next
            lst = lstTmp
        End If

        Return lst
    End Function

    ''' <summary>
    ''' FUN_202.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim lst As List(Of Integer) = Nothing

        Dim lstTmp As New List(Of Integer)

        ' Always offers months 1 to 12, whatever the start or current period.
        For i As Integer = 1 To 12
            lstTmp.Add(i)
        Next

        lst = lstTmp
        Return lst
    End Function

    ''' <summary>
    ''' FUN_SD_101.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(Me.GetDefineData)
    End Function

    ''' <summary>
    ''' FUN_SD_202.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Return Me.CurrentTransfer.TranData(Me.GetPeriodSQL(Enums.ePeriodType.MONTH, 0))
    End Function

    Protected Overrides Function TransferProject() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' FUN_SD_203.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim strSQL As String = ""


        ' AcctCate is the first character of subid, so "1001" gives "1". AcctDC maps a true dcflag
        ' to 1 and false to -1. The project count is fixed at 0.
        strSQL = "SELECT subid" & Me.AppendColName("AcctCode")
        strSQL += vbCrLf & ",name" & Me.AppendColName("AcctName")
        strSQL += vbCrLf & ",left(subid,1) " & Me.AppendColName("AcctCate")
        strSQL += vbCrLf & ",iif(dcflag,1,-1)" & Me.AppendColName("AcctDC")
        strSQL += vbCrLf & ",0" & Me.AppendColName("AcctProjCount")
        strSQL += vbCrLf & " FROM subject"
        strSQL += vbCrLf & " Order By 1"

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' FUN_SD_203_02.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim strSQL As String = ""

        strSQL = "SELECT k.subid" & Me.AppendColName("AcctCode")
        ' The opening balance is (debit minus credit) times the direction, with nulls counted as
        ' 0. An account with a false dcflag, bdebit 0 and bcredit 500 gives -1 * (0 - 500) = 500.
        strSQL += vbCrLf & ",iif(k.dcflag,1,-1) * (iif(isnull(b.bdebit),0,b.bdebit) - iif(isnull(b.bcredit),0,b.bcredit))  " & Me.AppendColName("FX_BAmount_s")
        ' The quantity column is b.BAmt only when CheckTable finds that column in balance.
        ' Otherwise the query uses a constant 0, so it still runs on data files without it.
        If SQLOperator.CheckTable(Me.CurrentRowItem.ItemConn, "balance", "BAmt") Then
            strSQL += vbCrLf & ",b.BAmt"
        Else
            strSQL += vbCrLf & ",0"
        End If
        strSQL += vbCrLf & Me.AppendColName("BegQty")
        strSQL += vbCrLf & " FROM balance b"
        strSQL += vbCrLf & " inner Join subject k on b.subid=k.subid"
        ' yearmon is matched as text made of a four-digit year and a two-digit period, so year
        ' 2023 with BegPeriod 3 selects '202303'.
        strSQL += vbCrLf & " where b.yearmon = '" & Format(Me.CurrentRowItem.Year, "0000") & Format(Me.CurrentRowItem.BegPeriod, "00") & "'"
        ' When the balance table has a moneyid column, only rows with moneyid 99 are kept.
        If SQLOperator.CheckTable(Me.CurrentRowItem.ItemConn, "balance", "moneyid") Then strSQL += vbCrLf & " and b.moneyid=99"
        strSQL += vbCrLf & " order by 1"

        Return Me.CurrentTransfer.TranData(strSQL)

    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSQL As String = ""

        ' Builds and sends one query per period from BegPeriod to EndPeriod. Each query carries
        ' its period number as the literal IntPeriod column and selects that period's yearmon.
        For i = Me.CurrentRowItem.BegPeriod To Me.CurrentRowItem.EndPeriod
            strSQL = "SELECT k.subid" & Me.AppendColName("Code")
            strSQL += vbCrLf & ", " & i & Me.AppendColName("IntPeriod")
            strSQL += vbCrLf & ",iif(k.dcflag,1,-1) * (iif(isnull(b.bdebit),0,b.bdebit) - iif(isnull(b.bcredit),0,b.bcredit))  " & Me.AppendColName("BegBal")
            If SQLOperator.CheckTable(Me.CurrentRowItem.ItemConn, "balance", "BAmt") Then
                strSQL += vbCrLf & ",b.BAmt"
            Else
                strSQL += vbCrLf & ",0"
            End If
            strSQL += vbCrLf & Me.AppendColName("BegQty")
            ' Debit and credit for the period are taken unsigned, unlike BegBal, which is signed
            ' by direction. The quantity columns are fixed at 0.
            strSQL += vbCrLf & " ,debit" & Me.AppendColName("DebitBal")
            strSQL += vbCrLf & " ,credit" & Me.AppendColName("CreditBal")
            strSQL += vbCrLf & " ,0" & Me.AppendColName("DebitQty")
            strSQL += vbCrLf & " ,0" & Me.AppendColName("CreditQty")
            strSQL += vbCrLf & " FROM balance b"
            strSQL += vbCrLf & " inner Join subject k on b.subid=k.subid"
            strSQL += vbCrLf & " where b.yearmon = '" & Format(Me.CurrentRowItem.Year, "0000") & Format(i, "00") & "'"
            If SQLOperator.CheckTable(Me.CurrentRowItem.ItemConn, "balance", "moneyid") Then strSQL += vbCrLf & " and b.moneyid=99"
            strSQL += vbCrLf & " order by 1,2"

            ' The first period's call passes False and every later call passes True, so the flag
            ' separates the first batch from the ones that follow. Any failure stops the loop and
            ' returns False.
            If i = Me.CurrentRowItem.BegPeriod Then
                If Not Me.CurrentTransfer.TranData(strSQL, False) Then Return False
            Else
                If Not Me.CurrentTransfer.TranData(strSQL, True) Then Return False
            End If

        Next

        ' This returns False as soon as a TranData call fails, otherwise True.
        Return True
    End Function

    ''' <summary>
    ''' FUN_SD_204.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSQL As String = ""

        ' Vouchers join the header table credence to its lines in creditem on credid. IntPeriod is
        ' the month of creddate, and VchGroup is always NULL.
        strSQL = "SELECT m.credid" & Me.AppendColName("Flag")
        strSQL += vbCrLf & ",m.creddate" & Me.AppendColName("MakeDate")
        strSQL += vbCrLf & ",month(m.creddate)" & Me.AppendColName("IntPeriod")
        strSQL += vbCrLf & ",NULL" & Me.AppendColName("VchGroup")
        strSQL += vbCrLf & ",m.credno" & Me.AppendColName("GroupNum")
        strSQL += vbCrLf & ",m.billnumber" & Me.AppendColName("AttachmentCount")
        strSQL += vbCrLf & ",b.subid" & Me.AppendColName("AcctCode")
        strSQL += vbCrLf & ",b.brief" & Me.AppendColName("Summary")
        strSQL += vbCrLf & ",b.debit" & Me.AppendColName("DebitBal")
        strSQL += vbCrLf & ",b.credit" & Me.AppendColName("CreditBal")
        ' When creditem has an AMOUNT column, a line with a null debit gets DebitQty 0, and a line
        ' with a null credit gets CreditQty 0. Every other side gets AMOUNT. Without the column,
        ' both quantities are 0.
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "creditem", "AMOUNT") Then
            strSQL += vbCrLf & ",iif(isnull(b.debit) ,0, b.AMOUNT)" & Me.AppendColName("DebitQty")
            strSQL += vbCrLf & ",iif(isnull(b.credit),0, b.AMOUNT)" & Me.AppendColName("CreditQty")
        Else
            strSQL += vbCrLf & ",0" & Me.AppendColName("DebitQty")
            strSQL += vbCrLf & ",0" & Me.AppendColName("CreditQty")
        End If
        strSQL += vbCrLf & ",m.BILLMAKER" & Me.AppendColName("MakeUser")
        strSQL += vbCrLf & " FROM credence m"
        strSQL += vbCrLf & " inner Join creditem b on m.credid = b.credid"
        ' The window runs from the start of BegPeriod to the end of EndPeriod of the current year.
        ' BETWEEN includes both ends, and cdate parses the strings returned by the Common helpers.
        strSQL += vbCrLf & " Where m.creddate between cdate('" & Common.GetBegDate(Me.CurrentRowItem.Year, Me.CurrentRowItem.BegPeriod, 0) & "')"
        strSQL += vbCrLf & " and cdate('" & Common.GetEndDate(Me.CurrentRowItem.Year, Me.CurrentRowItem.EndPeriod, 0) & "')"
        ' Sorting by date, voucher number and then line number keeps each voucher's lines together
        ' and in entry order.
        strSQL += vbCrLf & " order by m.creddate,m.credno,b.fenluno"

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim strSQL As String = ""

        strSQL = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

End Class
