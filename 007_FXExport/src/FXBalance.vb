Imports System.Data
Imports System.Collections.Generic
Imports Core
Imports Core.Enums
Imports Std

''' <summary>
''' The exporter that DataResolve adds by name. It keeps what each transfer step hands it for the
''' row, and when the row's steps are done it replaces what account, FZHS, baseinfo, bal, voucher
''' and InvokeLog in jchl.db hold. jchl.db sits beside this assembly, as it does beside DataInvoke.
''' </summary>
Public Class FXBalance
    Implements ITransferExport

#Region " Variables "

    '数据库文件位置
    Private mFile As String = System.IO.Path.Combine(Extend.FileOperator.GetParentPath(Reflection.Assembly.GetExecutingAssembly().Location), "jchl.db")
    Private mDb As DataProvider
    ''' <summary>
    ''' What each step gave for the current row, by step name (any case).
    ''' </summary>
    Private mSteps As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Errors met while exporting; each becomes one InvokeLog row.
    ''' </summary>
    Private mErrors As New List(Of String)
    Private mAccounts As New Dictionary(Of String, AcctItem)
    ''' <summary>
    ''' Code length of each level, ascending: 4, 6, 8 for the rule 4-2-2.
    ''' </summary>
    Private mLengths As New List(Of Integer)
#End Region

#Region " Types "

    ''' <summary>
    ''' One account with its figures. Balances are kept debit-positive; Dir turns them into the
    ''' account's own direction.
    ''' </summary>
    Private Class AcctItem
        Public Code As String
        Public Name As String
        Public Level As Integer
        Public Cate As String
        Public DC As String
        Public Dir As Integer = 1
        Public IsQty As String
        Public QtyUnit As String
        Public IsAdjust As String
        Public CurUnit As String
        Public ProjTypes(5) As String
        Public Children As New List(Of AcctItem)
        ' Opening at the row's first period and the year's debit and credit before it.
        Public HasBeg As Boolean
        Public Beg As Double
        Public LJJF As Double
        Public LJDF As Double
        ' Debit and credit per period (index 0 unused).
        Public HasMove As Boolean
        Public Debit(13) As Double
        Public Credit(13) As Double
    End Class
#End Region

