' Reads a text-headed accounting backup and turns its CSV tables into the standard rows that
' LibFinCollect transfers. Initial fixes the provider type and the file filter. GetAccounts then
' calls OnLoadDataFile, which parses the header through GetDataSetting into one FinRowItem
' carrying a connection, code, name and year. The Transfer overrides each build one SQL statement
' against tables named like "km.csv" and pass it to CurrentTransfer.TranData. They read
' CurrentRowItem for the connection's provider type, the year and the period range, so GetAccounts
' must have produced the selected item first. Most builders branch between Cate_Access_41,
' Cate_DBF and a generic path built with SQLOperator helpers.
Imports Std
Imports System.IO
Imports Core

''' <summary>
''' All state lives in the base class: CurrentMainConfig holds the chosen file and provider type,
''' CurrentRowItem the selected account, and CurrentTransfer receives every statement.
''' </summary>
Public Class GrandNGAcctBakTextCVS
    Inherits LibFinCollect


    Protected Overrides Sub Initial()
        ' OnLoadDataFile stores this provider type as the row's DBType, and GetAccounts passes
        ' that DBType to CreateProvider for the account's connection.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Cate_Access_41
        ' Only files matching ZWDATA*.VAL are offered for selection; the third argument is passed
        ' as False.
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("新中大NG账套备份文件(ZWDATA*.VAL)", "ZWDATA*.VAL", False))
    End Sub


    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds the account list from the header of the chosen backup. OnLoadDataFile yields at most
    ''' one row, so the list holds zero or one item. A missing or unreadable file gives an empty
    ''' list rather than Nothing.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        GetAccounts = Nothing
        Dim AccountsList As List(Of FinRowItem)

        Dim dt11 As New DataTable

        AccountsList = New List(Of FinRowItem)


        dt11 = OnLoadDataFile(CurrentMainConfig.ConnectParamter.DataBase)
        If dt11 Is Nothing Then Return AccountsList

        Dim ai As FinRowItem

        For iCount As Integer = 0 To dt11.Rows.Count - 1
            ai = New FinRowItem
            ai.Code = dt11.Rows(iCount).Item("ZtBh")
            ai.Name = dt11.Rows(iCount).Item("ZtName")
            ai.CompanyName = dt11.Rows(iCount).Item("DispName")

            ' GetYears later reads the "Year" key; DBType and mDBName keep the provider type and
            ' the backup path with the item.
            ai.ExpPara.Add("DBType", dt11.Rows(iCount).Item("DBType"))
            ai.ExpPara.Add("mDBName", dt11.Rows(iCount).Item("Database"))
            ai.ExpPara.Add("Year", dt11.Rows(iCount).Item("AcctYear"))

            ' The connection targets the backup file itself, using the provider type stored in the
            ' row, with an empty string as the third argument.
            ai.ItemConn = ConnectService.Instance.CreateProvider(CInt(dt11.Rows(iCount).Item("DBType")), dt11.Rows(iCount).Item("Database"), "")

            AccountsList.Add(ai)
        Next
        Return AccountsList
    End Function

    ''' <summary>
    ''' Produces a one-row table named AcctData: code, name and year come from the header, the file
    ''' path becomes Database and the configured provider type becomes DBType. The header is read
    ''' from CurrentMainConfig's database path, the same path GetAccounts passes in as sFile.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim PropertiesList As New Dictionary(Of String, String)

        Dim dr As DataRow
        Dim dt1 As DataTable

        OnLoadDataFile = Nothing
        If Not IO.File.Exists(sFile) Then Exit Function

        Dim sBackFile As String = CurrentMainConfig.ConnectParamter.DataBase
        Dim sPath As String = Mid(sBackFile, 1, InStrRev(sBackFile, "\"))

        ' GetDataSetting returns Nothing on any read or parse error.
        PropertiesList = GetDataSetting(sBackFile)

        dt1 = New DataTable
        dt1.TableName = "AcctData"
        dt1.Columns.Add("ZtBh")
        dt1.Columns.Add("ZtName")
        dt1.Columns.Add("Database")
        dt1.Columns.Add("ServerName")
        dt1.Columns.Add("DBType")
        dt1.Columns("DBType").DataType = GetType(DbType)
        dt1.Columns.Add("DispName")
        dt1.Columns.Add("AcctYear")

        ' The columns are built before this check, but on failure the function returns Nothing,
        ' not the empty table.
        If Not IO.File.Exists(sFile) Or Common.CheckEmpty(PropertiesList) Then Exit Function

        dr = dt1.NewRow
        dr("ZtBh") = PropertiesList("AcctNum")
        dr("ZtName") = PropertiesList("AcctName")
        dr("Database") = sFile

        ' ServerName and DispName both reuse the account name; GetAccounts turns DispName into the
        ' item's CompanyName.
        dr("ServerName") = PropertiesList("AcctName")
        dr("DBType") = CurrentMainConfig.DataBaseType

        dr("DispName") = PropertiesList("AcctName")
        dr("AcctYear") = PropertiesList("AcctYear")

        dt1.Rows.Add(dr)

        OnLoadDataFile = dt1

    End Function

    Private Function GetDataSetting(ByVal strPath As String) As Dictionary(Of String, String)
        Dim PropertiesList As New Dictionary(Of String, String)
        Dim reader As StreamReader = Nothing

        GetDataSetting = Nothing

        Try
            ' Encoding.Default decodes the header with the platform's default encoding, so
            ' non-ASCII account names depend on it.
            reader = New StreamReader(strPath, System.Text.Encoding.Default)

            Dim strStr As String
            Dim lCount As Int64 = 0
            Do While Not reader.EndOfStream
                strStr = reader.ReadLine
                lCount += 1

                Select Case lCount
                    Case 1
                        PropertiesList("AcctNum") = strStr
                    Case 2
                        ' For a line "Ledger 15", AcctName is "Ledger" and AcctYear is "15", and
                        ' any words after the second are dropped. A line with no space makes index
                        ' 1 throw, and the Catch then returns Nothing.
                        PropertiesList("AcctName") = Split(strStr, " ")(0)
                        PropertiesList("AcctYear") = Split(strStr, " ")(1)
                    Case 3
                        PropertiesList("AcctVersion") = strStr
                    Case 4
                        PropertiesList("AcctExp") = Replace(strStr, "Message = ", "")
                    Case Else

                End Select
            Loop
            GetDataSetting = PropertiesList

        Catch ex As Exception

            GetDataSetting = Nothing
        Finally
            ' Closing in Finally releases the file handle whether parsing succeeded or threw.
            If reader IsNot Nothing Then reader.Close()
            reader = Nothing
        End Try
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    Protected Overrides Function GetYears() As List(Of Integer)
        GetYears = Nothing

        Dim YearList As New List(Of Integer)
        YearList.Add(CInt(CurrentRowItem.ExpPara.Item("Year")))

        Return YearList
    End Function

    ''' <summary>
    ''' Periods are fixed at 1 through 12; no period count is read from the backup.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        GetPeriods = Nothing

        Dim PeriodList As New List(Of Integer)
        For iCount As Integer = 1 To 12
            PeriodList.Add(iCount)
        Next
        Return PeriodList
    End Function


    ''' <summary>
    ''' The SQL comes from the base class's GetDefineData; this override only forwards it.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        TransferPeriod = CurrentTransfer.TranData(GetPeriodSQL(Enums.ePeriodType.Month, 0))
    End Function

    ''' <summary>
    ''' Unions four code lists into project rows, one auxiliary type per table. C comes from
    ''' dwtx.csv, coded by dqh plus dwdm; D from z_bmry.csv; E from z_gr.csv; P from z_items.csv.
    ''' Every row is level 1, a detail row and has no parent, so the hierarchy is flat. Ordering by
    ''' 1,2 groups rows by type, then by code.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSql As String = ""

        sSql = "" & _
        vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode") & _
        vbCrLf & ",dqh + dwdm" & AppendColName("ProjCode") & _
         vbCrLf & ",dwmc" & AppendColName("ProjName") & _
         vbCrLf & ",''" & AppendColName("ProjParentCode") & _
         vbCrLf & ",1" & AppendColName("ProjLevel") & _
         vbCrLf & ",1" & AppendColName("ProjIsDetail") & _
         vbCrLf & " from " & fn_TBName("dwtx.csv")

        ' Only the first SELECT names its columns with AppendColName. UNION ALL takes its column
        ' names from the first branch, so every later branch must keep the same six-column order.
        sSql += vbCrLf & " union all"
        sSql += vbCrLf & " SELECT distinct 'D'"
        sSql += vbCrLf & ",dm"
        sSql += vbCrLf & ",xm"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",1"
        sSql += vbCrLf & ",1"

        sSql += vbCrLf & " from " & fn_TBName("z_bmry.csv")

        sSql += vbCrLf & " union all"
        sSql += vbCrLf & " SELECT distinct 'E'"
        sSql += vbCrLf & ",dm"
        sSql += vbCrLf & ",xm"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",1"
        sSql += vbCrLf & ",1"

        sSql += vbCrLf & " from " & fn_TBName("z_gr.csv")


        sSql += vbCrLf & " union all"
        sSql += vbCrLf & " SELECT distinct 'P'"
        sSql += vbCrLf & ",dm"
        sSql += vbCrLf & ",mc"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",1"
        sSql += vbCrLf & ",1"

        sSql += vbCrLf & " from " & fn_TBName("z_items.csv")

        sSql += vbCrLf & " order  by 1,2"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Trims the table name and appends the alias after a space: ("km.csv","k") gives "km.csv k",
    ''' and an empty alias returns just the trimmed name.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = sTableName
        If sAliasName <> "" Then fn_TBName += " " & sAliasName
    End Function
    ''' <summary>
    ''' Each branch selects a distinct constant from its table, so a type code appears only if that
    ''' table has at least one row. An empty z_gr.csv, for example, yields no E type. The names
    ''' label current-account, department, personnel and project accounting.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""
        sSql = "" & _
        vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode") & _
        vbCrLf & " ,'往来核算'" & AppendColName("ProjTypeName") & _
         vbCrLf & " from " & fn_TBName("dwtx.csv")


        sSql += vbCrLf & " union all"
        sSql += vbCrLf & " SELECT distinct 'D','部门核算'"
        sSql += vbCrLf & " from " & fn_TBName("z_bmry.csv")
        sSql += vbCrLf & " union all"
        sSql += vbCrLf & " SELECT distinct 'E','人员核算'"
        sSql += vbCrLf & " from " & fn_TBName("z_gr.csv")
        sSql += vbCrLf & " union all"
        sSql += vbCrLf & " SELECT distinct 'P','项目核算'"
        sSql += vbCrLf & " from " & fn_TBName("z_items.csv")

        sSql += vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' AcctCate is the first character of kmdm, so "1001" gives "1", and AcctDC is the direction
    ''' expression from NG_DC. Every km.csv row is sent, with no level or detail filter.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean

        Dim sSql As String = ""

        sSql = "SELECT k.kmdm" & AppendColName("AcctCode")
        sSql += vbCrLf & ",k.kmmc" & AppendColName("AcctName")
        sSql += vbCrLf & "," & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, "k.kmdm", 1, 1) & AppendColName("AcctCate")
        sSql += vbCrLf & "," & NG_DC("k") & AppendColName("AcctDC")
        sSql += vbCrLf & " from " & fn_TBName("km.csv", "k")

        Return CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Wraps a field in the provider's null-substitution expression from SQLOperator.GetSQLIsNull.
    ''' The default "0" lets missing amounts add as zero, while TransferVoucher passes another
    ''' column as the fallback.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Returns an SQL expression yielding +1 or -1 for the account's balance direction. A yefx of
    ''' '1' gives 1 and '2' gives -1. Any other yefx falls back on the first character of kmdm: '1'
    ''' or '4' gives 1, anything else -1. So kmdm "4101" with no yefx gives 1, and "2202" gives -1.
    ''' </summary>
    Private Function NG_DC(Optional ByVal sAlias As String = "") As String
        If sAlias <> "" Then sAlias += "."
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
            ' The Cate_DBF branch writes nested decode calls directly; every other provider gets
            ' the same logic as nested CASE built by SQLOperator.GetSQLCase.
            Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else
            Return SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, _
            sAlias & "yefx='1'", "1", sAlias & "yefx='2'", "-1", _
             SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, _
             SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sAlias & "kmdm", 1, 1) & "= '1'", "1", _
               SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sAlias & "kmdm", 1, 1) & "= '4'", "1", _
                "-1"))

        End If
    End Function

    ''' <summary>
    ''' Builds opening balances from five UNION ALL branches, each with columns AcctCode, ProjCode1
    ''' to ProjCode4, BegBal and BegQty. The branches cover plain accounts, kmxz 3 or 5 accounts per
    ''' unit and bmry, kmxz 6 accounts per person, bm='1' accounts per department, and the remaining
    ''' accounts per project. Summary-based branches add the year opening to the months before
    ''' BegPeriod; detail-based branches sum entries before BegPeriod.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSql As String = ""
        Dim sStartComb As String = ""
        Dim sStartSLComb As String = ""

        ' With BegPeriod 3 this adds null-guarded h.jfe01 minus h.dfe01 and h.jfe02 minus h.dfe02,
        ' plus the matching ssl/fsl quantity terms. With BegPeriod 1 both strings stay empty, so
        ' only the year-opening figures count.
        For iCount As Integer = 1 To CurrentRowItem.BegPeriod - 1

            sStartComb = sStartComb & " + " & N2Z("h.jfe" & Format(iCount, "00")) & _
                  " - " & N2Z("h.dfe" & Format(iCount, "00"))

            sStartSLComb = sStartSLComb & " + " & N2Z("s.ssl" & Format(iCount, "00")) & _
             " - " & N2Z("s.fsl" & Format(iCount, "00"))

        Next
        sSql = "SELECT k.kmdm" & AppendColName("AcctCode")

        ' Plain account rows leave all four project codes empty; "ProjCode1".Replace("1", iCount)
        ' yields ProjCode2, ProjCode3 and ProjCode4 for the later counts.
        For iCount As Integer = 1 To 4
            sSql += vbCrLf & ",''" & AppendColName("ProjCode1".Replace("1", iCount))
        Next


        ' ncye is kept when jhd is '1' and negated otherwise; jlje minus dlje and the earlier
        ' months are then added. The total is multiplied by NG_DC so the balance comes out in the
        ' account's own direction. Quantities follow the same pattern from slhz but are not
        ' direction-adjusted.
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then

            sSql += vbCrLf & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & _
                sStartComb & ") *" & NG_DC("k") & AppendColName("BegBal")

            sSql += vbCrLf & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & _
                sStartSLComb & ")" & AppendColName("BegQty")

        Else

            sSql += vbCrLf & ",(" & N2Z("h.ncye") & " * " & _
                SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "h.jhd='1'", "1", "-1") & _
                " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & _
                sStartComb & ") *" & NG_DC("k") & AppendColName("BegBal")

            sSql += vbCrLf & ",(" & N2Z("s.ncjcsl") & " * " & _
                SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "s.sf='1'", "1", "-1") & _
                " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & _
                sStartSLComb & ")" & AppendColName("BegQty")

        End If

        sSql += vbCrLf & " from "
        ' slhz is left-joined, so accounts without a quantity row still appear; their quantity
        ' terms fall to the N2Z zero defaults.
        sSql += vbCrLf & " (" & fn_TBName("km.csv", "k")
        sSql += vbCrLf & " inner join " & fn_TBName("hz.csv", "h") & " on k.kmdm=h.kmdm"
        sSql += vbCrLf & ") left join " & fn_TBName("slhz.csv", "s") & " on k.kmdm=s.kmdm"

        sSql += vbCrLf & vbCrLf & " union all" & vbCrLf

        ' Branch for kmxz 3 or 5: ProjCode1 is dqh joined to dwdm (|| on Cate_DBF, + elsewhere)
        ' and ProjCode3 is bmry. The balance is the sum of j minus d times the direction for
        ' months before BegPeriod.
        sSql += vbCrLf & " SELECT k.kmdm"
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
            sSql += vbCrLf & ",d.dqh||d.dwdm"
        Else
            sSql += vbCrLf & ",d.dqh+d.dwdm"
        End If
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",d.bmry"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"

        ' Cate_Access_41 gets a fixed 0 quantity; other providers weight sl by +1 when j is null
        ' and by -1 otherwise.
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Access_41 Then
            sSql += vbCrLf & ",0"
        ElseIf CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
            sSql += vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            sSql += vbCrLf & ",sum(" & _
                SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "d.j is null", "1", " -1") & " * d.sl)"
        End If

        sSql += vbCrLf & " from " & fn_TBName("z_dwwl.csv", "d")
        sSql += vbCrLf & "," & fn_TBName("km.csv", "k")
        sSql += vbCrLf & " where (k.kmxz='3' or k.kmxz='5')"
        sSql += vbCrLf & " and d.mon <'" & CurrentRowItem.BegPeriod & "'"
        sSql += vbCrLf & " and k.kmdm=d.kmdm"


        ' Each distinct dqh, dwdm and bmry under an account gives one result row.
        sSql += vbCrLf & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"

        sSql += vbCrLf & vbCrLf & " union all" & vbCrLf

        ' Branch for kmxz 6: ProjCode2 is the person code xm and ProjCode3 is the bmry of that
        ' person in z_gr.csv. Entries whose xm has no z_gr row are dropped by the join condition.
        sSql += vbCrLf & " SELECT k.kmdm"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",d.xm"
        sSql += vbCrLf & ",e.bmry"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Access_41 Then
            sSql += vbCrLf & ",0"
        ElseIf CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
            sSql += vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            sSql += vbCrLf & ",sum(" & _
                SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "d.j is null", "1", " -1") & " * d.sl)"
        End If

        sSql += vbCrLf & " from " & fn_TBName("z_grwl.csv", "d")
        sSql += vbCrLf & "," & fn_TBName("km.csv", "k")
        sSql += vbCrLf & "," & fn_TBName("z_gr.csv", "e")
        sSql += vbCrLf & " where k.kmxz='6'"
        sSql += vbCrLf & " and d.mon < '" & CurrentRowItem.BegPeriod & "'"
        sSql += vbCrLf & " and k.kmdm=d.kmdm"
        sSql += vbCrLf & " and d.xm=e.dm"
        sSql += vbCrLf & " group by k.kmdm,d.xm,e.bmry"


        sSql += vbCrLf & vbCrLf & " union all" & vbCrLf

        ' Branch for bm='1' accounts outside kmxz 3, 5 and 6: ProjCode3 is the bmhz row's dm. The
        ' balance is built like the first branch but from bmhz's own monthly columns. This branch
        ' is not grouped, so each bmhz row is one result row.
        sSql += vbCrLf & " SELECT d.kmdm"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",d.dm"
        sSql += vbCrLf & ",''"

        Dim sStartComb2 As String = ""
        Dim sStartSLComb2 As String = ""

        For iCount As Integer = 1 To CurrentRowItem.BegPeriod - 1

            sStartComb2 = sStartComb2 & " + " & N2Z("d.jfe" & Format(iCount, "00")) & _
                  " - " & N2Z("d.dfe" & Format(iCount, "00"))

            sStartSLComb2 = sStartSLComb2 & " + " & N2Z("d.ssl" & Format(iCount, "00")) & _
             " - " & N2Z("d.fsl" & Format(iCount, "00"))

        Next

        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then

            sSql += vbCrLf & ",(" & N2Z("d.ncye") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & _
                sStartComb2 & ") *" & NG_DC("k")

            ' Here the quantity sign comes from the account's k.sf rather than from the summary
            ' row.
            sSql += vbCrLf & ",(" & N2Z("d.ncjcsl") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & _
                sStartSLComb2 & ")"


        Else

            sSql += vbCrLf & ",(" & N2Z("d.ncye") & " * " & _
                SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "d.jhd='1'", "1", "-1") & _
                " + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & _
                sStartComb2 & ") *" & NG_DC("k")

            sSql += vbCrLf & ",(" & N2Z("d.ncjcsl") & " * " & _
                SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "k.sf='1'", "1", "-1") & _
                " + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & _
                sStartSLComb2 & ")"

        End If

        sSql += vbCrLf & " from " & fn_TBName("bmhz.csv", "d")
        sSql += vbCrLf & "," & fn_TBName("km.csv", "k")
        sSql += vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSql += vbCrLf & " and k.bm='1'"
        sSql += vbCrLf & " and k.kmdm=d.kmdm"

        sSql += vbCrLf & vbCrLf & " union all" & vbCrLf

        ' Branch for the remaining accounts, those with bm not '1' or null: ProjCode4 is the
        ' project dm, summed from z_proj entries dated before the start period.
        sSql += vbCrLf & " SELECT k.kmdm"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",''"
        sSql += vbCrLf & ",d.dm"

        sSql += vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"

        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
            sSql += vbCrLf & ",sum(decode(d.j,null,1,-1) * d.sl)"
        Else
            sSql += vbCrLf & ",sum(" & _
                SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "d.j is null", "1", " -1") & _
                " * d.sl)"
        End If
        sSql += vbCrLf & " from " & fn_TBName("z_proj.csv", "d")
        sSql += vbCrLf & "," & fn_TBName("km.csv", "k")
        sSql += vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSql += vbCrLf & " and (k.bm<>'1' or k.bm is null)"

        ' The cutoff is the first day of month BegPeriod in CurrentRowItem.Year, so BegPeriod 4
        ' cuts at day 1 of month 4. The literal is written per provider: TO_DATE for Cate_DBF,
        ' CDate for Cate_Access_41 and a plain yyyy-MM-dd string otherwise.
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
            sSql += vbCrLf & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
        ElseIf CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Access_41 Then
            sSql += vbCrLf & " and d.pzrq < CDate('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "')"
        Else
            sSql += vbCrLf & " and d.pzrq < '" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "'"
        End If

        sSql += vbCrLf & " and k.kmdm=d.kmdm"


        sSql += vbCrLf & " group by k.kmdm,d.dm"

        ' The loop appends ",2,3,4,5", giving "Order By 1,2,3,4,5": rows sort by account, then by
        ' each project code.
        sSql += vbCrLf & vbCrLf & " Order By 1"

        For iCount As Integer = 1 To 4
            sSql += vbCrLf & "," & iCount + 1
        Next

        ' For Cate_Access_41 the whole statement, string literals included, is upper-cased before
        ' it is sent.
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Access_41 Then
            sSql = UCase(sSql)
        End If

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSql As String = ""
        For iCount As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            CurrentTransfer.TranData(sSql)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns an SQL expression mapping the voucher's pzlx code to a group label for the scheme in
    ''' iPZTypeID. The schemes are one fixed label, receipt/payment, cash and bank receipt/payment,
    ''' or cash/bank, with unmatched codes falling to the transfer label. Cate_Pervasive gets short
    ''' Latin codes, Cate_Access_41 an iif chain on unqualified pzlx, Cate_DBF decode, and other
    ''' providers CASE. An iPZTypeID matching no case returns an empty string.
    ''' </summary>
    Private Function NG_PZType(ByVal iPZTypeID As Integer) As String
        NG_PZType = ""
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Pervasive Then

            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    NG_PZType = " case "
                    NG_PZType += " when p.pzlx='1' then 'SK'"
                    NG_PZType += " when p.pzlx='2' then 'FK'"
                    NG_PZType += " else 'ZZ'"
                    NG_PZType += " end "
                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType += " when p.pzlx='1' then 'XS' "
                    NG_PZType += " when p.pzlx='2' then 'XF' "
                    NG_PZType += " when p.pzlx='3' then 'YS' "
                    NG_PZType += " when p.pzlx='4' then 'YF' "
                    NG_PZType += " else 'ZZ' "
                    NG_PZType += " end"
                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType += " when p.pzlx='1' then 'XJ' "
                    NG_PZType += " when p.pzlx='2' then 'YH' "
                    NG_PZType += " else 'ZZ' "
                    NG_PZType += " end "

            End Select

        ElseIf CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Access_41 Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    NG_PZType += " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                Case eNGPzType.xianshou
                    NG_PZType += " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                Case eNGPzType.xianyin
                    NG_PZType += " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "

            End Select
        ElseIf CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
            Select Case iPZTypeID

                Case eNGPzType.jiezhang
                    NG_PZType = " '记账' "

                Case eNGPzType.shoufu
                    NG_PZType = " decode(p.pzlx,'1','收款','2','付款','转帐')"
                Case eNGPzType.xianshou
                    NG_PZType = " decode(p.pzlx,'1','现收','2','现付','3','银收','4','银付','转帐')"
                Case eNGPzType.xianyin
                    NG_PZType = " decode(p.pzlx,'1','现金','2','银行','转帐')"

            End Select
        Else

            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " '记账' "
                Case eNGPzType.shoufu
                    NG_PZType = " case "
                    NG_PZType += " when p.pzlx='1' then '收款'"
                    NG_PZType += " when p.pzlx='2' then '付款'"
                    NG_PZType += " else '转帐'"
                    NG_PZType += " end "
                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType += " when p.pzlx='1' then '现收' "
                    NG_PZType += " when p.pzlx='2' then '现付' "
                    NG_PZType += " when p.pzlx='3' then '银收' "
                    NG_PZType += " when p.pzlx='4' then '银付' "
                    NG_PZType += " else '转帐' "
                    NG_PZType += " end"

                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType += " when p.pzlx='1' then '现金' "
                    NG_PZType += " when p.pzlx='2' then '银行' "
                    NG_PZType += " else '转帐' "
                    NG_PZType += " end "

            End Select

        End If
    End Function

    ''' <summary>
    ''' Reads the type column of the pzlx row marked selected = 1 through the account's connection,
    ''' giving -1 as the last argument to Common.FormatValue; TransferVoucher uses the result to
    ''' choose the label scheme.
    ''' </summary>
    Private Function NG_PZTypeID() As Integer
        Dim sFindSql As String = ""

        sFindSql = "Select type "
        sFindSql += " From " & fn_TBName("pzlx")
        sFindSql += " Where selected = 1"

        CurrentRowItem.ItemConn.CommandText = sFindSql
        Return Common.FormatValue(CurrentRowItem.ItemConn.GetValue, Enums.iDataFormat.Number, Nothing, -1)

    End Function

    ''' <summary>
    ''' Unions one SELECT per period from BegPeriod to EndPeriod, each reading that month's
    ''' z_pzNN.csv, so periods 2 to 4 read z_pz02.csv, z_pz03.csv and z_pz04.csv. Except on
    ''' Cate_Access_41, each voucher line is outer-joined to its z_pzxm item rows by pzh, pzlx, id2
    ''' and month.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSql As String = ""
        Dim l_PZTypeID As Long

        l_PZTypeID = NG_PZTypeID()

        sSql = ""

        For iCount As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            ' UNION ALL goes only between SELECTs, so the first period adds no separator.
            If iCount > CurrentRowItem.BegPeriod Then
                sSql = sSql & vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            End If


            sSql = sSql & vbCrLf & " Select NULL" & AppendColName("Flag")
            sSql = sSql & vbCrLf & ",p.pzrq" & AppendColName("MakeDate")

            ' The loop counter becomes a literal IntPeriod column, taken from the file the row was
            ' read from.
            sSql = sSql & vbCrLf & "," & iCount & AppendColName("IntPeriod") '期间

            ' For VchGroup, Cate_Access_41 leaves the value empty and a type other than 5 uses the
            ' NG_PZType expression. Type 5 takes the name mc from pzlxzdy: through the joined
            ' alias t on Cate_DBF, or through a correlated subquery elsewhere.
            If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Access_41 Then
                sSql = sSql & vbCrLf & ",''"
            ElseIf l_PZTypeID <> 5 Then
                sSql = sSql & vbCrLf & "," & NG_PZType(l_PZTypeID)
            ElseIf CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
                sSql = sSql & vbCrLf & ",t.mc"
            Else
                sSql = sSql & vbCrLf & ",(select mc from " & fn_TBName("pzlxzdy.csv") & " where dm=p.pzlx)"
            End If
            sSql = sSql & vbCrLf & "" & AppendColName("VchGroup") '凭证类型
            sSql = sSql & vbCrLf & " ,p.pzh" & AppendColName("GroupNum") '凭证号

            sSql = sSql & vbCrLf & " ,p.fj" & AppendColName("AttachmentCount") '附件
            sSql = sSql & vbCrLf & " ,p.kmdm" & AppendColName("AcctCode") '科目代码
            If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
                sSql += vbCrLf & " ,p.dqh || p.dwdm"
            Else
                sSql += vbCrLf & " ,p.dqh + p.dwdm"
            End If
            sSql = sSql & vbCrLf & "" & AppendColName("ProjCode1")
            sSql = sSql & vbCrLf & " ,p.lxr" & AppendColName("ProjCode2")
            sSql = sSql & vbCrLf & " ,p.bmry" & AppendColName("ProjCode3") '部门人员

            ' Outside Cate_Access_41, ProjCode4 prefers the voucher's own proj and falls back to
            ' x.proj. The amounts below do the reverse, preferring the item row's x.j and x.d over
            ' p.j and p.d.
            If CurrentRowItem.ItemConn.ProviderType <> DataProvider.DbCate.Cate_Access_41 Then
                sSql = sSql & vbCrLf & " ," & N2Z("p.proj", "x.proj")
            Else
                sSql += vbCrLf & " ,p.proj"
            End If


            sSql = sSql & vbCrLf & "" & AppendColName("ProjCode4") '项目
            sSql = sSql & vbCrLf & " ,p.zy" & AppendColName("Summary") '摘要

            If CurrentRowItem.ItemConn.ProviderType <> DataProvider.DbCate.Cate_Access_41 Then
                sSql = sSql & vbCrLf & " ," & N2Z("x.j", "p.j") & AppendColName("DebitBal") '借方
                sSql = sSql & vbCrLf & " ," & N2Z("x.d", "p.d") & AppendColName("CreditBal") '贷方
                If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
                    ' sl goes to the debit quantity only when j is present and to the credit
                    ' quantity only when d is present.
                    sSql = sSql & vbCrLf & " ,decode(p.j,null,0,p.sl)" & AppendColName("DebitQty") '借数量
                    sSql = sSql & vbCrLf & " ,decode(p.d,null,0,p.sl)" & AppendColName("CreditQty") '贷数量
                Else
                    sSql = sSql & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "p.j is null", "0", "p.sl") & AppendColName("DebitQty") '借数量
                    sSql = sSql & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "p.d is null", "0", "p.sl") & AppendColName("CreditQty") '贷数量
                End If
            Else
                sSql = sSql & vbCrLf & " ,p.j" & AppendColName("DebitBal") '借方
                sSql = sSql & vbCrLf & " ,p.d" & AppendColName("CreditBal") '贷方
                sSql = sSql & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "p.j is null", "0", "p.sl") & AppendColName("DebitQty") '借数量
                sSql = sSql & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ItemConn.ProviderType, "p.d is null", "0", "p.sl") & AppendColName("CreditQty") '贷数量


            End If

            sSql = sSql & vbCrLf & " ,p.zdy" & AppendColName("MakeUser")

            ' p.id and x.id are columns 18 and 19 of the ORDER BY, sorting lines within a voucher
            ' by descending id; Cate_Access_41 supplies 0 for x.id because it has no item join.
            sSql += vbCrLf & " ,p.id"

            If CurrentRowItem.ItemConn.ProviderType <> DataProvider.DbCate.Cate_Access_41 Then
                sSql += vbCrLf & " ,x.id"
            Else
                sSql += vbCrLf & " ,0"
            End If

            sSql = sSql & vbCrLf & " From " & fn_TBName("z_pz" & Format(iCount, "00") & ".csv", "p")

            If CurrentRowItem.ItemConn.ProviderType <> DataProvider.DbCate.Cate_Access_41 Then

                ' Cate_DBF uses (+) outer joins on z_pzxm and pzlxzdy, and the month filter is
                ' also marked (+) so unmatched voucher lines survive. Other providers get the same
                ' effect with a LEFT JOIN that puts the month in the ON clause.
                If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_DBF Then
                    sSql = sSql & vbCrLf & "," & fn_TBName("z_pzxm", "x")
                    sSql = sSql & vbCrLf & "," & fn_TBName("pzlxzdy", "t")
                    sSql = sSql & vbCrLf & " where p.pzh=x.pzh(+)"
                    sSql = sSql & vbCrLf & " and p.pzlx=x.pzlx(+)"
                    sSql = sSql & vbCrLf & " and p.id2=x.id2(+)"

                    sSql = sSql & vbCrLf & " and x.mon(+)=" & iCount
                    sSql = sSql & vbCrLf & " and p.pzlx=t.dm(+)"

                Else
                    sSql = sSql & vbCrLf & " left join " & fn_TBName("z_pzxm.csv", "x")
                    sSql = sSql & vbCrLf & " on p.pzh=x.pzh"
                    sSql = sSql & vbCrLf & " and p.pzlx=x.pzlx"
                    sSql = sSql & vbCrLf & " and p.id2=x.id2"
                    sSql = sSql & vbCrLf & " and x.mon=" & iCount
                End If
            End If

        Next
        ' Columns 2, 4 and 5 are MakeDate, VchGroup and GroupNum, so vouchers sort by date, group
        ' and number before the descending ids.
        sSql += vbCrLf & " order by 2,4,5,18 desc,19 desc"

        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Cate_Access_41 Then
            sSql = UCase(sSql)
        End If

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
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
