' Builds SQL text that reads an MSSQL finance database and passes it to CurrentTransfer.TranData.
' Initial registers checker entries per module. AutoGet chooses the server. GetAccounts lists
' candidate databases through master and gives each one its own connection. GetYears and
' GetPeriods read the start year, start month and current year from AM_SYSPARAM through the
' current book's connection. GetYears stores the start month in BegPeriod, which GetPeriods and
' TransferVoucher read later, so it must run first for the selected book. The ledger transfers
' (account, balance, voucher) query that same connection and return TranData's success flag.
Imports Core
Imports Core.Common
Imports Core.DataProvider
Imports Core.ConnectService
Imports Core.Enums
Imports Std
Public Class SD1000SQL
    Inherits LibFinCollect

    ''' <summary>
    ''' Each checker pairs a numeric code with a table name or an empty string. The same code can be
    ''' registered with several tables, as 105, 110 and 106 each are with three.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DbCate.MSSQL
        '总账
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "L_Subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "aa_balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "L_Subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "AA_InitBalance"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "aa_balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "L_Subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "AA_InitBalance"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credtype"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))

        '进销存
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))
        '固定资产
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))
        '工资
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    ''' <summary>
    ''' Only fills in the server and always returns False. An empty search parameter falls back to
    ''' this machine's host name, and the server is left unchanged if that name is empty. Any other
    ''' parameter is used as the server name exactly as given.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim AutoContinue As Boolean = False

        If CurrentSearchResult.Parameter = "" Then
            Dim ServerName As String = System.Net.Dns.GetHostName
            If ServerName <> "" Then
                CurrentMainConfig.ConnectParamter.Server = ServerName
            End If
        Else
            Dim ServerName As String = CurrentSearchResult.Parameter
            CurrentMainConfig.ConnectParamter.Server = ServerName
        End If
        AutoContinue = False
        Return AutoContinue
    End Function

    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Return Nothing
    End Function

    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim Result As List(Of Std.FinRowItem) = Nothing
        Dim Sql As String = ""
        Dim tempRowItem As New Std.FinRowItem
        Dim TempResult As New List(Of Std.FinRowItem)
        ' MainConn is repointed at the master database before listing databases and keeps that
        ' target after this method returns.
        CurrentMainConfig.MainConn = CreateProviderFrom(CurrentMainConfig.MainConn, UpdateCate.Slave, "master")
        ' The first column of each row is used below as a database name.
        Dim TempTable As DataTable = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "AA_Credence")
        For ii As Integer = 0 To TempTable.Rows.Count - 1
            ' A FROM-less select yields one row: a sequence code, the database name, the
            ' COMPANYNAME value read from that database's AM_SYSPARAM, and the database name
            ' again. Codes follow the loop index, so a skipped row leaves a gap such as 001, 003.
            Sql = "Select "
            Sql &= vbCrLf & "'" & Format(ii + 1, "000") & "'"
            Sql &= vbCrLf & ",'" & TempTable.Rows(ii)(0) & "'"
            Sql &= vbCrLf & ",(select DATAVALUE "
            Sql &= vbCrLf & " from [" & TempTable.Rows(ii)(0) & "]..AM_SYSPARAM"
            Sql &= vbCrLf & " WHERE upper(NAME)='COMPANYNAME')"
            Sql &= vbCrLf & ",'" & TempTable.Rows(ii)(0) & "'"
            CurrentMainConfig.MainConn.CommandText = Sql
            Dim AccountTable As DataTable = CurrentMainConfig.MainConn.GetDataTable
            If CheckEmpty(AccountTable) Then Continue For
            tempRowItem = New Std.FinRowItem
            ' Code comes from column 0 and Name from column 1, the database name. Column 3 names
            ' the database for the book's own connection, derived from MainConn.
            tempRowItem.Code = FormatValue(AccountTable.Rows(0)(0), iDataFormat.iString, Nothing, -1)
            tempRowItem.Name = FormatValue(AccountTable.Rows(0)(1), iDataFormat.iString, Nothing, -1)
            tempRowItem.ItemConn = CreateProviderFrom(CurrentMainConfig.MainConn, UpdateCate.Slave, FormatValue(AccountTable.Rows(0)(3), iDataFormat.iString, Nothing, -1))
            TempResult.Add(tempRowItem)
        Next
        Result = TempResult
        Return Result
    End Function

    Private Function fn_Check(ByVal Sql As String) As Boolean
        Dim Result As Boolean = False
        CurrentMainConfig.MainConn.CommandText = Sql
        Dim tempResult As String = CurrentMainConfig.MainConn.Execute
        Result = tempResult = ""
        Return Result
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Set by GetYears and read by GetPeriods and TransferVoucher, so GetYears must run first for
    ''' the current book.
    ''' </summary>
    Private BegPeriod As Integer

    ''' <summary>
    ''' Returns every year from STARTYEAR to CURRACCYEAR inclusive, so a start year Y with current
    ''' year Y+2 gives three entries. If STARTYEAR is missing, a message box is shown, BegYear stays
    ''' 0, the list is empty and BegPeriod keeps its previous value.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim Result As List(Of Integer) = Nothing
        Dim TempResult As New List(Of Integer)
        Dim Sql As String = " Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'"
        CurrentRowItem.ItemConn.CommandText = Sql
        Dim StartTable As DataTable = CurrentRowItem.ItemConn.GetDataTable
        Dim BegYear As Integer
        Dim EndYear As Integer
        If IsNothing(StartTable) OrElse StartTable.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            BegYear = FormatValue(StartTable.Rows(0)(0), iDataFormat.iInteger, Nothing, -1)
            EndYear = FormatValue(SD_Option("CURRACCYEAR"), iDataFormat.iInteger, Nothing, -1)
            BegPeriod = FormatValue(SD_Option("STARTMONTH"), iDataFormat.iInteger, Nothing, -1)
        End If
        If BegYear > 0 Then
            For ii As Integer = BegYear To EndYear
                TempResult.Add(ii)
            Next
        End If

        Result = TempResult
        Return Result
    End Function

    ''' <summary>
    ''' Reads one AM_SYSPARAM value by name through the current book's connection. The name is
    ''' upper-cased and compared with upper(NAME), so matching ignores case. A missing row gives an
    ''' empty string; otherwise the first cell is returned as a String.
    ''' </summary>
    Private Function SD_Option(ByVal str As String) As String
        CurrentRowItem.ItemConn.CommandText = "Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='" & UCase(str) & "'"
        Dim StartTable As DataTable = CurrentRowItem.ItemConn.GetDataTable
        If IsNothing(StartTable) OrElse StartTable.Rows.Count = 0 Then
            Return ""
        Else
            Return StartTable.Rows(0)(0)
        End If
    End Function

    ''' <summary>
    ''' In the book's first year the list runs from BegPeriod to 12; for example, start month 4
    ''' gives 4 through 12, nine periods. Any other year gives 1 through 12. BegPeriod is still 0 if
    ''' GetYears never set it, which gives 0 through 12.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim Result As List(Of Integer) = Nothing
        Dim EndPer As Integer
        Dim StartYear As Integer
        Dim TempResult As New List(Of Integer)
        StartYear = FormatValue(SD_Option("STARTYEAR"), iDataFormat.iInteger, Nothing, -1)
        EndPer = FormatValue(SD_Option("CURRACCYEAR"), iDataFormat.iInteger, Nothing, -1)
        Dim CurYear As Integer = CurrentRowItem.Year
        If StartYear = CurYear Then
            For ii As Integer = BegPeriod To 12
                TempResult.Add(ii)
            Next
        Else
            For ii As Integer = 1 To 12
                TempResult.Add(ii)
            Next
        End If
        Result = TempResult
        Return Result
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim Result As Boolean = False
        ' Periods are defined monthly, with 0 passed as GetPeriodSQL's second argument.
        Result = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Month, 0))
        Return Result
    End Function

    Protected Overrides Function TransferProject() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim Sql As String = ""
        Sql = "SELECT subcode" & AppendColName("AcctCode")
        Sql &= vbCrLf & ",name" & AppendColName("AcctName")
        Sql &= vbCrLf & ",left(subcode,1) " & AppendColName("AcctCate")
        Sql &= vbCrLf & ",case when DCFlag=1 then 1 else -1 end" & AppendColName("AcctDC")
        Sql &= vbCrLf & ",0" & AppendColName("AcctProjCount")
        Sql &= vbCrLf & " FROM L_Subject"
        Sql &= vbCrLf & " Order By 1"
        ' Reads the subject table. The first character of subid serves as the category, a dcflag
        ' of 'T' maps to 1 and anything else to -1, and the project count is fixed at 0. These
        ' columns carry no AppendColName names.
        Sql = " SELECT subid,name,left(subid,1) ,case when dcflag = 'T' then 1 else -1 end,0 FROM subject Order By 1 "
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferBalance() As Boolean
        Dim Sql As String = ""
        Sql = " SELECT s.subcode" & AppendColName("AcctCode")
        ' BegBal per subject code sums the month's debit minus credit, signed by the subject's
        ' dcflag, plus the opening amount qcje. For example, debit 500 and credit 200 give 300
        ' when dcflag is 1 and -300 otherwise, before qcje is added.
        Sql &= vbCrLf & ",sum((ISNULL(b.mbdebit,0) - ISNULL(b.mbcredit,0)) * (case when s.dcflag = 1 then 1 else -1 end)+ ISNULL(a.qcje,0)) " & AppendColName("BegBal")
        Sql &= vbCrLf & " ,0  " & AppendColName("BegQty")
        ' The inner join plus the where clause keep only subjects that have an aa_balance row for
        ' the chosen month. The left join lets subjects without an AA_InitBalance entry take 0
        ' through ISNULL.
        Sql &= vbCrLf & " FROM aa_balance b " & " inner join L_Subject s on s.subid = b.subid " & " left join "
        Sql &= vbCrLf & " (SELECT s.subcode,"
        ' Opening amounts are signed by each AA_InitBalance row's own dcflag rather than the
        ' subject's, then summed per subject code.
        Sql &= vbCrLf & " sum((ISNULL(b.ybdebit,0) - ISNULL(b.ybcredit,0)) * (case when b.dcflag = 1 then 1 else -1 end)) as qcje,0 as qcsl"
        Sql &= vbCrLf & " FROM AA_InitBalance b " & " inner join L_Subject s on s.subid = b.subid "
        Sql &= vbCrLf & " group by s.subcode) a on s.subcode = a.subcode "
        ' yearmon is matched as a four-digit year followed by a two-digit period, so period 3
        ' appends '03'.
        Sql &= vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
        Sql &= vbCrLf & " group by s.subcode"
        Sql &= vbCrLf & " order by 1"
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim Sql As String = ""
        Dim Result As Boolean = True
        ' Sends one query per period from BegPeriod to EndPeriod, so 1 to 3 gives three queries,
        ' and a failure does not stop later periods. If BegPeriod exceeds EndPeriod, nothing is
        ' sent and True is returned.
        For ii As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            Sql = " SELECT s.subcode" & AppendColName("Code")
            Sql &= vbCrLf & ", " & ii & AppendColName("IntPeriod")
            Sql &= vbCrLf & ",sum((ISNULL(b.mbdebit,0) - ISNULL(b.mbcredit,0)) * (case when s.dcflag = 1 then 1 else -1 end)+ ISNULL(a.qcje,0)) " & AppendColName("BegBal")
            Sql &= vbCrLf & ",0" & AppendColName("BegQty")
            ' Debit and credit totals are plain sums of the month's movement, not signed by
            ' dcflag, and quantities are fixed at 0.
            Sql &= vbCrLf & ",sum(ISNULL(b.mbdebit,0))" & AppendColName("DebitBal")
            Sql &= vbCrLf & ",sum(ISNULL(b.mbcredit,0))" & AppendColName("CreditBal")
            Sql &= vbCrLf & ",0" & AppendColName("DebitQty")
            Sql &= vbCrLf & ",0" & AppendColName("CreditQty")
            Sql &= vbCrLf & " FROM aa_balance b " & " inner join L_Subject s on s.subid = b.subid " & " left join "
            Sql &= vbCrLf & " (SELECT s.subcode,"
            Sql &= vbCrLf & " sum((ISNULL(b.ybdebit,0) - ISNULL(b.ybcredit,0)) * (case when b.dcflag = 1 then 1 else -1 end)) as qcje,0 as qcsl"
            Sql &= vbCrLf & " FROM AA_InitBalance b " & " inner join L_Subject s on s.subid = b.subid "
            Sql &= vbCrLf & " group by s.subcode) a on s.subcode = a.subcode "
            Sql &= vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(ii, "00") & "'"
            Sql &= vbCrLf & " group by s.subcode"
            Sql &= vbCrLf & " order by 1"
            ' Only the first period of the row is sent without the flag; every other period
            ' passes True.
            If ii = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(Sql) Then Result = False
            Else
                If Not CurrentTransfer.TranData(Sql, True) Then Result = False
            End If

        Next
        ' Returns False if any of the individual TranData calls returned False.
        Return Result

    End Function
    Protected Overrides Function TransferVoucher() As Boolean
        Dim Sql As String = ""

        ' Each row is one voucher line. The inner join drops voucher headers that have no lines,
        ' and the left join to credtype leaves VchGroup null when the type is missing. The period
        ' is the month of creddate, and the account is the line's subid.
        Sql = "SELECT ''" & AppendColName("Flag")
        Sql &= vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        Sql &= vbCrLf & ",Month(m.creddate)" & AppendColName("IntPeriod")
        Sql &= vbCrLf & ",t.name" & AppendColName("VchGroup")
        Sql &= vbCrLf & ",m.credcode" & AppendColName("GroupNum")
        Sql &= vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")
        Sql &= vbCrLf & ",b.subid" & AppendColName("AcctCode")
        Sql &= vbCrLf & ",b.brief" & AppendColName("Summary")
        Sql &= vbCrLf & ",b.debit" & AppendColName("DebitBal")
        Sql &= vbCrLf & ",b.credit" & AppendColName("CreditBal")
        Sql &= vbCrLf & ",0" & AppendColName("DebitQty")
        Sql &= vbCrLf & ",0" & AppendColName("CreditQty")
        Sql &= vbCrLf & ",m.billmaker" & AppendColName("MakeUser")
        Sql &= vbCrLf & " From credence m inner join creditem b on m.credid = b.credid"
        Sql &= vbCrLf & " left join credtype t on m.credtypeid = t.id"
        ' The range starts at BegPeriod in the book's first year (period 1 in later years) and ends at CurrentRowItem.EndPeriod.
        Dim VchBegPeriod As Integer = 1
        ' STARTYEAR is read again here, and BegPeriod must already hold the start month from
        ' GetYears. For example, start month 4 with EndPeriod 6 selects periods 4 to 6 in the
        ' first year and 1 to 6 in later years.
        If CurrentRowItem.Year = FormatValue(SD_Option("STARTYEAR"), iDataFormat.iInteger, Nothing, -1) Then VchBegPeriod = BegPeriod
        ' BETWEEN includes both bounds, which come from GetBegDate and GetEndDate.
        Sql &= vbCrLf & " where (m.creddate between '" & GetBegDate(CurrentRowItem.Year, VchBegPeriod, 0) & "' and  '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim Sql As String = ""
        Sql = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim Sql As String = ""

        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim Sql As String = ""

        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim Sql As String = ""

        Return CurrentTransfer.TranData(Sql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim Sql As String = ""
        Return CurrentTransfer.TranData(Sql)
    End Function

End Class