#Region " ITransferExport "

    ''' <summary>
    ''' The first batch of a step replaces what was kept for it; later batches add their rows.
    ''' </summary>
    Public Sub ExportData(ByVal Row As FinRowItem, ByVal StepName As String, ByVal Data As DataTable, ByVal Append As Boolean) Implements ITransferExport.ExportData
        Dim dt As DataTable = Nothing
        If Not Append OrElse Not mSteps.TryGetValue(StepName, dt) Then
            mSteps(StepName) = Data.Copy()
            Exit Sub
        End If
        For Each col As DataColumn In Data.Columns
            If Not dt.Columns.Contains(col.ColumnName) Then dt.Columns.Add(col.ColumnName, col.DataType)
        Next
        For Each dr As DataRow In Data.Rows
            Dim drNew As DataRow = dt.NewRow()
            For Each col As DataColumn In Data.Columns
                drNew(col.ColumnName) = dr(col)
            Next
            dt.Rows.Add(drNew)
        Next
    End Sub

    ''' <summary>
    ''' Empties the six tables and writes what the steps gave. Every error met on the way is written
    ''' to InvokeLog, which makes the request fail with its text.
    ''' </summary>
    Public Sub ExportCompleted(ByVal Row As FinRowItem) Implements ITransferExport.ExportCompleted
        mErrors.Clear()
        mDb = New DataProvider(DataProvider.DbCate.SQLite)
        mDb.ConnectStringModel = ConnectService.Instance.NewConnectionModel(DataProvider.DbCate.SQLite, mFile, "", "", "", "", "", "", "", "")
        Try
            For Each sTable As String In New String() {"InvokeLog", "account", "FZHS", "baseinfo", "bal", "voucher"}
                Run("delete from " & sTable)
            Next
            LoadAccounts()
            WriteAccounts()
            If mSteps.ContainsKey("TransferBalance") Then WriteBalance(Row)
            If mSteps.ContainsKey("TransferVoucher") Then WriteVoucher(Row)
        Catch ex As Exception
            mErrors.Add(Common.GetException(ex).Message)
        End Try
        For Each sError As String In mErrors
            mDb.CommandText = "insert into InvokeLog (fMessage) values (@p0)"
            mDb.Execute(sError)
        Next
        mSteps.Clear()
        mAccounts.Clear()
        mLengths.Clear()
    End Sub
#End Region

#Region " Accounts "

    ''' <summary>
    ''' Reads TransferAccount's rows into mAccounts, with the code rule and each account's parent.
    ''' </summary>
    Private Sub LoadAccounts()
        mAccounts.Clear()
        mLengths.Clear()
        For Each dr As DataRow In GetStep("TransferAccount").Rows
            Dim item As New AcctItem
            item.Code = GetText(dr, "AcctCode")
            If item.Code = "" OrElse mAccounts.ContainsKey(item.Code) Then Continue For
            item.Name = GetText(dr, "AcctName")
            item.Level = CInt(Common.FormatValue(GetValue(dr, "AcctLevel"), iDataFormat.iInt, 0, -1))
            item.Cate = GetText(dr, "AcctCate")
            item.DC = GetText(dr, "AcctDC")
            ' Direction 1 is debit, -1 credit; some sources give the text 借/贷.
            If item.DC = "贷" OrElse Val(item.DC) < 0 Then item.Dir = -1
            item.IsQty = GetText(dr, "FX_SFSLHS")
            item.QtyUnit = GetText(dr, "FX_SLHSUnit")
            item.IsAdjust = GetText(dr, "FX_SFQMTH")
            item.CurUnit = GetText(dr, "FX_WBBZ")
            For i As Integer = 1 To 6
                item.ProjTypes(i - 1) = GetText(dr, "AcctProjTypeCode" & i)
            Next
            mAccounts.Add(item.Code, item)
            If Not mLengths.Contains(item.Code.Length) Then mLengths.Add(item.Code.Length)
        Next
        mLengths.Sort()
        For Each item As AcctItem In mAccounts.Values
            Dim iCodeLevel As Integer = mLengths.IndexOf(item.Code.Length) + 1
            ' The Excel sources send every account flat at level 1; a code the rule puts deeper
            ' takes the level its length gives.
            If item.Level < 1 OrElse (item.Level = 1 AndAlso iCodeLevel > 1) Then item.Level = iCodeLevel
            If iCodeLevel > 1 Then
                Dim sParent As String = item.Code.Substring(0, mLengths(iCodeLevel - 2))
                If mAccounts.ContainsKey(sParent) Then
                    mAccounts(sParent).Children.Add(item)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The code rule read off the code lengths per level: 4, 6 and 8 give "4-2-2".
    ''' </summary>
    Private Function GetCodeRule() As String
        Dim sRule As String = ""
        For i As Integer = 0 To mLengths.Count - 1
            If i > 0 Then sRule &= "-"
            sRule &= (mLengths(i) - If(i = 0, 0, mLengths(i - 1))).ToString
        Next
        Return sRule
    End Function

    ''' <summary>
    ''' account, FZHS (each auxiliary type with the name TransferProjectType gave) and baseinfo.
    ''' </summary>
    Private Sub WriteAccounts()
        If Not mSteps.ContainsKey("TransferAccount") Then Exit Sub
        Dim dictTypeName As New Dictionary(Of String, String)
        For Each dr As DataRow In GetStep("TransferProjectType").Rows
            Dim sType As String = GetText(dr, "ProjTypeCode")
            If sType <> "" AndAlso Not dictTypeName.ContainsKey(sType) Then dictTypeName.Add(sType, GetText(dr, "ProjTypeName"))
        Next
        Dim lstAcct As New List(Of Object())
        Dim lstZHS As New List(Of Object())
        For Each item As AcctItem In mAccounts.Values
            lstAcct.Add(New Object() {item.Code, item.Name, item.Level, item.Cate, item.DC, item.IsQty, item.QtyUnit, item.IsAdjust, item.CurUnit})
            For Each sType As String In item.ProjTypes
                If sType = "" Then Continue For
                lstZHS.Add(New Object() {item.Code, sType, If(dictTypeName.ContainsKey(sType), dictTypeName(sType), "")})
            Next
        Next
        InsertRows("account", "FAcctID,FAcctName,FAcctLevel,FAcctType,FBalDC,FIsQtyCal,FQtyCalUnit,FIsAdjustRate,FCurUnit", lstAcct)
        InsertRows("FZHS", "FAcctID,FZHSID,FZHSName", lstZHS)
        If mAccounts.Count > 0 Then
            mDb.CommandText = "insert into baseinfo (FAcctIDRule) values (@p0)"
            AddError(mDb.Execute(GetCodeRule()))
        End If
    End Sub
