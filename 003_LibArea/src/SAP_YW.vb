' Reads general-ledger data from an MSSQL source, with journal headers in OJDT, journal lines in
' JDT1, accounts in OACT, customers in OCRD and users in OUSR, and hands each category to
' CurrentTransfer.TranData as a SELECT whose columns are renamed by AppendColName. GetAccounts
' lists the source databases and gives each one its own provider in ItemConn, which GetYears,
' GetPeriods and every transfer method then run their SQL through via CurrentRowItem.
' TransferDefine must run before the account, balance and voucher transfers: it builds a temporary
' account table and the period date range, which those transfers read back through the shared
' fields sTempAcct, sBegDate and sEndDate. The stock, wage and fixed-asset categories pass an
' empty query.
Imports Std
Imports Core
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Core.Enums
Imports Core.Common
Imports System.Collections.Generic

Public Class SAP_YW
    Inherits LibFinCollect
    ''' <summary>
    ''' Shallowest OACT level kept. Accounts at this level become roots with an empty parent, and
    ''' deeper levels are renumbered so that this level becomes 1.
    ''' </summary>
    Private Const m_BegLevel As Integer = 2
    ''' <summary>
    ''' Name of the temporary account table. It is set by TransferDefine and read by
    ''' TransferAccount, TransferBalance and TransferVoucher, so those transfers only work after
    ''' TransferDefine has run on the same connection.
    ''' </summary>
    Dim sTempAcct As String
    ''' <summary>
    ''' Separator placed between ancestor codes in fFullCode. The balance query matches descendants
    ''' with a LIKE pattern built from it.
    ''' </summary>
    Private Const m_SplitKey As String = "-"
    ''' <summary>
    ''' Inclusive start and end dates of the selected periods. They are held as strings and pasted
    ''' into convert(datetime,...) calls in the SQL.
    ''' </summary>
    Dim sBegDate As String
    Dim sEndDate As String
    ''' <summary>
    ''' Fixes the source database type as MSSQL and registers the checks. Each check pairs a number
    ''' with a table name, and one number can cover several tables, as 106 does for OJDT, JDT1, OACT
    ''' and OUSR.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSSQL
        'For Check
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "OACT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "JDT1"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "OACT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "ACCHART"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "VOUCHER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "OCRD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "OCRD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "OJDT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "JDT1"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "OACT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "OUSR"))
    End Sub
    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean

        Return False


    End Function
    Protected Overrides Function InstallResults() As List(Of SearchParameter)

    End Function
    ''' <summary>
    ''' Builds one FinRowItem per source database, taking the code and connection target from column
    ''' 0 and the name from column 1. It returns Nothing, not an empty list, when the lookup
    ''' database is missing or no rows come back.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim oList As List(Of FinRowItem) = Nothing
        Dim oTarget As List(Of FinRowItem) = New List(Of FinRowItem)
        Dim oTempRowItem As FinRowItem
        Dim oTempProvider As DataProvider
        Dim sSql As String
        Dim i, iTo As Int32
        Dim bIssue As Boolean
        Dim dt As DataTable
        ' In group mode the company list comes from SRGC in the Sbo-Common database, and the whole
        ' method exits early if that database does not exist. Otherwise the list comes from
        ' SQLOperator.GetDataBases with the CINF argument.
        If AccountLoadCate = StdEnum.LoadCate.GetFromGroup Then
            bIssue = Not SQLOperator.CheckDataBase(CurrentMainConfig.MainConn, "Sbo-Common", "")
            If bIssue = True Then
                Exit Function
            End If
            oTempProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OutSide, "Sbo-Common")
            sSql = "SELECT dbName"
            sSql += vbCrLf & ",cmpName"
            sSql += vbCrLf & ",dbUser"
            sSql += vbCrLf & " FROM SRGC "
            sSql += vbCrLf & " ORDER BY 1"
            oTempProvider.CommandText = sSql
            dt = oTempProvider.GetDataTable()
        Else
            dt = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "CINF")
        End If
        bIssue = Common.CheckEmpty(dt)
        If bIssue = True Then
            Exit Function
        End If
        For i = 0 To dt.Rows.Count - 1
            ' Each row gets its own provider, opened on the database named in column 0, so every
            ' later query for this item runs against that company's database.
            oTempProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OutSide, dt.Rows(i).Item(0))
            oTempRowItem = New FinRowItem
            oTempRowItem.Code = FormatValue(dt.Rows(i).Item(0), iDataFormat.iString, Nothing, -1)
            oTempRowItem.Name = FormatValue(dt.Rows(i).Item(1), iDataFormat.iString, Nothing, -1)
            oTempRowItem.ItemConn = oTempProvider
            oTarget.Add(oTempRowItem)
        Next
        oList = oTarget
        Return oList
    End Function
    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function


    ''' <summary>
    ''' Reads the earliest and latest posting year from OJDT and passes both to CreateList with a
    ''' step of 1. The method returns Nothing when the query yields no table or rows.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim oList As List(Of Integer) = Nothing
        Dim dt As DataTable
        Dim sSql As String = "select  min(year(RefDate)),max(year(RefDate)) "
        sSql &= vbCrLf & " from OJDT "
        sSql &= vbCrLf & " Order by 1"
        CurrentRowItem.ItemConn.CommandText = sSql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(dt) Then
            Exit Function
        End If
        oList = CreateList(dt.Rows(0).Item(0), dt.Rows(0).Item(1), 1)
        Return oList

    End Function

    ''' <summary>
    ''' The months are distinct and sorted, so the first and last rows hold the lowest and highest
    ''' month posted in CurrentRowItem.Year. Only those two bounds go to CreateList.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim oList As List(Of Integer) = Nothing
        Dim dt As DataTable
        Dim sSql As String = "select distinct month(RefDate) "
        sSql &= vbCrLf & " from OJDT "
        sSql &= vbCrLf & " where year(RefDate)=" & CurrentRowItem.Year
        sSql &= vbCrLf & " Order by 1"
        CurrentRowItem.ItemConn.CommandText = sSql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(dt) Then
            Exit Function
        End If
        oList = CreateList(dt.Rows(0).Item(0), dt.Rows(dt.Rows.Count - 1).Item(0), 1)
        Return oList

    End Function
    ''' <summary>
    ''' Creates the temporary account table before anything else, then derives the date range. For
    ''' example, Year 2023 with periods 3 to 5 gives a start of 2023-03-01 and an end of the day
    ''' before 2023-06-01, which is 2023-05-31.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        sTempAcct = CreateAcctTable()
        ' The Date from CDate is turned into a String when it is assigned, so the text follows the
        ' current culture's date format.
        sBegDate = CDate("" & CurrentRowItem.Year & "-" & CurrentRowItem.BegPeriod & "-01")
        ' Period 12 needs its own branch because building "Year-13-01" would fail. The end date is
        ' instead the day before 1 January of the next year.
        If CurrentRowItem.EndPeriod = 12 Then
            sEndDate = DateAdd(DateInterval.Day, -1, CDate("" & CurrentRowItem.Year + 1 & "-01-01"))
        Else
            sEndDate = DateAdd(DateInterval.Day, -1, CDate("" & CurrentRowItem.Year & "-" & CurrentRowItem.EndPeriod + 1 & "-01"))
        End If
        Return CurrentTransfer.TranData(GetDefineData)
    End Function
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bRes As Boolean = False
        bRes = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Standard, 0))
        Return bRes
    End Function
    ''' <summary>
    ''' Turns every OCRD row into a single-level detail project of type 'C' with no parent, using
    ''' CardCode as the code and CardName as the name.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT 'C'" & AppendColName("ProjTypeCode")
        sSql &= vbCrLf & ",CardCode" & AppendColName("ProjCode")
        sSql &= vbCrLf & ",CardName" & AppendColName("ProjName")
        sSql &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sSql &= vbCrLf & ",1" & AppendColName("ProjLevel")
        sSql &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sSql &= vbCrLf & " FROM OCRD"
        sSql &= vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""
        ' DISTINCT on a constant makes this a single type 'C' row when OCRD has any rows, and no
        ' row when OCRD is empty.
        sSql = "SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        sSql &= vbCrLf & ",'往来单位'" & AppendColName("ProjTypeName")
        sSql &= vbCrLf & " FROM OCRD"
        sSql &= vbCrLf & " ORDER BY 1"
        Return CurrentTransfer.TranData(sSql)
    End Function
    ''' <summary>
    ''' Copies OACT accounts at level m_BegLevel and deeper into a new table keyed by account code.
    ''' It then fills fFullCode with the chain of ancestor codes and returns the table name.
    ''' </summary>
    Private Function CreateAcctTable() As String
        Dim iPreLevel, iNowLevel As Int64
        Dim iNum As Int64
        Dim sSql As String = ""
        ' The name carries a timestamp to the second, so two calls within the same second produce
        ' the same name and the second CREATE TABLE collides with the first.
        sTempAcct = "_TMP_" & Format(Now, "yyyyMMddHHmmss") & "_TAX_"
        sSql = "Create Table " & sTempAcct
        sSql &= vbCrLf & "(fAcctCode nvarchar(255)"
        sSql &= vbCrLf & ",fFullCode nvarchar(255)"
        sSql &= vbCrLf & ",fAcctName nvarchar(255)"
        sSql &= vbCrLf & ",fParent   nvarchar(255)"
        sSql &= vbCrLf & ",fLevel    int"
        sSql &= vbCrLf & ",fDC       int"
        sSql &= vbCrLf & ",fCate     tinyint"
        sSql &= vbCrLf & ",fIsCust   tinyint"
        sSql &= vbCrLf & ",fIsDetail tinyint"
        sSql &= vbCrLf & ",CONSTRAINT PK_" & sTempAcct & " PRIMARY KEY (fAcctCode)"
        sSql &= vbCrLf & ")"
        CurrentRowItem.ItemConn.CommandText = sSql
        CurrentRowItem.ItemConn.Execute()

        sSql = "Insert Into " & sTempAcct
        sSql &= vbCrLf & " Select a.AcctCode"
        sSql &= vbCrLf & ",a.AcctCode"
        sSql &= vbCrLf & ",a.AcctName"
        ' Level-2 accounts get an empty parent so they act as roots. Their own FatherNum points at
        ' a level that is not copied.
        sSql &= vbCrLf & ",(case a.Levels when " & m_BegLevel & " then '' else a.FatherNum end)"
        sSql &= vbCrLf & ",a.Levels"
        ' Maps GroupMask to a sign used in the balance sums: 1 and 4 give +1, every other value
        ' gives -1. The raw mask is also kept in fCate.
        sSql &= vbCrLf & ",(case a.GroupMask when 1 then 1 when 4 then 1 else -1 end)"
        sSql &= vbCrLf & ",a.GroupMask"
        ' fIsCust is set to 1 for every copied account. Every test on fIsCust = 1 later in this
        ' class is therefore true for all rows.
        sSql &= vbCrLf & ",1"
        ' Only accounts whose Postable is 'N' are marked as non-detail.
        sSql &= vbCrLf & ",(case a.Postable when N'N' then 0 else 1 end)"
        sSql &= vbCrLf & " From OACT a"
        sSql &= vbCrLf & " Where a.Levels >= " & m_BegLevel
        CurrentRowItem.ItemConn.CommandText = sSql
        CurrentRowItem.ItemConn.Execute()
        iNowLevel = m_BegLevel
        ' Works one level at a time starting at m_BegLevel + 1, so a parent's fFullCode is already
        ' extended before its children read it. For example, a level-3 account C under P becomes
        ' "P-C", and a level-4 child D then becomes "P-C-D". The loop continues while the count
        ' from GetRowCount is non-zero.
        Do
            iNowLevel = iNowLevel + 1
            sSql = "Update " & sTempAcct & " Set "
            sSql &= vbCrLf & " fFullCode = p.fFullCode + '" & m_SplitKey & "' + " & sTempAcct & ".fAcctCode"
            sSql &= vbCrLf & " From " & sTempAcct
            sSql &= vbCrLf & " Inner Join " & sTempAcct & " p On " & sTempAcct & ".fParent = p.fAcctCode"
            sSql &= vbCrLf & " Where " & sTempAcct & ".fLevel = " & iNowLevel
            CurrentRowItem.ItemConn.CommandText = sSql

            iNum = CurrentRowItem.ItemConn.GetRowCount
        Loop Until iNum = 0

        Return sTempAcct
    End Function

    ''' <summary>
    ''' Lists the temporary accounts with every account tied to project type 'C'. AcctLevel is
    ''' renumbered from m_BegLevel, so OACT level 2 becomes 1 and level 3 becomes 2.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean

        Dim sSql As String = ""
        sSql = "SELECT a.fAcctCode" & AppendColName("AcctCode")
        sSql &= vbCrLf & ",a.fAcctName" & AppendColName("AcctName")
        sSql &= vbCrLf & ",a.fCate" & AppendColName("AcctCate")
        sSql &= vbCrLf & ",a.fDC" & AppendColName("AcctDC")
        sSql &= vbCrLf & ",1" & AppendColName("AcctProjCount")
        sSql &= vbCrLf & ",case when a.fIsCust =1 then 'C' else NULL end" & AppendColName("AcctProjTypeCode1")

        sSql &= vbCrLf & ",a.fParent" & AppendColName("AcctParent")
        sSql &= vbCrLf & ",a.fLevel + 1 - " & m_BegLevel & AppendColName("AcctLevel")
        sSql &= vbCrLf & ",a.fIsDetail" & AppendColName("AcctIsDetail")
        sSql &= vbCrLf & " FROM " & sTempAcct & " a"
        sSql &= vbCrLf & " order by 1"
        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Opening balance as of sBegDate, taken as debit minus credit times fDC. For example, debit
    ''' 100 and credit 30 on an account with fDC -1 give -70. Three sets are stacked: amounts rolled
    ''' up to ancestors, each account's own amount, and per-customer amounts keyed by ShortName.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSql As String = ""
        Dim i As Int32
        sSql = "select p.fAcctCode" & AppendColName("AcctCode")
        sSql &= vbCrLf & ",'' fCustCode" & AppendColName("ProjCode1")
        sSql &= vbCrLf & ",SUM((isnull(v.Debit,0) - isnull(v.Credit,0)) * a.fDC) fAmt" & AppendColName("BegBal")
        sSql &= vbCrLf & ",0 fQty" & AppendColName("BegQty")
        sSql &= vbCrLf & " FROM JDT1 v, " & sTempAcct & " a, " & sTempAcct & " p"
        sSql &= vbCrLf & " Where a.fAcctCode = v.Account"
        sSql &= vbCrLf & " And v.RefDate < convert(datetime,'" & sBegDate & "')"
        ' Pairs every account with each strict ancestor p whose fFullCode followed by the
        ' separator is a prefix of the account's fFullCode. For example, "P-C" matches "P-%", so
        ' C's postings add to P's total. An account never matches itself, which is why the second
        ' branch adds the account's own postings.
        sSql &= vbCrLf & " and a.fFullCode Like p.fFullCode + '" & m_SplitKey & "%'"
        sSql &= vbCrLf & " Group By p.fFullCode,p.fAcctCode"

        sSql &= vbCrLf & " Union All"
        sSql &= vbCrLf & " SELECT a.fAcctCode"
        sSql &= vbCrLf & ",''"
        sSql &= vbCrLf & ",SUM((isnull(p.Debit,0) - isnull(p.Credit,0)) * a.fDC)"
        sSql &= vbCrLf & " ,0 "
        sSql &= vbCrLf & " FROM JDT1 p"
        sSql &= vbCrLf & " Inner Join " & sTempAcct & " a on a.fAcctCode = p.Account"
        sSql &= vbCrLf & " Where p.RefDate < convert(datetime,'" & sBegDate & "')"
        sSql &= vbCrLf & " GROUP BY a.fFullCode,a.fAcctCode"


        sSql &= vbCrLf & " Union All"
        sSql &= vbCrLf & " Select a.fAcctCode"
        sSql &= vbCrLf & ",p.ShortName "
        sSql &= vbCrLf & ",SUM((isnull(p.Debit,0) - isnull(p.Credit,0)) * a.fDC)"
        sSql &= vbCrLf & " ,0 "
        sSql &= vbCrLf & " FROM JDT1 p"
        sSql &= vbCrLf & " Inner Join " & sTempAcct & " a on a.fAcctCode = p.Account"
        sSql &= vbCrLf & " Where p.RefDate < convert(datetime,'" & sBegDate & "')"
        ' Because fIsCust is 1 on every row, this branch gives a per-ShortName split for every
        ' account, alongside the unsplit total from the branch above it.
        sSql &= vbCrLf & " And a.fIsCust=1"
        sSql &= vbCrLf & " GROUP BY a.fFullCode,a.fAcctCode,p.ShortName"

        sSql &= vbCrLf & " order by 1"
        ' Runs exactly once and appends ",2" to the ORDER BY, so the rows are sorted by account
        ' code and then by customer code.
        For i = 1 To 1
            sSql &= vbCrLf & "," & i + 1
        Next
        Return CurrentTransfer.TranData(sSql)

    End Function
    ''' <summary>
    ''' Builds one query per period from ACCHART and VOUCHER, but only when a table named ACCHART
    ''' exists. Otherwise each pass hands TranData an empty string. The second argument to TranData
    ''' is False only for the first period.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean

        Dim sSql As String = ""

        Dim dt As DataTable
        Dim i As Integer

        sSql = "SELECT name "
        sSql &= vbCrLf & " from sysobjects "
        sSql &= vbCrLf & " where name = 'ACCHART'"
        sSql &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSql = " Select km" & AppendColName("Code")
            sSql &= vbCrLf & ",qj" & AppendColName("IntPeriod")
            sSql &= vbCrLf & ", sum(fAmt) " & AppendColName("BegBal")
            sSql &= vbCrLf & ", sum(fQty) " & AppendColName("BegQty")
            sSql &= vbCrLf & ", sum(jffs) " & AppendColName("DebitBal")
            sSql &= vbCrLf & ", sum(dffs) " & AppendColName("CreditBal")
            sSql &= vbCrLf & ", sum(jfsl) " & AppendColName("DebitQty")
            sSql &= vbCrLf & ", sum(dfsl) " & AppendColName("CreditQty")
            sSql &= vbCrLf & " from ("
            sSql &= vbCrLf & " select a.ACC_ACCODE km"
            sSql &= vbCrLf & "," & i & " qj"
            ' Opening amount is the ACC_BEGBAL of rows with tag '0' plus signed voucher amounts
            ' whose account code starts with this code. The quantity comes from the joined row of
            ' the same code that has ACC_FCID 0, ACC_QUID 1 and tag '1'. VOU_CRDR '1' counts as +1
            ' and any other value as -1.
            sSql &= vbCrLf & ",a.ACC_BEGBAL + sum(IsNull(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
            sSql &= vbCrLf & ",q.ACC_BEGBAL + sum(IsNull(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
            sSql &= vbCrLf & ",0 jffs"
            sSql &= vbCrLf & ",0 dffs"
            sSql &= vbCrLf & ",0 jfsl"
            sSql &= vbCrLf & ",0 dfsl"
            sSql &= vbCrLf & " FROM ACCHART a"
            sSql &= vbCrLf & " Left Join ACCHART q "
            sSql &= vbCrLf & " on a.ACC_ACCODE=q.ACC_ACCODE"
            sSql &= vbCrLf & " and q.ACC_FCID=0"
            sSql &= vbCrLf & " and q.ACC_QUID=1"
            sSql &= vbCrLf & " and q.ACC_INHERITTAG = '1'"
            sSql &= vbCrLf & " Left Join ("
            sSql &= vbCrLf & " select VOU_ACCODE"
            sSql &= vbCrLf & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
            sSql &= vbCrLf & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
            sSql &= vbCrLf & " from VOUCHER"
            sSql &= vbCrLf & " where VOU_VOUCHDATE < " & " convert(datetime,'" & CurrentRowItem.BegPeriod & "')"
            sSql &= vbCrLf & " and VOU_CANCELED<>'1'"
            sSql &= vbCrLf & " Group by VOU_ACCODE"
            sSql &= vbCrLf & " ) v "
            ' The prefix match sums the vouchers of all sub-accounts into each ACCHART code.
            ' Cancelled vouchers are left out in both branches.
            sSql &= vbCrLf & " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
            sSql &= vbCrLf & " where a.ACC_INHERITTAG = '0'"
            sSql &= vbCrLf & " Group by a.ACC_ACCODE,a.ACC_BEGBAL,q.ACC_BEGBAL"
            sSql &= vbCrLf & " Union all"
            sSql &= vbCrLf & " select a.ACC_ACCODE km"
            sSql &= vbCrLf & "," & i & " qj"
            sSql &= vbCrLf & ",0 fAmt"
            sSql &= vbCrLf & ",0 fQty"
            ' The second branch carries only the debit and credit movement, split by VOU_CRDR. The
            ' outer query adds it to the opening row for the same code and period.
            sSql &= vbCrLf & ",SUM(fJFAmt) jffs"
            sSql &= vbCrLf & ",SUM(fDFAmt) dffs"
            sSql &= vbCrLf & ",SUM(fJFQty) jfsl"
            sSql &= vbCrLf & ",SUM(fDFQty) dfsl"
            sSql &= vbCrLf & " FROM ACCHART a"
            sSql &= vbCrLf & " Left Join ACCHART q "
            sSql &= vbCrLf & " on a.ACC_ACCODE=q.ACC_ACCODE"
            sSql &= vbCrLf & " and q.ACC_FCID=0"
            sSql &= vbCrLf & " and q.ACC_QUID=1"
            sSql &= vbCrLf & " and q.ACC_INHERITTAG = '1'"
            sSql &= vbCrLf & " Left Join ("
            sSql &= vbCrLf & " select VOU_ACCODE"
            sSql &= vbCrLf & ",SUM((case when VOU_CRDR = '1' then IsNull(VOU_AMT,0) else 0 end)) fJFAmt"
            sSql &= vbCrLf & ",SUM((case when VOU_CRDR = '1' then 0 else IsNull(VOU_AMT,0) end)) fDFAmt"
            sSql &= vbCrLf & ",SUM((case when VOU_CRDR = '1' then IsNull(VOU_QUANTITY,0) else 0 end)) fJFQty"
            sSql &= vbCrLf & ",SUM((case when VOU_CRDR = '1' then 0 else IsNull(VOU_QUANTITY,0) end)) fDFQty"
            sSql &= vbCrLf & " from VOUCHER"
            sSql &= vbCrLf & " where VOU_VOUCHDATE between " & " convert(datetime,'" & CurrentRowItem.BegPeriod & "') and convert(datetime,'" & CurrentRowItem.EndPeriod & "')"
            sSql &= vbCrLf & " and VOU_CANCELED<>'1'"
            sSql &= vbCrLf & " Group by VOU_ACCODE"
            sSql &= vbCrLf & " ) v "
            sSql &= vbCrLf & " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
            sSql &= vbCrLf & " where a.ACC_INHERITTAG = '0'"
            sSql &= vbCrLf & " Group by a.ACC_ACCODE"
            sSql &= vbCrLf & " ) aa"
            sSql &= vbCrLf & " group by km,qj"
            sSql &= vbCrLf & " order by 1,2"

            If Not IsNothing(dt) AndAlso dt.Rows.Count <> 0 Then
            Else
                sSql = ""
            End If
            If Not CurrentTransfer.TranData(sSql, i <> CurrentRowItem.BegPeriod) Then Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns one row per JDT1 line posted between sBegDate and sEndDate, keyed by TransID for
    ''' both Flag and GroupNum, with the month of RefDate as the period. The left joins keep lines
    ''' whose account is not in the temporary table, and those lines get a null account code. They
    ''' also keep entries whose user is not found in OUSR.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim bIssue As Boolean = False
        Dim sSql As String = ""
        sSql = "SELECT m.TransID" & AppendColName("Flag")
        sSql &= vbCrLf & ",m.RefDate" & AppendColName("MakeDate")
        sSql &= vbCrLf & ",month(m.RefDate)" & AppendColName("IntPeriod")
        sSql &= vbCrLf & ",m.TransType" & AppendColName("VchGroup")
        sSql &= vbCrLf & ",m.TransID" & AppendColName("GroupNum")
        sSql &= vbCrLf & ",0" & AppendColName("AttachmentCount")
        sSql &= vbCrLf & ",a.fAcctCode" & AppendColName("AcctCode")
        ' ShortName is passed as the customer code whenever fIsCust is 1, which is the case for
        ' every account in the temporary table.
        sSql &= vbCrLf & ",(case a.fIsCust when 1 then p.ShortName else '' end)" & AppendColName("ProjCode1")

        sSql &= vbCrLf & ",p.LineMemo" & AppendColName("Summary")
        sSql &= vbCrLf & ",p.Debit" & AppendColName("DebitBal")
        sSql &= vbCrLf & ",p.Credit" & AppendColName("CreditBal")

        sSql &= vbCrLf & ",0" & AppendColName("DebitQty")
        sSql &= vbCrLf & ",0" & AppendColName("CreditQty")

        sSql &= vbCrLf & ",u.U_NAME" & AppendColName("MakeUser")

        sSql &= vbCrLf & " From OJDT m"
        sSql &= vbCrLf & " inner join JDT1 p on p.TransId = m.TransId"
        sSql &= vbCrLf & " Left Join " & sTempAcct & " a on a.fAcctCode = p.Account"
        sSql &= vbCrLf & " Left Join OUSR u on u.INTERNAL_K = m.UserSign"
        sSql &= vbCrLf & " Where m.RefDate Between convert(datetime,'" & sBegDate & "') And convert(datetime,'" & sEndDate & "')"
        ' Sorting by TransID and then Line_ID keeps the lines of one journal entry together and in
        ' their original order.
        sSql &= vbCrLf & " Order by m.FinncPriod, m.RefDate, m.TransID,p.Line_ID"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Passes an empty query to TranData, as do the other stock, wage and fixed-asset transfers
    ''' that follow.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim bIssue As Boolean = False
        Dim sSql As String = ""


        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICType() As Boolean

        Dim sSql As String = ""

        sSql = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sSql As String = ""


        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function
End Class
