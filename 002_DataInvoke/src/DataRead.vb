' Reads accounting data from a SQLite file named jchl.db beside the executing assembly and maps
' the rows into typed result objects: invocation log text, accounts with their auxiliary items and
' coding rule, balance tables and vouchers. It also writes the year, period range and CFLKM values
' of the Parameter table. Every query runs through one shared DataProvider, and each method
' overwrites its CommandText before executing, so calls on one instance must not overlap. Period
' arguments are text in the form YYYY, YYYYMM or YYYYMM-YYYYMM, which each public method parses
' separately into a year and start and end months. ReadSoftWare instead walks the configured
' models from ConfigData and collects the names reported by each search object's InstallList.
Imports Core
Imports Core.Enums
Imports Std
Imports Config
Friend Class DataRead
    ''' <summary>
    ''' One provider serves every method; a later query replaces the earlier command text, so any
    ''' result must be fully loaded before the next CommandText is set.
    ''' </summary>
    Dim mDb As DataProvider
    '数据库文件位置
    Dim mFile As String = System.IO.Path.Combine(Extend.FileOperator.GetParentPath(Reflection.Assembly.GetExecutingAssembly().Location), "jchl.db")
    Public Sub New()
        mDb = New DataProvider(DataProvider.DbCate.SQLite)
        ' The connection model is built from the SQLite category and mFile alone, with empty
        ' strings for the remaining connection arguments.
        mDb.ConnectStringModel = ConnectService.Instance.NewConnectionModel(DataProvider.DbCate.SQLite, mFile, "", "", "", "", "", "", "", "")
    End Sub
    ''' <summary>
    ''' 读取当前所有日志数据
    ''' </summary>
    Public Function ReadLog() As String
        ' Returns an empty string, not Nothing, when there is no dataset, no table, or CheckEmpty
        ' flags the table.
        Dim strLog As String = ""
        Dim ret As String = ""
        Dim mSql As String = "select * from InvokeLog a "
        mDb.CommandText = mSql
        Dim dsReturn = mDb.GetDataSet()
        If dsReturn Is Nothing OrElse dsReturn.Tables.Count = 0 Then Return ret
        Dim dtReturn = dsReturn.Tables(0)
        If CheckEmpty(dtReturn) Then Return ret
        strLog = ""
        ' Only column 0 of each InvokeLog row is kept, so the result depends on that table's
        ' column order; every entry, the last included, ends with CRLF, so rows A and B give A,
        ' CRLF, B, CRLF.
        For j = 0 To dtReturn.Rows.Count - 1
            strLog &= FormatValue(dtReturn.Rows(j).Item(0), iDataFormat.iString, Nothing, -1) & vbCrLf
        Next
        ret = strLog
        Return ret
    End Function
    ''' <summary>
    ''' 读取所有账户
    ''' </summary>
    Public Function ReadAccount() As account
        Dim mSql As String = "select * from account a "
        mDb.CommandText = mSql
        Dim dsReturn = mDb.GetDataSet()
        If dsReturn Is Nothing OrElse dsReturn.Tables.Count = 0 Then Return Nothing
        Dim dtReturn = dsReturn.Tables(0)
        ' Returns Nothing when there are no account rows, and in that case the coding rule in
        ' ReadBaseInfo is never read.
        If CheckEmpty(dtReturn) Then Return Nothing
        Dim ac As New account
        ac.Row = New List(Of accountrow)
        ac.baseinfo = New baseinforow
        ' ReadBaseInfo reuses mDb and overwrites CommandText; this does not disturb the loop below
        ' because dsReturn is already held in memory.
        ac.baseinfo.FAcctIDRule = ReadBaseInfo()
        For j = 0 To dtReturn.Rows.Count - 1
            Dim item As New accountrow
            item.FAcctID = FormatValue(dtReturn.Rows(j).Item("FAcctID"), iDataFormat.iString, Nothing, -1)
            item.FAcctName = FormatValue(dtReturn.Rows(j).Item("FAcctName"), iDataFormat.iString, Nothing, -1)
            item.FAcctLevel = FormatValue(dtReturn.Rows(j).Item("FAcctLevel"), iDataFormat.iInt, Nothing, -1)
            item.FAcctType = FormatValue(dtReturn.Rows(j).Item("FAcctType"), iDataFormat.iString, Nothing, -1)
            item.FBalDC = FormatValue(dtReturn.Rows(j).Item("FBalDC"), iDataFormat.iString, Nothing, -1)
            item.FIsQtyCal = FormatValue(dtReturn.Rows(j).Item("FIsQtyCal"), iDataFormat.iString, Nothing, -1)
            item.FQtyCalUnit = FormatValue(dtReturn.Rows(j).Item("FQtyCalUnit"), iDataFormat.iString, Nothing, -1)
            item.FIsAdjustRate = FormatValue(dtReturn.Rows(j).Item("FIsAdjustRate"), iDataFormat.iString, Nothing, -1)
            item.FCurUnit = FormatValue(dtReturn.Rows(j).Item("FCurUnit"), iDataFormat.iString, Nothing, -1)
            ' Each account runs its own FZHS lookup; single quotes in the code are doubled so the
            ' SQL literal stays intact, so A'1 becomes 'A''1'.
            mSql = "select * from FZHS where 1=1 and FAcctID='" & Replace(item.FAcctID, "'", "''") & "'"
            mDb.CommandText = mSql
            Dim dt2 = mDb.GetDataTable()
            ' item.FZHS is created only when the lookup returns rows, so an account without
            ' auxiliary items keeps FZHS as Nothing rather than an empty list.
            If Not CheckEmpty(dt2) Then
                item.FZHS = New List(Of FZHS)
                For i = 0 To dt2.Rows.Count - 1
                    Dim zhs As New FZHS
                    zhs.FZHSID = FormatValue(dt2.Rows(i).Item("FZHSID"), iDataFormat.iString, Nothing, -1)
                    zhs.FZHSName = FormatValue(dt2.Rows(i).Item("FZHSName"), iDataFormat.iString, Nothing, -1)
                    item.FZHS.Add(zhs)
                Next
            End If
            ac.Row.Add(item)
        Next
        Return ac
    End Function
    ''' <summary>
    ''' 读取账套的科目编码规则
    ''' </summary>
    Private Function ReadBaseInfo() As String
        Dim ret As String = ""
        Dim strSql As String = "select FAcctIDRule from baseinfo "
        mDb.CommandText = strSql
        Dim ds = mDb.GetDataSet()
        ' Only the first baseinfo row is used; when there is no table or it is flagged empty, the
        ' result is Nothing, not the empty string that ret starts with.
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return Nothing
        Dim dt = ds.Tables(0)
        If CheckEmpty(dt) Then Return Nothing
        ret = FormatValue(dt.Rows(0).Item("FAcctIDRule"), iDataFormat.iString, Nothing, -1)
        Return ret
    End Function
    ''' <summary>
    ''' 按会计期间读取余额表
    ''' </summary>
    ''' <param name="sPeriod">指定的会计期间</param>
    Public Function ReadBalance(ByVal qyid As String, ByVal sPeriod As String, ByVal iLevel As Integer) As balance
        Dim iYear, iBegPeriod As Integer
        iBegPeriod = 0
        Dim iEndPeriod As Integer
        iEndPeriod = 0
        ' The period text must start with a four-digit year; YYYY leaves iBegPeriod at 0, which
        ' the four-argument overload treats as every period of that year, and YYYYMM reads one
        ' period, so 201303 gives year 2013 and period 3.
        If sPeriod.IndexOf("-") = -1 Then
            iYear = CInt(sPeriod.Substring(0, 4))
            If sPeriod.Length = 6 Then
                iBegPeriod = CInt(sPeriod.Substring(4, 2))
            End If
            Return ReadBalance(qyid, iYear, iBegPeriod, iLevel)
        Else
            '<sPeriod 2013-2014>   
            iYear = CInt(Split(sPeriod, "-")(0).Substring(0, 4))
            ' In the range form only the first half supplies the year and the second half supplies
            ' just its month, so 201303-201306 gives year 2013 and periods 3 to 6; a half that is
            ' not six characters leaves its period at 0.
            If Split(sPeriod, "-")(0).Length = 6 Then
                iBegPeriod = CInt(Split(sPeriod, "-")(0).Substring(4, 2))
            End If
            If Split(sPeriod, "-")(1).Length = 6 Then
                iEndPeriod = CInt(Split(sPeriod, "-")(1).Substring(4, 2))
            End If
            ' The range form always goes to the aggregating overload, even when both months are
            ' equal.
            Return ReadBalance(qyid, iYear, iBegPeriod, iEndPeriod, iLevel)
        End If

    End Function
    ''' <summary>
    ''' 更新参数表
    ''' </summary>
    Public Sub UpdateParameter(ByVal sPeriod As String, ByVal lst As List(Of String))
        Dim iYear, iBegPeriod, iEndPeriod As Integer
        ' Parsing mirrors ReadBalance, except that a single YYYYMM sets both start and end to that
        ' month, so the stored range covers one period.
        If sPeriod.IndexOf("-") = -1 Then
            iYear = CInt(sPeriod.Substring(0, 4))
            If sPeriod.Length = 6 Then
                iBegPeriod = CInt(sPeriod.Substring(4, 2))
                iEndPeriod = iBegPeriod
            End If
        Else
            iYear = CInt(Split(sPeriod, "-")(0).Substring(0, 4))
            If Split(sPeriod, "-")(0).Length = 6 Then
                iBegPeriod = CInt(Split(sPeriod, "-")(0).Substring(4, 2))
            End If
            If Split(sPeriod, "-")(1).Length = 6 Then
                iEndPeriod = CInt(Split(sPeriod, "-")(1).Substring(4, 2))
            End If
        End If
        Dim sql_up As String 
        ' Year, start period, end period and CFLKM are written in that order as separate UPDATE
        ' statements, with the year stored as text in fValue.
        sql_up = "update Parameter set fValue='" & iYear & "' where fKey='Year'"
        mDb.CommandText = sql_up
        mDb.Execute()
        ' A start period outside 1..12 is stored as 1 and an end period outside 1..12 is stored as
        ' 12, so a bare YYYY stores the full range 1 to 12.
        If iBegPeriod < 1 OrElse iBegPeriod > 12 Then
            iBegPeriod = 1
        End If
        sql_up = "update Parameter set fValue='" & iBegPeriod & "' where fKey='BegPeriod'"
        mDb.CommandText = sql_up
        mDb.Execute()

        If iEndPeriod < 1 OrElse iEndPeriod > 12 Then
            iEndPeriod = 12
        End If
        sql_up = "update Parameter set fValue='" & iEndPeriod & "' where fKey='EndPeriod'"
        mDb.CommandText = sql_up
        mDb.Execute()
        UpdateCFLKM(lst)

    End Sub
    ''' <summary>
    ''' 更新参数表中的CFLKM
    ''' </summary>
    Private Sub UpdateCFLKM(ByVal lst As List(Of String))
        Dim str As String = ""
        ' The value is cleared first so that a null or empty list leaves CFLKM empty instead of
        ' keeping its previous value.
        Dim sql_up As String = "update Parameter set fValue='' where fKey='CFLKM'"
        mDb.CommandText = sql_up
        mDb.Execute()
        If lst Is Nothing OrElse lst.Count = 0 Then Exit Sub
        str = ""
        ' Items are joined with commas and no trailing separator, so 1001 and 1002 become
        ' 1001,1002; quotes in the joined text are doubled before it is embedded in SQL.
        For i = 0 To lst.Count - 1
            str &= lst(i)
            If i < lst.Count - 1 Then str &= ","
        Next
        sql_up = "update Parameter set fValue='" & str.Replace("'", "''") & "' where fKey='CFLKM'"
        mDb.CommandText = sql_up
        mDb.Execute()
    End Sub
    ''' <summary>
    ''' 按年份、会计期间读取余额表
    ''' </summary>
    ''' <param name="iYear">指定的年份</param>
    ''' <param name="iBegPeriod">指定的起始会计期间</param>
    ''' <param name="iEndPeriod">指定的结束会计期间</param>
    ''' <param name="iLevel">指定的会计科目级次</param>
    ''' <remarks>期初用指定的起始会计期间的期初余额，期末用指定的截止会计期间的期末余额</remarks>
    Private Function ReadBalance(ByVal qyid As String, ByVal iYear As Integer, ByVal iBegPeriod As Integer, ByVal iEndPeriod As Integer, _
                                 ByVal iLevel As Integer) As balance
        ' A start later than the end is rejected with an exception before any SQL is built; equal
        ' months are allowed.
        If iEndPeriod < iBegPeriod Then
            Throw New Exception("截止月份不能小于起始月份")
        Else
            ' Three UNION ALL branches each fill a different set of columns and put 0.00 in the
            ' rest, and the outer sum per year, code, name and level merges them into one row per
            ' account. Opening values come from the start period, movements are summed over the
            ' range, and closing and year-to-date values come from the end period.
            Dim mSql As String = "select fYear,fCode,fName,fLevel"
            ' fPeriod is a text label of the range, such as 3-6, which is why this overload maps
            ' FPeriod as a string.
            mSql &= vbCrLf & " ,'" & iBegPeriod & "-" & iEndPeriod & "' as fPeriod"
            mSql &= vbCrLf & " ,sum(fBegBal) as fBegBal"
            mSql &= vbCrLf & " ,sum(fYearBeg) as fYearBeg"
            mSql &= vbCrLf & " ,sum(fDebit) as fDebit"
            mSql &= vbCrLf & " ,sum(fCredit) as fCredit"
            mSql &= vbCrLf & " ,sum(fYearDebit) as fYearDebit"
            mSql &= vbCrLf & " ,sum(fYearCredit) as fYearCredit"
            mSql &= vbCrLf & " ,sum(fYearBal) as fYearBal"
            mSql &= vbCrLf & " ,sum(fBal) as fBal"
            mSql &= vbCrLf & " ,sum(fEndBal) as fEndBal"
            mSql &= vbCrLf & " ,sum(fYearBegDebitBal) as fYearBegDebitBal"
            mSql &= vbCrLf & " ,sum(fYearBegCreditBal) as fYearBegCreditBal"
            mSql &= vbCrLf & " ,sum(fEndDebitBal) as fEndDebitBal"
            mSql &= vbCrLf & " ,sum(fEndCreditBal) as fEndCreditBal"
            mSql &= vbCrLf & " from (  --期初"
            ' UNION ALL takes column names from this first branch and matches later branches by
            ' position, so all three branches must keep the same column order; the unnamed
            ' sum(fBal) in the second branch depends on this.
            mSql &= vbCrLf & "       select fYear,fCode,fName,fLevel  "
            mSql &= vbCrLf & "       ,fBegBal as fBegBal --期初余额  取最小月份传递指"
            mSql &= vbCrLf & "       ,fYearBeg as fYearBeg  --年初余额"
            mSql &= vbCrLf & "       ,0.00 as fDebit      --本期借方发生额"
            mSql &= vbCrLf & "       ,0.00 as fCredit    --本期贷方发生额"
            mSql &= vbCrLf & "       ,0.00 as fYearDebit --本年累计 取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fYearCredit --本年累计  取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fYearBal  --本年实际  取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fBal --本期实际"
            mSql &= vbCrLf & "       ,0.00 as fEndBal  --期末余额  取最大传递月份"
            mSql &= vbCrLf & "       ,fYearBegDebitBal as  fYearBegDebitBal --年初借方"
            mSql &= vbCrLf & "       ,fYearBegCreditBal as fYearBegCreditBal --年初贷方"
            mSql &= vbCrLf & "       ,0.00 as fEndDebitBal --期末借方余额 取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fEndCreditBal --期末贷方余额取最大月份"
            ' In the opening branch, balances are taken as they stand in the start period, so a
            ' 3-6 range uses the fBegBal of period 3.
            mSql &= vbCrLf & "       from bal where fPeriod=" & iBegPeriod
            mSql &= vbCrLf & "    union all --发生额"
            mSql &= vbCrLf & "       select fYear,fCode,fName,fLevel"
            mSql &= vbCrLf & "       ,0.00 as fBegBal --期初余额  取最小月份传递指"
            mSql &= vbCrLf & "       ,0.00 as fYearBeg  --年初余额"
            mSql &= vbCrLf & "       ,sum(fDebit) as fDebit      --本期借方发生额"
            mSql &= vbCrLf & "       ,sum(fCredit) as fCredit    --本期贷方发生额"
            mSql &= vbCrLf & "       ,0.00 as fYearDebit --本年累计 取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fYearCredit --本年累计  取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fYearBal  --本年实际  取最大月份值"
            mSql &= vbCrLf & "       ,sum(fBal) --本期实际"
            mSql &= vbCrLf & "       ,0.00 as fEndBal  --期末余额  取最大传递月份"
            mSql &= vbCrLf & "       ,0.00 as fYearBegDebitBal --年初借方"
            mSql &= vbCrLf & "       ,0.00 as fYearBegCreditBal --年初贷方"
            mSql &= vbCrLf & "       ,0.00 as fEndDebitBal --期末借方余额 取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fEndCreditBal --期末贷方余额取最大月份"
            ' In the movement branch, debits, credits and fBal are summed across each period in
            ' the inclusive range, so a 3-6 range adds periods 3, 4, 5 and 6.
            mSql &= vbCrLf & "       from bal where fPeriod>=" & iBegPeriod & " and fPeriod<=" & iEndPeriod & " group by fYear,fCode,fName,fLevel "
            mSql &= vbCrLf & "   union all --期末"
            mSql &= vbCrLf & "       select fYear,fCode,fName,fLevel"
            mSql &= vbCrLf & "       ,0.00 as fBegBal --期初余额  取最小月份传递指"
            mSql &= vbCrLf & "       ,0.00 as fYearBeg  --年初余额"
            mSql &= vbCrLf & "       ,0.00 as fDebit      --本期借方发生额"
            mSql &= vbCrLf & "       ,0.00 as fCredit    --本期贷方发生额"
            mSql &= vbCrLf & "       ,fYearDebit --本年累计 取最大月份值"
            mSql &= vbCrLf & "       ,fYearCredit --本年累计  取最大月份值"
            mSql &= vbCrLf & "       ,fYearBal  --本年实际  取最大月份值"
            mSql &= vbCrLf & "       ,0.00 as fBal --本期实际"
            mSql &= vbCrLf & "       ,fEndBal  --期末余额  取最大传递月份"
            mSql &= vbCrLf & "       ,0.00 as fYearBegDebitBal --年初借方"
            mSql &= vbCrLf & "       ,0.00 as fYearBegCreditBal --年初贷方"
            mSql &= vbCrLf & "       ,fEndDebitBal --期末借方余额 取最大月份值"
            mSql &= vbCrLf & "       ,fEndCreditBal --期末贷方余额取最大月份 "
            ' In the closing branch, year-to-date totals and closing balances come from the end
            ' period alone, so they are not added up across the range.
            mSql &= vbCrLf & "       from bal where fPeriod=" & iEndPeriod
            mSql &= vbCrLf & " ) t where 1=1 "
            ' Level and year filters apply to the merged rows, not inside the branches; iLevel 0
            ' keeps all levels and an iYear below 1 keeps all years, in which case each year
            ' yields its own row per account.
            If Not iLevel = 0 Then
                mSql &= vbCrLf & " and fLevel<=" & iLevel
            End If
            If iYear >= 1 Then
                mSql &= vbCrLf & " and fYear=" & iYear
            End If
            mSql &= vbCrLf & " group by  fYear,fCode,fName,fLevel"
            mSql &= vbCrLf & " order by fYear,fCode "
            mDb.CommandText = mSql
            Dim dsReturn = mDb.GetDataSet()
            If dsReturn Is Nothing OrElse dsReturn.Tables.Count = 0 Then Return Nothing
            Dim dtReturn = dsReturn.Tables(0)
            ' Returns Nothing when nothing matches, so callers must check the result before
            ' reading Row.
            If CheckEmpty(dtReturn) Then Return Nothing
            Dim bance As New balance
            bance.Row = New List(Of balancerow)
            For j = 0 To dtReturn.Rows.Count - 1
                Dim item As New balancerow
                item.FYear = FormatValue(dtReturn.Rows(j).Item("fYear"), iDataFormat.iInt, Nothing, -1)
                item.FPeriod = FormatValue(dtReturn.Rows(j).Item("fPeriod"), iDataFormat.iString, Nothing, -1)
                item.FAcctCode = FormatValue(dtReturn.Rows(j).Item("fCode"), iDataFormat.iString, Nothing, -1)
                item.FAcctName = FormatValue(dtReturn.Rows(j).Item("fName"), iDataFormat.iString, Nothing, -1)
                item.FQCYE = FormatValue(dtReturn.Rows(j).Item("fBegBal"), iDataFormat.iDouble, 0, 2)
                item.FNCYE = FormatValue(dtReturn.Rows(j).Item("fYearBeg"), iDataFormat.iDouble, 0, 2)
                item.FBQJF = FormatValue(dtReturn.Rows(j).Item("fDebit"), iDataFormat.iDouble, 0, 2)
                item.FBQDF = FormatValue(dtReturn.Rows(j).Item("fCredit"), iDataFormat.iDouble, 0, 2)
                item.FBNJF = FormatValue(dtReturn.Rows(j).Item("fYearDebit"), iDataFormat.iDouble, 0, 2)
                item.FBNDF = FormatValue(dtReturn.Rows(j).Item("fYearCredit"), iDataFormat.iDouble, 0, 2)
                item.FBNSJFS = FormatValue(dtReturn.Rows(j).Item("fYearBal"), iDataFormat.iDouble, 0, 2)
                item.FBQSJFS = FormatValue(dtReturn.Rows(j).Item("fBal"), iDataFormat.iDouble, 0, 2)
                item.FQMYE = FormatValue(dtReturn.Rows(j).Item("fEndBal"), iDataFormat.iDouble, 0, 2)
                item.FNCJF = FormatValue(dtReturn.Rows(j).Item("fYearBegDebitBal"), iDataFormat.iDouble, 0, 2)
                item.FNCDF = FormatValue(dtReturn.Rows(j).Item("fYearBegCreditBal"), iDataFormat.iDouble, 0, 2)
                item.FQMJF = FormatValue(dtReturn.Rows(j).Item("fEndDebitBal"), iDataFormat.iDouble, 0, 2)
                item.FQMDF = FormatValue(dtReturn.Rows(j).Item("fEndCreditBal"), iDataFormat.iDouble, 0, 2)
                bance.Row.Add(item)
            Next
            ' qyid plays no part in the query; it is only copied onto the result.
            bance.qyinfo = qyid
            Return bance
        End If

    End Function
    ''' <param name="iYear">指定的年份</param>
    ''' <param name="iPeriod">指定的会计期间</param>
    ''' <param name="iLevel">指定的会计科目级次</param>
    ''' <remarks>获取科目余额表的所有记录</remarks>
    Private Function ReadBalance(ByVal qyid As String, ByVal iYear As Integer, ByVal iPeriod As Integer, ByVal iLevel As Integer) As balance

        ' Returns raw bal rows without aggregation, adding each filter only when its argument is
        ' meaningful, so year 2013 with period 0 selects every period of 2013, ordered by year,
        ' period and code.
        Dim mSql As String = "select  * from bal where 1=1 "
        If iYear >= 1 Then
            mSql &= vbCrLf & " and fYear=" & iYear
        End If
        ' A period outside 1..12, including the 0 produced by a year-only request, adds no period
        ' filter.
        If iPeriod >= 1 AndAlso iPeriod <= 12 Then
            mSql &= vbCrLf & " and fPeriod=" & iPeriod
        End If
        If Not iLevel = 0 Then
            mSql &= vbCrLf & " and fLevel<=" & iLevel
        End If
        mSql &= vbCrLf & " order by fYear,fPeriod,fCode "
        mDb.CommandText = mSql
        Dim dsReturn = mDb.GetDataSet()
        If dsReturn Is Nothing OrElse dsReturn.Tables.Count = 0 Then Return Nothing
        Dim dtReturn = dsReturn.Tables(0)
        If CheckEmpty(dtReturn) Then Return Nothing
        Dim bance As New balance
        bance.Row = New List(Of balancerow)
        For j = 0 To dtReturn.Rows.Count - 1
            Dim item As New balancerow
            item.FYear = FormatValue(dtReturn.Rows(j).Item("fYear"), iDataFormat.iInt, Nothing, -1)
            ' Here fPeriod is the stored month of each row, so FPeriod is read as an integer
            ' rather than a range label.
            item.FPeriod = FormatValue(dtReturn.Rows(j).Item("fPeriod"), iDataFormat.iInt, Nothing, -1)
            item.FAcctCode = FormatValue(dtReturn.Rows(j).Item("fCode"), iDataFormat.iString, Nothing, -1)
            item.FAcctName = FormatValue(dtReturn.Rows(j).Item("fName"), iDataFormat.iString, Nothing, -1)
            item.FQCYE = FormatValue(dtReturn.Rows(j).Item("fBegBal"), iDataFormat.iDouble, 0, 2)
            item.FNCYE = FormatValue(dtReturn.Rows(j).Item("fYearBeg"), iDataFormat.iDouble, 0, 2)
            item.FBQJF = FormatValue(dtReturn.Rows(j).Item("fDebit"), iDataFormat.iDouble, 0, 2)
            item.FBQDF = FormatValue(dtReturn.Rows(j).Item("fCredit"), iDataFormat.iDouble, 0, 2)
            item.FBNJF = FormatValue(dtReturn.Rows(j).Item("fYearDebit"), iDataFormat.iDouble, 0, 2)
            item.FBNDF = FormatValue(dtReturn.Rows(j).Item("fYearCredit"), iDataFormat.iDouble, 0, 2)
            item.FBNSJFS = FormatValue(dtReturn.Rows(j).Item("fYearBal"), iDataFormat.iDouble, 0, 2)
            item.FBQSJFS = FormatValue(dtReturn.Rows(j).Item("fBal"), iDataFormat.iDouble, 0, 2)
            item.FQMYE = FormatValue(dtReturn.Rows(j).Item("fEndBal"), iDataFormat.iDouble, 0, 2)
            item.FNCJF = FormatValue(dtReturn.Rows(j).Item("fYearBegDebitBal"), iDataFormat.iDouble, 0, 2)
            item.FNCDF = FormatValue(dtReturn.Rows(j).Item("fYearBegCreditBal"), iDataFormat.iDouble, 0, 2)
            item.FQMJF = FormatValue(dtReturn.Rows(j).Item("fEndDebitBal"), iDataFormat.iDouble, 0, 2)
            item.FQMDF = FormatValue(dtReturn.Rows(j).Item("fEndCreditBal"), iDataFormat.iDouble, 0, 2)
            bance.Row.Add(item)
        Next
        bance.qyinfo = qyid
        Return bance
    End Function
    ''' <summary>
    ''' 读取指定会计期间的凭证
    ''' </summary>
    Public Function ReadVoucher(ByVal sPeriod As String) As voucher
        Dim iYear, iBegPeriod, iEndPeriod As Integer
        ' Parsing here differs from ReadBalance: text longer than four characters has its next two
        ' characters read as the month through FormatValue, and a single period leaves iEndPeriod
        ' at 0.
        If sPeriod.IndexOf("-") = -1 Then
            iYear = CInt(sPeriod.Substring(0, 4))
            If sPeriod.Length > 4 Then
                iBegPeriod = FormatValue(sPeriod.Substring(4, 2), iDataFormat.iInt, Nothing, -1)
            End If
            iEndPeriod = 0
        Else
            iYear = CInt(Split(sPeriod, "-")(0).Substring(0, 4))
            If Split(sPeriod, "-")(0).Length > 4 Then
                iBegPeriod = FormatValue(Split(sPeriod, "-")(0).Substring(4, 2), iDataFormat.iInt, Nothing, -1)
            End If
            If Split(sPeriod, "-")(1).Length > 4 Then
                iEndPeriod = FormatValue(Split(sPeriod, "-")(1).Substring(4, 2), iDataFormat.iInt, Nothing, -1)
            End If
        End If
        Dim strCondition As String = "select * from voucher where 1=1"
        ' A start of 0 means the whole year; an end of 0 means the single start month, so 201303
        ' filters FperdNumber=3; otherwise the range is inclusive, so 201303-201306 filters 3 to
        ' 6.
        If Not iBegPeriod = 0 Then
            If iEndPeriod = 0 Then
                strCondition &= vbCrLf & " and FperdNumber=" & iBegPeriod
            Else
                strCondition &= vbCrLf & " and FperdNumber>=" & iBegPeriod
                strCondition &= vbCrLf & " and FperdNumber<=" & iEndPeriod
            End If
        End If
        ' Unlike the balance queries, the year filter is always added, so every voucher result is
        ' limited to one year.
        strCondition &= vbCrLf & " and FYear=" & iYear
        mDb.CommandText = strCondition
        Dim dsReturn = mDb.GetDataSet()
        If dsReturn Is Nothing OrElse dsReturn.Tables.Count = 0 Then Return Nothing
        Dim dtReturn = dsReturn.Tables(0)
        If CheckEmpty(dtReturn) Then Return Nothing
        Dim vch As New voucher
        vch.Row = New List(Of voucherrow)
        For i = 0 To dtReturn.Rows.Count - 1
            Dim vchrow As New voucherrow
            vchrow.FVchDate = FormatValue(dtReturn.Rows(i).Item("FVchDate"), iDataFormat.iString, Nothing, -1)
            vchrow.FYear = FormatValue(dtReturn.Rows(i).Item("FYear"), iDataFormat.iInt, Nothing, -1)
            vchrow.FperdNumber = FormatValue(dtReturn.Rows(i).Item("FperdNumber"), iDataFormat.iInt, Nothing, -1)
            vchrow.FVchtypeName = FormatValue(dtReturn.Rows(i).Item("FVchtypeName"), iDataFormat.iString, Nothing, -1)
            vchrow.FVchNO = FormatValue(dtReturn.Rows(i).Item("FVchNO"), iDataFormat.iString, Nothing, -1)
            vchrow.FAttachMents = FormatValue(dtReturn.Rows(i).Item("FAttachMents"), iDataFormat.iInt, Nothing, -1)
            vchrow.FBillerName = FormatValue(dtReturn.Rows(i).Item("FBillerName"), iDataFormat.iString, Nothing, -1)
            vchrow.FVchRowId = FormatValue(dtReturn.Rows(i).Item("FVchRowId"), iDataFormat.iString, Nothing, -1)
            vchrow.FVchInfo = FormatValue(dtReturn.Rows(i).Item("FVchInfo"), iDataFormat.iString, Nothing, -1)
            vchrow.FAcctID = FormatValue(dtReturn.Rows(i).Item("FAcctID"), iDataFormat.iString, Nothing, -1)
            vchrow.FAcctName = FormatValue(dtReturn.Rows(i).Item("FAcctName"), iDataFormat.iString, Nothing, -1)
            vchrow.FRate = FormatValue(dtReturn.Rows(i).Item("FRate"), iDataFormat.iString, Nothing, -1)
            vchrow.FUnitID = FormatValue(dtReturn.Rows(i).Item("FUnitID"), iDataFormat.iString, Nothing, -1)
            vchrow.FPrice = FormatValue(dtReturn.Rows(i).Item("FPrice"), iDataFormat.iDouble, 0, 2)
            vchrow.FDQty = FormatValue(dtReturn.Rows(i).Item("FDQty"), iDataFormat.iDouble, 0, 4)
            vchrow.FDAmount_s = FormatValue(dtReturn.Rows(i).Item("FDAmount_s"), iDataFormat.iDouble, 0, 2)
            vchrow.FDAmount_n = FormatValue(dtReturn.Rows(i).Item("FDAmount_n"), iDataFormat.iDouble, 0, 2)
            vchrow.FCQty = FormatValue(dtReturn.Rows(i).Item("FCQty"), iDataFormat.iDouble, 0, 4)
            vchrow.FCAmount_s = FormatValue(dtReturn.Rows(i).Item("FCAmount_s"), iDataFormat.iDouble, 0, 2)
            vchrow.FCAmount_n = FormatValue(dtReturn.Rows(i).Item("FCAmount_n"), iDataFormat.iDouble, 0, 2)
            vchrow.Flogic = FormatValue(dtReturn.Rows(i).Item("Flogic"), iDataFormat.iInt, Nothing, -1)
            vchrow.FZHS = New List(Of FZHSItem)
            ' Each voucher row carries six numbered auxiliary slots, FZHSNO1..6 paired with
            ' FZHSName1..6; a slot whose code is empty is skipped even when its name is filled, so
            ' FZHS holds zero to six items, each with a blank FZHSNum.
            For j = 1 To 6
                Dim item As New FZHSItem
                item.FZHSNum = ""
                item.FZHSNO = FormatValue(dtReturn.Rows(i).Item("FZHSNO" & j), iDataFormat.iString, Nothing, -1)
                item.FZHSName = FormatValue(dtReturn.Rows(i).Item("FZHSName" & j), iDataFormat.iString, Nothing, -1)
                If item.FZHSNO = "" Then
                    Continue For
                End If
                vchrow.FZHS.Add(item)
            Next
            vch.Row.Add(vchrow)
        Next
        Return vch
    End Function
    ''' <summary>
    ''' 获取已安装的软件
    ''' </summary>
    Public Function ReadSoftWare() As SoftWare
        Dim models As New List(Of Model)
        Dim cfg As New ConfigData
        Dim lst As New List(Of SearchParameter)
        Dim ret As SoftWare = Nothing
        Dim soft As New SoftWare
        soft.Row = New List(Of SoftWarerow)
        ' cfg.Init runs before GetModelTable, and the extra clause keeps only models whose fCate
        ' appears in the Category table.
        cfg.Init()
        models.Clear()
        models = cfg.GetModelTable("and fCate in (select fCode from Category)")
        ' Returns Nothing when no model qualifies; otherwise it returns a SoftWare whose Row list
        ' may still be empty.
        If CheckEmpty(models) Then Return ret
        For i = 0 To models.Count - 1
            ' lst is reset on each pass so that a model that fails or returns nothing cannot reuse
            ' the previous model's list.
            lst = Nothing
            Dim ser As ISearch
            ' Any exception from GetObject or InstallList is swallowed, so a failing model is
            ' skipped without stopping the scan of the rest.
            Try
                ser = GetObject(models(i).fObject)
                If ser Is Nothing Then
                    Continue For
                End If
                lst = ser.InstallList()
            Catch ex As Exception

            End Try
            If CheckEmpty(lst) OrElse lst.Count = 0 Then Continue For
            For Each par As SearchParameter In lst
                ' Entries with a blank name are dropped, and each kept entry is tagged with its
                ' model's category and code, so one model may add several rows.
                If par.SoftWareName.Trim = "" Then Continue For
                Dim row As New SoftWarerow
                row.softtype = models(i).fCate
                row.softcode = models(i).fCode
                row.softname = par.SoftWareName
                soft.Row.Add(row)

            Next

        Next
        ret = soft
        Return ret
    End Function

End Class