#End Region

#Region " Balance "

    ''' <summary>
    ''' One bal row per account and period of the row's year, limited by Parameter's Year,
    ''' BegPeriod, EndPeriod and CFLKM.
    ''' </summary>
    Private Sub WriteBalance(ByVal Row As FinRowItem)
        LoadBalanceFigures(Row)
        ' Children first, so a parent with no rows of its own sums figures already complete.
        Dim lstOrder As New List(Of AcctItem)(mAccounts.Values)
        lstOrder.Sort(AddressOf CompareLongerFirst)
        For Each item As AcctItem In lstOrder
            If Not item.HasBeg Then
                For Each child As AcctItem In item.Children
                    item.Beg += child.Beg
                    item.LJJF += child.LJJF
                    item.LJDF += child.LJDF
                Next
            End If
            If Not item.HasMove Then
                For Each child As AcctItem In item.Children
                    For p As Integer = 0 To 13
                        item.Debit(p) += child.Debit(p)
                        item.Credit(p) += child.Credit(p)
                    Next
                Next
            End If
        Next

        Dim iYear, iBegPeriod, iEndPeriod As Integer
        Dim lstCFLKM As New List(Of String)
        ReadParameter(iYear, iBegPeriod, iEndPeriod, lstCFLKM)
        If iYear > 0 AndAlso iYear <> Row.Year Then Exit Sub

        Dim lstRows As New List(Of Object())
        Dim iFirst As Integer = Math.Max(Row.BegPeriod, 1)
        Dim iLast As Integer = Math.Min(If(Row.EndPeriod < 1, 12, Row.EndPeriod), 13)
        For Each item As AcctItem In mAccounts.Values
            If lstCFLKM.Count > 0 AndAlso Not StartsWithAny(item.Code, lstCFLKM) Then Continue For
            Dim d As Integer = item.Dir
            Dim dBeg As Double = item.Beg * d
            ' The year opening: the opening at the first period less what the year moved before it.
            Dim dYearBeg As Double = (item.Beg - (item.LJJF - item.LJDF)) * d
            Dim dYearDebit As Double = item.LJJF
            Dim dYearCredit As Double = item.LJDF
            For p As Integer = iFirst To iLast
                Dim dBal As Double = (item.Debit(p) - item.Credit(p)) * d
                Dim dEnd As Double = dBeg + dBal
                dYearDebit += item.Debit(p)
                dYearCredit += item.Credit(p)
                If p >= iBegPeriod AndAlso p <= iEndPeriod Then
                    lstRows.Add(New Object() {Row.Year, p, item.Code, item.Name, item.Level,
                        R2(dBeg), R2(dYearBeg), R2(item.Debit(p)), R2(item.Credit(p)), R2(dYearDebit), R2(dYearCredit),
                        R2((dYearDebit - dYearCredit) * d), R2(dBal), R2(dEnd),
                        R2(Math.Max(dYearBeg * d, 0)), R2(Math.Max(-dYearBeg * d, 0)),
                        R2(Math.Max(dEnd * d, 0)), R2(Math.Max(-dEnd * d, 0))})
                End If
                ' Each period opens where the last one ended.
                dBeg = dEnd
            Next
        Next
        InsertRows("bal", "fYear,fPeriod,fCode,fName,fLevel,fBegBal,fYearBeg,fDebit,fCredit,fYearDebit,fYearCredit,fYearBal,fBal,fEndBal,fYearBegDebitBal,fYearBegCreditBal,fEndDebitBal,fEndCreditBal", lstRows)
    End Sub

    ''' <summary>
    ''' The accounts' own figures: the opening from TransferBalance (the account's own rows, else
    ''' its item rows), and each period's debit and credit from TransferBalanceFull where it gave
    ''' them, else from the voucher lines.
    ''' </summary>
    Private Sub LoadBalanceFigures(ByVal Row As FinRowItem)
        Dim dictItems As New Dictionary(Of String, Double())
        For Each dr As DataRow In GetStep("TransferBalance").Rows
            Dim item As AcctItem = Nothing
            If Not mAccounts.TryGetValue(GetText(dr, "AcctCode"), item) Then Continue For
            Dim dBeg As Double = GetNumber(dr, "BegBal") * item.Dir
            Dim dLJJF As Double = GetNumber(dr, "FX_LJ_JF")
            Dim dLJDF As Double = GetNumber(dr, "FX_LJ_DF")
            Dim bItem As Boolean = GetText(dr, "ProjCode") <> ""
            For i As Integer = 1 To 6
                ' Some SQL plug-ins (AY8xSQL and others) give the item code in AcctProjTypeCode instead.
                bItem = bItem OrElse GetText(dr, "ProjCode" & i) <> "" OrElse GetText(dr, "AcctProjTypeCode" & i) <> ""
            Next
            If bItem Then
                If Not dictItems.ContainsKey(item.Code) Then dictItems.Add(item.Code, New Double() {0, 0, 0})
                dictItems(item.Code)(0) += dBeg
                dictItems(item.Code)(1) += dLJJF
                dictItems(item.Code)(2) += dLJDF
            Else
                item.HasBeg = True
                item.Beg += dBeg
                item.LJJF += dLJJF
                item.LJDF += dLJDF
            End If
        Next
        ' Item rows add up only for an account that has no row of its own.
        For Each sCode As String In dictItems.Keys
            Dim item As AcctItem = mAccounts(sCode)
            If item.HasBeg Then Continue For
            item.HasBeg = True
            item.Beg = dictItems(sCode)(0)
            item.LJJF = dictItems(sCode)(1)
            item.LJDF = dictItems(sCode)(2)
        Next

        Dim lstFull As New List(Of String)
        For Each dr As DataRow In GetStep("TransferBalanceFull").Rows
            Dim item As AcctItem = Nothing
            Dim p As Integer = CInt(Common.FormatValue(GetValue(dr, "IntPeriod"), iDataFormat.iInt, 0, -1))
            If Not mAccounts.TryGetValue(GetText(dr, "Code"), item) OrElse p < 1 OrElse p > 13 Then Continue For
            item.HasMove = True
            item.Debit(p) += GetNumber(dr, "DebitBal")
            item.Credit(p) += GetNumber(dr, "CreditBal")
            If Not lstFull.Contains(item.Code & "/" & p) Then lstFull.Add(item.Code & "/" & p)
        Next
        For Each dr As DataRow In GetStep("TransferVoucher").Rows
            Dim item As AcctItem = Nothing
            Dim p As Integer = CInt(Common.FormatValue(GetValue(dr, "IntPeriod"), iDataFormat.iInt, 0, -1))
            If Not mAccounts.TryGetValue(GetText(dr, "AcctCode"), item) OrElse p < 1 OrElse p > 13 Then Continue For
            If lstFull.Contains(item.Code & "/" & p) Then Continue For
            item.HasMove = True
            item.Debit(p) += GetNumber(dr, "DebitBal")
            item.Credit(p) += GetNumber(dr, "CreditBal")
        Next
    End Sub

    ''' <summary>
    ''' Parameter's filters: a missing Year means any year, missing periods mean 1 to 12.
    ''' </summary>
    Private Sub ReadParameter(ByRef iYear As Integer, ByRef iBegPeriod As Integer, ByRef iEndPeriod As Integer, ByVal lstCFLKM As List(Of String))
        iBegPeriod = 1
        iEndPeriod = 12
        mDb.CommandText = "select fKey, fValue from Parameter"
        Dim dt As DataTable = mDb.GetDataTable()
        If Common.CheckEmpty(dt) Then Exit Sub
        For Each dr As DataRow In dt.Rows
            Dim sValue As String = GetText(dr, "fValue")
            Select Case GetText(dr, "fKey").ToLower
                Case "year"
                    iYear = CInt(Val(sValue))
                Case "begperiod"
                    If Val(sValue) >= 1 Then iBegPeriod = CInt(Val(sValue))
                Case "endperiod"
                    If Val(sValue) >= 1 Then iEndPeriod = CInt(Val(sValue))
                Case "cflkm"
                    For Each s As String In sValue.Split(","c)
                        If s.Trim <> "" Then lstCFLKM.Add(s.Trim)
                    Next
            End Select
        Next
    End Sub

    ''' <summary>
    ''' WriteBalance's order: the longer code first.
    ''' </summary>
    Private Function CompareLongerFirst(ByVal a As AcctItem, ByVal b As AcctItem) As Integer
        Return b.Code.Length.CompareTo(a.Code.Length)
    End Function

    ''' <summary>
    ''' Whether the code starts with one of the CFLKM codes.
    ''' </summary>
    Private Function StartsWithAny(ByVal sCode As String, ByVal lstCFLKM As List(Of String)) As Boolean
        For Each s As String In lstCFLKM
            If sCode.StartsWith(s) Then Return True
        Next
        Return False
    End Function
