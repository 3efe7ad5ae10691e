' Builds SQL over SAP R/3 tables for each scheduled transfer step and hands each statement to
' CurrentTransfer.TranData, passing its success flag back. TransferDefine copies the client,
' company code, chart of accounts and account-code length from the selected row's ExpPara into the
' shared m_ fields. The project, account, balance and voucher queries filter on those fields, and
' TransferAccount also uses the language m_SPRAS that GetAccounts sets. fn_Right and fn_ToDate
' write the substring and date expressions for the configured DataBaseType, and GetTbName prefixes
' each table with its owner. The export-mode combo decides whether voucher lines that differ only
' in partner code are merged.
Partial Public Class SAPR3

    ''' <summary>
    ''' Created in InitialUserDefine and read only by TransferVoucher; selected index 0 turns on
    ''' merged voucher lines, index 1 keeps every line.
    ''' </summary>
    Private cboExportType As Std.StdTextBox
#Region "定时调度流程函数"
    ''' <summary>
    ''' 定义转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferDefine() As Boolean
        ' Copies the values that GetAccounts stored on the chosen row into the shared fields.
        ' Later Transfer methods read m_KTOPL, m_BUKRS, m_MANDT and m_SAKLN, so they see whatever
        ' the most recent TransferDefine (or the last row GetAccounts built) left there. m_SPRAS
        ' is not reloaded and keeps the value GetAccounts set.
        m_KTOPL = CurrentRowItem.ExpPara("m_KTOPL")
        m_BUKRS = CurrentRowItem.ExpPara("m_BUKRS")
        m_MANDT = CurrentRowItem.ExpPara("m_MANDT")
        m_SAKLN = CurrentRowItem.ExpPara("m_SAKLN")
        Return CurrentTransfer.TranData(GetDefineData())
    End Function
    ''' <summary>
    ''' 期间转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bRes As Boolean = False
        ' Requests the primary period set with argument 0 and returns TranData's flag unchanged.
        bRes = Me.CurrentTransfer.TranData(GetPeriodSQL(Core.Enums.ePeriodType.iPrimary, 0))
        Return bRes
    End Function
    ''' <summary>
    ''' 客商辅助核算转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferProject() As Boolean
        Dim strSQL As String = ""
        ' Customers and suppliers come out as one flat list: type 'C' for KNA1 rows joined to
        ' KNB1, 'S' for LFA1 joined to LFB1, each with no parent, level 1 and marked as detail.
        ' Only this first SELECT carries the AppendColName aliases; a UNION takes its column names
        ' from the first branch, so the supplier branch must keep the same column count and order.
        strSQL = "SELECT 'C'" & Me.AppendColName("ProjTypeCode")
        strSQL = strSQL & vbCrLf & ",a.KUNNR" & Me.AppendColName("ProjCode")
        strSQL = strSQL & vbCrLf & ",a.NAME1" & Me.AppendColName("ProjName")
        strSQL = strSQL & vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        strSQL = strSQL & vbCrLf & ",1" & Me.AppendColName("ProjLevel")
        strSQL = strSQL & vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
        strSQL &= vbCrLf & " FROM  " & GetTbName("KNA1 a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " ," & GetTbName("KNb1 b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where a.MANDT=b.MANDT"
        strSQL &= vbCrLf & " and  a.KUNNR=b.KUNNR"
        ' The join to the company-code table keeps only partners that have a record for the
        ' selected client and company code; a partner found only in KNA1 is dropped.
        strSQL &= vbCrLf & " and b.MANDT = '" & m_MANDT & "'"
        strSQL &= vbCrLf & " and b.BUKRS = '" & m_BUKRS & "'"

        strSQL &= vbCrLf & " union all"
        strSQL &= vbCrLf & " SELECT 'S'"
        strSQL &= vbCrLf & ",a.LIFNR"
        strSQL &= vbCrLf & ",a.NAME1"
        strSQL &= vbCrLf & ",''"
        strSQL &= vbCrLf & ",1"
        strSQL &= vbCrLf & ",1"
        strSQL &= vbCrLf & " FROM  " & GetTbName("LFA1 a ", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " ," & GetTbName("LFB1 b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where  a.MANDT=b.MANDT"
        strSQL &= vbCrLf & " and  a.LIFNR=b.LIFNR"
        strSQL &= vbCrLf & " and b.MANDT = '" & m_MANDT & "'"
        strSQL &= vbCrLf & " and b.BUKRS = '" & m_BUKRS & "'"
        ' Sorting by columns 1 and 2 puts every 'C' row before every 'S' row, each group in
        ' partner-number order.
        strSQL &= vbCrLf & " ORDER BY 1,2"
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 辅助核算类型转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim strSQL As String = ""
        ' DISTINCT over constants collapses all KNB1 rows into one 'C' row, so the result has at
        ' most two rows: 'C'/'KH' when the company code has any customer record and 'S'/'GYS' when
        ' it has any supplier record. With no supplier records, for example, only the 'C' row
        ' comes back.
        strSQL = "SELECT distinct 'C'" & Me.AppendColName("ProjTypeCode")
        strSQL &= vbCrLf & ",'KH'" & Me.AppendColName("ProjTypeName")
        strSQL &= vbCrLf & " FROM  " & GetTbName("KNB1", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where MANDT = '" & m_MANDT & "'"
        strSQL &= vbCrLf & " and BUKRS = '" & m_BUKRS & "'"

        strSQL &= vbCrLf & " union all"
        strSQL &= vbCrLf & " SELECT distinct 'S'"
        ' The gys alias has no effect, because the UNION uses the first branch's column names.
        strSQL &= vbCrLf & ",'GYS' as gys"
        strSQL &= vbCrLf & " FROM  " & GetTbName("LFB1", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where MANDT = '" & m_MANDT & "'"
        strSQL &= vbCrLf & " and BUKRS = '" & m_BUKRS & "'"
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Returns a SQL expression for the last iLen characters of a column. The Oracle branch uses
    ''' substr starting at length - (iLen - 1): for a 10-character value and iLen 6 that is
    ''' substr(f, 5, 6), characters 5 to 10, the same as right(f, 6) on MSSQL, HANA or MySql. VB
    ''' evaluates iLen - 1 before the string concatenation, so the SQL receives the computed number.
    ''' </summary>
    Private Function fn_Right(ByVal sFiledName As String, ByVal iLen As Integer) As String

        Dim sSql As String = ""
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE Then
            sSql = "substr(" & sFiledName & ", length(" & sFiledName & ") - " & iLen - 1 & ", " & iLen & ")"
        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MSSQL Or _
               Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.HANADB Or _
               Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MySql Then
            sSql = "right(" & sFiledName & " , " & iLen & ")"

        End If
        Return sSql
    End Function

    ''' <summary>
    ''' 科目转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferAccount() As Boolean
        Dim strSQL As String = ""
        ' Account codes are the SKB1 account number cut to its last m_SAKLN characters, the same
        ' cut the balance and voucher queries apply to RACCT and hkont, so codes from all three
        ' line up.
        strSQL = "select " & fn_Right("b.SAKNR", m_SAKLN) & Me.AppendColName("AcctCode")
        ' The name is the text in language m_SPRAS; MAX together with the GROUP BY reduces an
        ' account's SKAT rows to one value, and GetSQLIsNull falls back to the trimmed account
        ' code when that value is NULL.
        strSQL &= vbCrLf & "," & Core.SQLOperator.GetSQLIsNull(Me.CurrentMainConfig.DataBaseType, "max(case when t.SPRAS ='" & m_SPRAS & "' then t.txt20  else null end)", fn_Right("b.SAKNR", m_SAKLN)) & Me.AppendColName("AcctName")
        ' The first matching WHEN wins: XBILK = 'X' gives 1 even if GVTYP is also 'X', GVTYP = 'X'
        ' alone gives 5, anything else 6.
        strSQL &= vbCrLf & " ,case"
        strSQL &= vbCrLf & " when a.XBILK='X' then 1"
        strSQL &= vbCrLf & " when a.GVTYP='X' then 5"
        strSQL &= vbCrLf & " else 6"
        strSQL &= vbCrLf & " end" & Me.AppendColName("AcctCate")
        ' Direction is 1 for XBILK = 'X' accounts and -1 for every other account.
        strSQL &= vbCrLf & ",case when a.XBILK ='X' then 1 else -1 end" & Me.AppendColName("AcctDC")
        ' mitkz 'K' links the account to supplier type 'S' and 'D' to customer type 'C', the codes
        ' TransferProjectType emits; any other value gives a count of 0 and a NULL first type.
        strSQL &= vbCrLf & " ,case when b.mitkz='K' then 1 when b.mitkz='D' then 1 else 0 end " & Me.AppendColName("AcctProjCount")
        strSQL &= vbCrLf & " ,case when b.mitkz='K' then 'S' when b.mitkz='D' then 'C' end " & Me.AppendColName("AcctProjTypeCode1")
        strSQL &= vbCrLf & ",''" & Me.AppendColName("AcctProjTypeCode2")
        strSQL &= vbCrLf & ",''" & Me.AppendColName("AcctProjTypeCode3")
        strSQL &= vbCrLf & " from " & GetTbName("SKB1 b", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " , " & GetTbName("SKA1 a", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " , " & GetTbName("SKAT t", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where b.MANDT='" & m_MANDT & "'"
        strSQL &= vbCrLf & " and a.MANDT='" & m_MANDT & "'"
        strSQL &= vbCrLf & " and t.MANDT='" & m_MANDT & "'"
        strSQL &= vbCrLf & " and b.BUKRS='" & m_BUKRS & "'"
        strSQL &= vbCrLf & " and a.KTOPL='" & m_KTOPL & "'"
        ' m_SPRAS is an Integer written as a quoted number; because this join condition already
        ' limits t.SPRAS to it, an account with no SKAT row in that language does not appear in
        ' the result.
        strSQL &= vbCrLf & " and t.SPRAS='" & m_SPRAS & "'"
        strSQL &= vbCrLf & " and b.SAKNR=a.SAKNR"
        strSQL &= vbCrLf & " and a.SAKNR=t.SAKNR"
        strSQL &= vbCrLf & " and a.KTOPL=t.KTOPL"
        ' Grouping by the untrimmed SAKNR and the flag columns gives one row per account, which
        ' the MAX over texts needs.
        strSQL &= vbCrLf & " group by b.SAKNR,a.XBILK,a.GVTYP,b.mitkz"

        strSQL &= vbCrLf & " Order by 1"
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 月初余额转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferBalance() As Boolean

        Dim strSQL As String = ""

        strSQL = "select " & fn_Right("RACCT", m_SAKLN) & Me.AppendColName("AcctCode")
        strSQL &= vbCrLf & ",''" & Me.AppendColName("ProjCode1")
        strSQL &= vbCrLf & ",''" & Me.AppendColName("ProjCode2")
        ' Opening balance for BegPeriod is the carry-forward HSLVT plus the movement column of
        ' every earlier period: for BegPeriod 3 the loop adds sum(HSL01) and sum(HSL02), for
        ' BegPeriod 1 it does not run and only HSLVT is used. Format(i, "00") pads the period to
        ' the two-digit column suffix.
        strSQL &= vbCrLf & " ,sum(HSLVT)"
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            strSQL &= vbCrLf & " + sum(HSL" & Format(i, "00") & ") "
        Next
        strSQL &= vbCrLf & Me.AppendColName("BegBal")
        strSQL &= vbCrLf & " ,0" & Me.AppendColName("BegQty")
        strSQL &= vbCrLf & " From " & GetTbName("GLT0", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where RCLNT='" & m_MANDT & "'"
        strSQL &= vbCrLf & " and BUKRS='" & m_BUKRS & "'"
        strSQL &= vbCrLf & " and RRCTY='0'"
        strSQL &= vbCrLf & " and ryear='" & CurrentRowItem.Year & "'"

        strSQL &= vbCrLf & " group by RACCT"
        strSQL &= vbCrLf & " Order By 1"

        ' Appends ",2" and ",3" to the Order By 1 above, giving Order By 1,2,3 over AcctCode,
        ' ProjCode1 and ProjCode2, so this loop has to stay after the ORDER BY text.
        For i As Integer = 1 To 2
            strSQL &= vbCrLf & "," & i + 1
        Next

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 全量试算
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSQL As String = ""

        ' One query per period from BegPeriod to EndPeriod; the first TranData failure returns
        ' False and the later periods are not sent.
        For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            strSQL = " select a.KM" & Me.AppendColName("Code")
            strSQL &= vbCrLf & ",a.QJ" & Me.AppendColName("IntPeriod")
            strSQL &= vbCrLf & ",Sum(QCYE)" & Me.AppendColName("BegBal")
            strSQL &= vbCrLf & ",Sum(QCSL)" & Me.AppendColName("BegQty")
            strSQL &= vbCrLf & ",Sum(JFFS)" & Me.AppendColName("DebitBal")
            strSQL &= vbCrLf & ",Sum(DFFS)" & Me.AppendColName("CreditBal")
            strSQL &= vbCrLf & ",Sum(JFSL)" & Me.AppendColName("DebitQty")
            strSQL &= vbCrLf & ",Sum(DFSL)" & Me.AppendColName("CreditQty")
            strSQL &= vbCrLf & " from("

            '期初余额
            strSQL &= vbCrLf & "select " & fn_Right("RACCT", m_SAKLN) & " KM"
            ' The opening branch repeats TransferBalance's sum for the period being built: for
            ' period 4 it is HSLVT + HSL01 + HSL02 + HSL03, tagged with 4 as QJ.
            strSQL &= vbCrLf & " ," & iPeriod & " QJ"
            strSQL &= vbCrLf & " ,sum(HSLVT)"
            For i As Integer = 1 To iPeriod - 1
                strSQL &= vbCrLf & " + sum(HSL" & Format(i, "00") & ")"
            Next
            strSQL &= vbCrLf & " QCYE"
            strSQL &= vbCrLf & " ,0 QCSL"
            strSQL &= vbCrLf & " ,0 JFFS"
            strSQL &= vbCrLf & " ,0 DFFS"
            strSQL &= vbCrLf & " ,0 JFSL"
            strSQL &= vbCrLf & " ,0 DFSL"
            strSQL &= vbCrLf & " From " & GetTbName("GLT0", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSQL &= vbCrLf & " where RCLNT='" & m_MANDT & "'"
            strSQL &= vbCrLf & " and BUKRS='" & m_BUKRS & "'"
            strSQL &= vbCrLf & " and RRCTY='0'"
            strSQL &= vbCrLf & " and ryear='" & CurrentRowItem.Year & "'"
            strSQL &= vbCrLf & " group by RACCT"

            strSQL &= vbCrLf & " Union all"

            '本期
            strSQL &= vbCrLf & " select " & fn_Right("RACCT", m_SAKLN) & " KM"
            strSQL &= vbCrLf & " ," & iPeriod & " QJ"
            strSQL &= vbCrLf & " ,0 QCYE"
            strSQL &= vbCrLf & " ,0 QCSL"
            ' DRCRK 'S' rows give the period column as a debit and 'H' rows give its absolute
            ' value as a credit, so credits leave the query as positive amounts.
            strSQL &= vbCrLf & " ,case when DRCRK='S' then HSL" & Format(iPeriod, "00") & " else 0 end JFFS"
            strSQL &= vbCrLf & " ,case when DRCRK='H' then abs(HSL" & Format(iPeriod, "00") & ") else 0 end DFFS"
            strSQL &= vbCrLf & " ,0 JFSL"
            strSQL &= vbCrLf & " ,0 DFSL"
            strSQL &= vbCrLf & " From " & GetTbName("GLT0", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
            strSQL &= vbCrLf & " where RCLNT='" & m_MANDT & "'"
            strSQL &= vbCrLf & " and BUKRS='" & m_BUKRS & "'"
            strSQL &= vbCrLf & " and RRCTY='0'"
            strSQL &= vbCrLf & " and ryear='" & CurrentRowItem.Year & "'"

            strSQL &= vbCrLf & ") a"
            strSQL &= vbCrLf & " group by a.KM,a.QJ"

            strSQL &= vbCrLf & " Order By 1,2"
            ' The second argument is False for the first period and True for every later one.
            If Not Me.CurrentTransfer.TranData(strSQL, iPeriod <> CurrentRowItem.BegPeriod) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Turns an eight-character YYYYMMDD text column into a YYYY-MM-DD expression by taking
    ''' characters 1-4, 5-6 and 7-8 and joining them with '-'. Oracle and HANA join with ||, MSSQL
    ''' and MySql with +. No return type is declared, so the string comes back as Object.
    ''' </summary>
    Private Function fn_ToDate(ByVal sFiledName As String)
        Dim sSql As Object = ""
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE Or _
              Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.HANADB Then
            sSql = "substr(" & sFiledName & ", 1,4) || '-' || substr(" & sFiledName & ", 5,2) || '-' || substr(" & sFiledName & ", 7,2)"
        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MSSQL Or _
               Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MySql Then
            sSql = "left(" & sFiledName & ",4) + '-' + substring(" & sFiledName & ", 5,2) + '-' + substring(" & sFiledName & ",7,2)"
        End If
        Return sSql
    End Function

    ''' <summary>
    ''' 凭证转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSQL As String = ""
        ' Voucher lines are the union of six item tables with the same column list: BSAS and BSIS
        ' with an empty partner code, BSAD and BSID with the customer KUNNR, BSAK and BSIK with
        ' the supplier LIFNR. Every branch repeats the client, company code, fiscal year, bstat <>
        ' 'S' and period filters, so a change to one filter has to be made in all six.
        strSQL = "select '' " & Me.AppendColName("Flag")
        strSQL &= vbCrLf & "," & fn_ToDate("BUDAT") & Me.AppendColName("MakeDate")
        strSQL &= vbCrLf & ",MONAT" & Me.AppendColName("IntPeriod")
        strSQL &= vbCrLf & ",BLART" & Me.AppendColName("VchGroup")
        strSQL &= vbCrLf & ",BELNR" & Me.AppendColName("GroupNum")
        strSQL &= vbCrLf & ",0" & Me.AppendColName("AttachmentCount")
        strSQL &= vbCrLf & "," & fn_Right("hkont", m_SAKLN) & Me.AppendColName("AcctCode")
        ' In mode 0 the outer query groups by the other columns and takes max(DWLNR), so copies of
        ' a line that differ only in partner code merge into one row and a non-empty code wins
        ' over ''. In mode 1 every branch row is kept with its own DWLNR.
        strSQL &= vbCrLf & "," & If(cboExportType.SelectIndex = 0, "max(DWLNR)", "DWLNR") & Me.AppendColName("ProjCode1")
        For i As Integer = 2 To 2
            strSQL &= vbCrLf & ",''" & Me.AppendColName("ProjCode2")
        Next
        strSQL &= vbCrLf & ",sgtxt" & Me.AppendColName("Summary")
        ' shkzg 'S' puts dmbtr in the debit column and 'H' in the credit column; dmbtr is used as
        ' stored.
        strSQL &= vbCrLf & ",case when shkzg = 'S' then dmbtr else 0 end" & Me.AppendColName("DebitBal")
        strSQL &= vbCrLf & ",case when shkzg = 'H' then dmbtr else 0 end" & Me.AppendColName("CreditBal")
        strSQL &= vbCrLf & ",0" & Me.AppendColName("DebitQty")
        strSQL &= vbCrLf & ",0" & Me.AppendColName("CreditQty")
        strSQL &= vbCrLf & ",''" & Me.AppendColName("MakeUser")
        ' buzei has no alias; it is selected so the final ORDER BY can sort lines inside a
        ' document.
        strSQL &= vbCrLf & ",buzei"
        strSQL &= vbCrLf & " from ("
        ''已清项目
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,'' DWLNR,sgtxt,shkzg,dmbtr,buzei"
        strSQL &= vbCrLf & " from " & GetTbName("BSAS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where mandt='" & m_MANDT & "' "
        strSQL &= vbCrLf & " and bukrs ='" & m_BUKRS & "' "
        strSQL &= vbCrLf & " and gjahr = '" & CurrentRowItem.Year & "' "
        strSQL &= vbCrLf & " and bstat <> 'S'"
        ' Periods are compared as two-digit text, so Format pads 1 to '01'; BegPeriod 1 and
        ' EndPeriod 3 give the range '01' to '03', which orders correctly because both sides have
        ' two digits.
        strSQL &= vbCrLf & " and MONAT between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        ''未清项目
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " Union All"
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,'' DWLNR,sgtxt,shkzg,dmbtr,buzei"
        strSQL &= vbCrLf & " from " & GetTbName("BSIS", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where mandt='" & m_MANDT & "' "
        strSQL &= vbCrLf & " and bukrs ='" & m_BUKRS & "' "
        strSQL &= vbCrLf & " and gjahr = '" & CurrentRowItem.Year & "' "
        strSQL &= vbCrLf & " and bstat <> 'S'"
        strSQL &= vbCrLf & " and MONAT between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        '客户已清项目
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " Union All"
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,KUNNR DWLNR,sgtxt,shkzg,dmbtr,buzei"
        strSQL &= vbCrLf & " from " & GetTbName("BSAD", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where mandt='" & m_MANDT & "' "
        strSQL &= vbCrLf & " and bukrs ='" & m_BUKRS & "' "
        strSQL &= vbCrLf & " and gjahr = '" & CurrentRowItem.Year & "' "
        strSQL &= vbCrLf & " and bstat <> 'S'"
        strSQL &= vbCrLf & " and MONAT between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        '客户未清项目
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " Union All"
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,KUNNR DWLNR,sgtxt,shkzg,dmbtr,buzei"
        strSQL &= vbCrLf & " from " & GetTbName("BSID", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where mandt='" & m_MANDT & "' "
        strSQL &= vbCrLf & " and bukrs ='" & m_BUKRS & "' "
        strSQL &= vbCrLf & " and gjahr = '" & CurrentRowItem.Year & "' "
        strSQL &= vbCrLf & " and bstat <> 'S'"
        strSQL &= vbCrLf & " and MONAT between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        '供应商已清项目
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " Union All"
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,LIFNR  DWLNR,sgtxt,shkzg,dmbtr,buzei"
        strSQL &= vbCrLf & " from " & GetTbName("BSAK", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where mandt='" & m_MANDT & "' "
        strSQL &= vbCrLf & " and bukrs ='" & m_BUKRS & "' "
        strSQL &= vbCrLf & " and gjahr = '" & CurrentRowItem.Year & "' "
        strSQL &= vbCrLf & " and bstat <> 'S'"
        strSQL &= vbCrLf & " and MONAT between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        '供应商未清项目
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " Union All"
        strSQL &= vbCrLf
        strSQL &= vbCrLf & " select BUDAT,MONAT,BLART,BELNR,hkont,LIFNR  DWLNR,sgtxt,shkzg,dmbtr,buzei"
        strSQL &= vbCrLf & " from " & GetTbName("BSIK", CurrentRowItem.ItemConn.ConnectStringModel.DataBase)
        strSQL &= vbCrLf & " where mandt='" & m_MANDT & "' "
        strSQL &= vbCrLf & " and bukrs ='" & m_BUKRS & "' "
        strSQL &= vbCrLf & " and gjahr = '" & CurrentRowItem.Year & "' "
        strSQL &= vbCrLf & " and bstat <> 'S'"
        strSQL &= vbCrLf & " and MONAT between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        strSQL &= vbCrLf & ") v"
        If cboExportType.SelectIndex = 0 Then
            ' The GROUP BY must name every non-aggregated outer column, so it is added only in
            ' mode 0, where DWLNR is wrapped in max.
            strSQL &= vbCrLf & " group by BUDAT,MONAT,BLART,BELNR,buzei,hkont,sgtxt,shkzg,dmbtr"
        End If
        strSQL &= vbCrLf
        ' Sorts by IntPeriod, VchGroup and GroupNum, then by the line number buzei.
        strSQL &= vbCrLf & " order by 3,4,5,v.buzei"

        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MSSQL Then
            ' On MSSQL any || left in the text is turned into + concatenation.
            strSQL = Replace(strSQL, "||", "+")
        End If
        Return Me.CurrentTransfer.TranData(strSQL)

    End Function

#End Region
    ''' <summary>
    ''' 货物类型转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferICCate() As Boolean
        Dim strSQL As String = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 商品转换
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferICType() As Boolean
        Dim strSQL As String = ""
        strSQL = ""

        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 货物
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferICItem() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 仓库
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferICStock() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 业务类型
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 清单
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferICList() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 购货
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 销售
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 职员档案
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function TransferWage() As Boolean
        Dim strSQL As String = ""
        Return Me.CurrentTransfer.TranData(strSQL)
    End Function


    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strSql As String = ""
        Return CurrentTransfer.TranData(strSql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strSql As String = ""
        Return CurrentTransfer.TranData(strSql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim strSql As String = ""
        Return CurrentTransfer.TranData(strSql)
    End Function
End Class