#End Region

#Region " Voucher "

    ''' <summary>
    ''' One voucher row per line, numbered within its voucher, with the account's name and the
    ''' names of the items TransferProject gave.
    ''' </summary>
    Private Sub WriteVoucher(ByVal Row As FinRowItem)
        Dim dictProj As New Dictionary(Of String, String)
        For Each dr As DataRow In GetStep("TransferProject").Rows
            Dim sKey As String = GetText(dr, "ProjTypeCode") & "/" & GetText(dr, "ProjCode")
            If Not dictProj.ContainsKey(sKey) Then dictProj.Add(sKey, GetText(dr, "ProjName"))
            ' Also by code alone, for a line whose account names no type for that slot.
            If Not dictProj.ContainsKey("/" & GetText(dr, "ProjCode")) Then dictProj.Add("/" & GetText(dr, "ProjCode"), GetText(dr, "ProjName"))
        Next
        Dim dictLine As New Dictionary(Of String, Integer)
        Dim lstRows As New List(Of Object())
        For Each dr As DataRow In GetStep("TransferVoucher").Rows
            Dim sAcct As String = GetText(dr, "AcctCode")
            Dim item As AcctItem = Nothing
            mAccounts.TryGetValue(sAcct, item)
            Dim iPeriod As Integer = CInt(Common.FormatValue(GetValue(dr, "IntPeriod"), iDataFormat.iInt, 0, -1))
            Dim sKey As String = iPeriod & "/" & GetText(dr, "VchGroup") & "/" & GetText(dr, "GroupNum")
            If dictLine.ContainsKey(sKey) Then dictLine(sKey) += 1 Else dictLine.Add(sKey, 1)
            Dim dDebit As Double = GetNumber(dr, "DebitBal")
            Dim dCredit As Double = GetNumber(dr, "CreditBal")
            ' The foreign amount goes to the side that carries the line.
            Dim bCredit As Boolean = dDebit = 0 AndAlso dCredit <> 0
            Dim dForeign As Double = GetNumber(dr, "FX_Amount_s")
            Dim lstValues As New List(Of Object) From {
                GetText(dr, "MakeDate"), Row.Year, iPeriod, GetText(dr, "VchGroup"), GetText(dr, "GroupNum"),
                CInt(Common.FormatValue(GetValue(dr, "AttachmentCount"), iDataFormat.iInt, 0, -1)), GetText(dr, "MakeUser"),
                dictLine(sKey).ToString, GetText(dr, "Summary"), sAcct, If(item Is Nothing, "", item.Name),
                GetNumber(dr, "FX_Rate"), GetText(dr, "FX_UnitID"), GetNumber(dr, "FX_Price"),
                GetNumber(dr, "DebitQty"), If(bCredit, 0, dForeign), dDebit,
                GetNumber(dr, "CreditQty"), If(bCredit, dForeign, 0), dCredit,
                CInt(Common.FormatValue(GetValue(dr, "Flag"), iDataFormat.iInt, 0, -1))} ' Flogic: the line's Flag
            For i As Integer = 1 To 6
                Dim sProj As String = GetText(dr, "ProjCode" & i)
                Dim sType As String = If(item Is Nothing, "", item.ProjTypes(i - 1))
                Dim sName As String = ""
                If sProj <> "" AndAlso Not dictProj.TryGetValue(sType & "/" & sProj, sName) Then dictProj.TryGetValue("/" & sProj, sName)
                lstValues.Add(sProj)
                lstValues.Add(If(sName, ""))
            Next
            lstRows.Add(lstValues.ToArray)
        Next
        InsertRows("voucher", "FVchDate,FYear,FperdNumber,FVchtypeName,FVchNO,FAttachMents,FBillerName,FVchRowId,FVchInfo,FAcctID,FAcctName," &
                   "FRate,FUnitID,FPrice,FDQty,FDAmount_s,FDAmount_n,FCQty,FCAmount_s,FCAmount_n,Flogic," &
                   "FZHSNO1,FZHSName1,FZHSNO2,FZHSName2,FZHSNO3,FZHSName3,FZHSNO4,FZHSName4,FZHSNO5,FZHSName5,FZHSNO6,FZHSName6", lstRows)
    End Sub
#End Region

#Region " Helpers "

    ''' <summary>
    ''' The rows a step gave, or an empty table when it did not run.
    ''' </summary>
    Private Function GetStep(ByVal sStep As String) As DataTable
        Dim dt As DataTable = Nothing
        If mSteps.TryGetValue(sStep, dt) Then Return dt
        Return New DataTable
    End Function

    ''' <summary>
    ''' A cell by its column alias, in any case; DBNull when the step has no such column.
    ''' </summary>
    Private Function GetValue(ByVal dr As DataRow, ByVal sName As String) As Object
        If Not dr.Table.Columns.Contains(sName) Then Return DBNull.Value
        Return dr(sName)
    End Function

    Private Function GetText(ByVal dr As DataRow, ByVal sName As String) As String
        Return CStr(Common.FormatValue(GetValue(dr, sName), iDataFormat.iString, Nothing, -1)).Trim
    End Function

    Private Function GetNumber(ByVal dr As DataRow, ByVal sName As String) As Double
        Return CDbl(Common.FormatValue(GetValue(dr, sName), iDataFormat.iDouble, 0, -1))
    End Function

    Private Function R2(ByVal d As Double) As Double
        Return Math.Round(d, 2)
    End Function

    Private Sub Run(ByVal sSql As String, ByVal ParamArray Values() As Object)
        mDb.CommandText = sSql
        AddError(mDb.Execute(Values))
    End Sub

    Private Sub AddError(ByVal sError As String)
        If sError <> "" Then mErrors.Add(sError)
    End Sub

    ''' <summary>
    ''' Inserts the rows several to a statement, each value a parameter @p0, @p1, ...
    ''' </summary>
    Private Sub InsertRows(ByVal sTable As String, ByVal sColumns As String, ByVal lstRows As List(Of Object()))
        If lstRows.Count = 0 Then Exit Sub
        Dim iColumns As Integer = lstRows(0).Length
        ' SQLite takes at most 999 parameters in one statement.
        Dim iBatch As Integer = Math.Max(1, 900 \ iColumns)
        For i As Integer = 0 To lstRows.Count - 1 Step iBatch
            Dim sb As New System.Text.StringBuilder("insert into " & sTable & " (" & sColumns & ") values ")
            Dim lstValues As New List(Of Object)
            For j As Integer = i To Math.Min(i + iBatch, lstRows.Count) - 1
                sb.Append(If(j > i, ",(", "("))
                For k As Integer = 0 To iColumns - 1
                    sb.Append(If(k > 0, ",@p", "@p") & lstValues.Count)
                    lstValues.Add(lstRows(j)(k))
                Next
                sb.Append(")")
            Next
            Run(sb.ToString, lstValues.ToArray)
        Next
    End Sub
#End Region

End Class
