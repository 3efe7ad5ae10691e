' Adapts one accounting product's SQL Server databases to the LibFinCollect base class: it
' registers table checks, finds the installed program, lists the account-set databases on the
' server, and answers year and period questions from each set's AM_SYSPARAM table. GetAccounts
' returns one FinRowItem per account set, each carrying its own connection, and the year, period
' and transfer methods all query CurrentRowItem.ItemConn and use its Year and period fields. Most
' Transfer methods build one SELECT whose output columns are named through AppendColName and
' return the result of CurrentTransfer.TranData. The auxiliary kinds trader, department, employee,
' goods and project carry the codes 1 to 5, in that order, across the project, account, balance
' and voucher queries.
Imports Core
Imports Core.Enums
Imports Std

''' <summary>
''' Class for Standard Accounts
''' </summary>
Public Class SDCWStdSQL
    Inherits LibFinCollect

    ''' <summary>
    ''' Fills the checker lists that the base class's CheckService holds, one list each for the GL,
    ''' IC, FA and Wage areas. Each Checker pairs a number with a table name. One table can appear
    ''' under several numbers, as AL_SUBJECT does under 104, 105, 106 and 110, and the same number
    ''' is repeated for every table it covers.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' The provider type is set before anything else, because every query here is written in
        ' SQL Server syntax: isnull, convert, cast to varchar and the three-part names db..table.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer
        ' The GL entries follow, grouped by number. Their order is the order in which they are
        ' added to the list.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "AL_SUBJECT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "AA_CRED"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "AA_CREDITEM"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "AL_SUBJECT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "L_TRADER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "L_EMPLOY"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "L_GOODS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "AA_CRED"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "AA_CREDITEM"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "AL_SUBJECT"))
        ' This entry carries an empty table name, unlike its neighbours.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "L_TRADER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "L_DEPARTMENT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "L_EMPLOY"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "L_GOODS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "AL_PROJECT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "L_TRADER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "L_DEPARTMENT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "L_EMPLOY"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "L_GOODS"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "AL_PROJECT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "AA_CRED"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "AA_CREDITEM"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "AL_SUBJECT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "AL_CREDTYPE"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "M_OPERATOR"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "L_TRADER"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "L_DEPARTMENT"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "L_EMPLOY"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "L_GOODS"))
        ' The IC table names are written in lower or mixed case, while the GL names are upper
        ' case. The same table can be listed under different casings, such as l_goodstype under
        ' 201 and 203.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "aa_storebalance"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "aa_billflow"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "l_billtype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "l_trader"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "am_kind"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "l_goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "l_unit"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "m_operator"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "p_purchasedetail"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "p_purchase"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "l_GoodsType"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "l_goodstype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "am_kind"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "l_goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "l_Store"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "l_goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "aa_billflow"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "am_kind"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "l_trader"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "l_goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "l_unit"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "m_operator"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "s_sale"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "s_saledetail"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "l_STORE"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "am_kind"))
        ' The FA entries cover the fixed-asset tables that the FA transfer methods below read:
        ' aa_msfasset, af_fixedasset, al_fatype and al_fadeprmethod.
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "aa_msfasset"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "af_fixedasset"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "al_fatype"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "al_fadeprmethod"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "al_fatype"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "aa_msfasset"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "af_fixedasset"))
        ' Wage gets a single entry with an empty table name.
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns a list that is empty or holds one entry. It is never Nothing, because lst is created
    ''' before the lookup.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim rtn As List(Of SearchParameter) = Nothing

        Dim lst As New List(Of SearchParameter)
        Dim sValue As String
        Dim sGUID As String
        Dim sName As String
        sName = ""
        sValue = ""
        sGUID = ""
        ' Searches the uninstall entries for a display name matching the wildcard pattern. When a
        ' match is found, it fills sName and sGUID through their ByRef parameters.
        Common.GetUninstall("*速达财务*", sName, sGUID)
        ' sName is still empty when nothing matched, so the version lookup is skipped and the list
        ' stays empty.
        If sName <> "" Then
            Common.GetUninstallPropValue(sGUID, "DisplayVersion", sValue)
            ' The label is the display name, then " V", then the DisplayVersion value. An empty
            ' version leaves the label ending in " V".
            lst.Add(New SearchParameter(sName & " V" & sValue, ""))
        End If

        rtn = lst

        Return rtn
    End Function

    ''' <summary>
    ''' Builds the account-set list. In single mode the set names come from the ACCSET table of one
    ''' catalogue database. In network mode they come from the databases that
    ''' SQLOperator.GetDataBases reports for the table list AM_SYSPARAM and aa_cred. Either way,
    ''' each row becomes a FinRowItem with a sequential code, its own connection to the set's
    ''' database, and start and current year and month values. The result is an empty list, never
    ''' Nothing, when nothing is found.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of FinRowItem)
        Dim rtn As List(Of FinRowItem) = Nothing

        Dim lst As New List(Of FinRowItem)
        Dim dblist As DataProvider
        Dim dt As Object

        Dim sSQL As String = ""
        ' MainConn is replaced by a provider pointed at the master database, because sysdatabases
        ' and the cross-database queries below are run from there. MainConn stays pointed at
        ' master after this method returns.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.NewTreeByObjects, "master")
        ' The single and network branches differ in where the database names come from and in
        ' which column supplies the company name.
        If AccountLoadCate = Std.StdEnum.LoadCate.SDCWSingle Then

            '单机版
            sSQL = "select name "
            sSQL += ControlChars.NewLine & " from sysdatabases"
            ' The comparison uses upper(name), so the catalogue database is found whatever its
            ' case. At most one row can come back.
            sSQL += ControlChars.NewLine & " where upper(name) = 'SDCW5008_CWACCSET'"
            sSQL += ControlChars.NewLine & " order by name"
            CurrentMainConfig.MainConn.CommandText = sSQL
            dt = CurrentMainConfig.MainConn.GetDataTable()
            If Not Common.CheckEmpty(dt) Then

                sSQL = ""
                Dim i As Integer
                For i = 0 To dt.Rows.Count() - 1
                    If i <> 0 Then
                        sSQL += ControlChars.NewLine & ControlChars.NewLine & " Union All " & ControlChars.NewLine
                    End If
                    ' This line cuts the last 8 characters off the catalogue database name and
                    ' puts what is left in front of each ACCSET NAME, which yields the database
                    ' name of that set. For the 17-character name matched above, 17 - 8 = 9
                    ' characters remain. The i <> 0 check above adds Union All only between
                    ' blocks, not before the first one.
                    sSQL += ControlChars.NewLine & " select '" & Mid(CStr(dt.Rows(i).item(0)), 1, Len(dt.Rows(i).item(0)) - 8) & "' + NAME "
                    ' Sets marked deleted (DELFLAG '1') are still listed; a marker is added to the
                    ' display name.
                    sSQL += ControlChars.NewLine & ", NAME + case when DELFLAG='1' then '(已删除)' else '' end "
                    sSQL += ControlChars.NewLine & ", CORPNAME"
                    sSQL += ControlChars.NewLine & " from " & dt.Rows(i).item(0) & ".dbo.ACCSET "
                Next
                ' This ordering fixes the row order, and the row order sets the codes assigned
                ' below. Sorting by database name keeps each set's code stable between calls, as
                ' long as no set is added or removed.
                sSQL += ControlChars.NewLine & " order by 1"
                CurrentMainConfig.MainConn.CommandText = sSQL

                dt = CurrentMainConfig.MainConn.GetDataTable()
                For i = 0 To dt.Rows.Count() - 1
                    ' Each account set gets a new provider aimed at its own database, taken from
                    ' column 0, while MainConn stays on master.
                    dblist = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.NewTreeByObjects, dt.Rows(i).Item(0))

                    Dim fsc As New FinRowItem
                    ' The code is the zero-based row index padded to three digits, so the first
                    ' set gets "000" and the thirteenth gets "012".
                    fsc.Code = Format(i, "000")
                    fsc.Name = dt.Rows(i).Item(1)
                    fsc.CompanyName = dt.Rows(i).Item(2)

                    fsc.ExpPara.Add("DBName", dt.Rows(i).Item(0))
                    ' Fills the four AcctInfo fields through ByRef arguments from the set's
                    ' AM_SYSPARAM table. Fields whose parameter is missing stay at 0.
                    OnGetKingDeeOption(dblist, fsc.AcctInfo_UseYear, fsc.AcctInfo_UseMonth, fsc.AcctInfo_CurrentYear, fsc.AcctInfo_CurrentMonth)
                    fsc.ItemConn = dblist

                    lst.Add(fsc)
                Next i
            End If

        Else
            '网络版
            dt = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "aa_cred,AM_SYSPARAM")
            If Not Common.CheckEmpty(dt) Then
                ' Keeps only the rows whose COL1 starts with the SDCW5008 prefix. The filter runs
                ' only when a table came back.
                dt = (New DataView(dt, "COL1 like 'SDCW5008%'", "", DataViewRowState.CurrentRows)).ToTable
            End If
            If Not Common.CheckEmpty(dt) Then
                sSQL = ""
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    ' Names containing "Template" are skipped. String.Contains is case-sensitive,
                    ' so "template" in lower case is not skipped.
                    If dt.rows(i).item(0).ToString.Contains("Template") Then
                        Continue For
                    End If
                    If sSQL <> "" Then
                        sSQL += ControlChars.NewLine & " union all "
                    End If

                    ' Checking whether sSQL is empty, rather than checking i, keeps "union all"
                    ' out of the front of the query even when the first rows were skipped.
                    sSQL += ControlChars.NewLine & "Select '" & dt.rows(i).item(0)
                    sSQL += "',(select DATAVALUE "
                    ' The company name is a scalar subquery against that database's AM_SYSPARAM.
                    ' It yields NULL when no COMPANYNAME row exists, and the query fails if more
                    ' than one row matches.
                    sSQL += ControlChars.NewLine & " from [" & dt.rows(i).item(0) & "]..AM_SYSPARAM"
                    sSQL += ControlChars.NewLine & " WHERE upper(NAME)='COMPANYNAME')"
                Next
                If sSQL <> "" Then
                    sSQL += ControlChars.NewLine & " order by 1"
                End If
                ' Unlike the single branch, this one reads only two columns, so Name and
                ' CompanyName below are both taken from column 1.
                CurrentMainConfig.MainConn.CommandText = sSQL

                dt = CurrentMainConfig.MainConn.GetDataTable()
                If Not Common.CheckEmpty(dt) Then
                    For i = 0 To dt.Rows.Count - 1
                        dblist = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.NewTreeByObjects, dt.Rows(i).Item(0))

                        Dim fsc As New FinRowItem
                        fsc.Code = Format(i, "000")
                        fsc.Name = dt.Rows(i).Item(1)
                        fsc.CompanyName = dt.Rows(i).Item(1)

                        fsc.ExpPara.Add("DBName", dt.Rows(i).Item(0))
                        ' The same parameter lookup as in the single branch, run against this
                        ' set's own connection.
                        OnGetKingDeeOption(dblist, fsc.AcctInfo_UseYear, fsc.AcctInfo_UseMonth, fsc.AcctInfo_CurrentYear, fsc.AcctInfo_CurrentMonth)
                        fsc.ItemConn = dblist
                        lst.Add(fsc)
                    Next i
                End If

            End If
        End If


        rtn = lst

        Return rtn
    End Function


    ''' <summary>
    ''' Reads the four start and current period parameters of one account set and returns them
    ''' through the ByRef arguments. Only the caller's provider is used; the shared configuration is
    ''' not touched.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        ' The outputs are zeroed first, so an empty result or an absent parameter returns 0 rather
        ' than whatever value the caller passed in.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0

        ' upper(NAME) appears both in the filter and in the second output column, so the Select
        ' Case below can match upper-case labels whatever case the stored names use.
        db.CommandText = "Select DATAVALUE, upper(NAME) from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'or upper(NAME)='STARTMONTH' or upper(NAME)='CURRACCYEAR' or upper(NAME)='CURRACCMONTH' "
        Dim dt As DataTable = db.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Sub
        ' Values are matched to the outputs by parameter name, so row order does not matter and
        ' a missing row leaves its output at 0.
        For Each dr As DataRow In dt.Rows
            ' Rows whose name matches none of the four cases are ignored. If a name appears twice,
            ' the later row wins.
            Select Case CStr(Common.FormatValue(dr(1), iDataFormat.Str, Nothing, -1))
                Case "STARTYEAR" : FStartYear = CInt(Common.FormatValue(dr(0), iDataFormat.Int, Nothing, -1))
                Case "STARTMONTH" : FStartPeriod = CInt(Common.FormatValue(dr(0), iDataFormat.Int, Nothing, -1))
                Case "CURRACCYEAR" : FCurrYear = CInt(Common.FormatValue(dr(0), iDataFormat.Int, Nothing, -1))
                Case "CURRACCMONTH" : FCurrPeriod = CInt(Common.FormatValue(dr(0), iDataFormat.Int, Nothing, -1))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Sends Sql through MainConn.Execute and returns True only when Execute gives back an empty
    ''' string. Any other return value gives False. This replaces MainConn's current CommandText.
    ''' </summary>
    Private Function fn_Check(ByVal Sql As String) As Boolean
        fn_Check = False
        CurrentMainConfig.MainConn.CommandText = Sql
        ' The result is compared with "" by string equality, so the outcome rests entirely on what
        ' Execute returns.
        If CurrentMainConfig.MainConn.Execute = "" Then
            fn_Check = True
        End If
    End Function

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every year from the set's start year through its current year, inclusive. For
    ''' example, a start year S with a current year of S + 2 gives three entries. The method returns
    ''' Nothing when STARTYEAR is absent or not positive, and an empty list when the current year is
    ''' below the start year.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim rtn As List(Of Integer) = Nothing

        Dim lst As New List(Of Integer)
        Dim iCurrYear As Integer
        Dim iStartYear As Integer

        ' STARTYEAR is read with its own query here, while CURRACCYEAR goes through SD_Option.
        ' Both read the same AM_SYSPARAM table on CurrentRowItem.ItemConn.
        Dim Sql As String = " Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'"
        CurrentRowItem.ItemConn.CommandText = Sql
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        If Not Common.CheckEmpty(dt) Then
            iStartYear = CInt(Common.FormatValue(dt.Rows(0).Item(0), iDataFormat.Int, Nothing, -1))
            ' This is only evaluated when STARTYEAR was found. Otherwise iCurrYear keeps its
            ' default of 0.
            iCurrYear = CInt(Common.FormatValue(SD_Option("CURRACCYEAR"), iDataFormat.Int, Nothing, -1))
        End If

        ' Returns rtn while it is still Nothing, not the empty lst. Callers therefore get Nothing
        ' rather than an empty list for an unusable start year.
        If iStartYear <= 0 Then Return rtn
        ' The loop does not run when iCurrYear is below iStartYear, which leaves lst empty.
        For i As Integer = iStartYear To iCurrYear
            lst.Add(i)
        Next

        rtn = lst

        Return rtn
    End Function

    ''' <summary>
    ''' Reads one AM_SYSPARAM value by name from CurrentRowItem.ItemConn. It returns "" when no row
    ''' comes back, and returns the first row when several match. The key is upper-cased to match
    ''' upper(NAME), so "MainVer" and "MAINVER" find the same row. Calling it replaces
    ''' ItemConn.CommandText, so a caller must not count on a command text set before the call.
    ''' </summary>
    Private Function SD_Option(ByVal str As String) As String
        Dim dt As DataTable
        Dim Sql As String
        ' The key is placed into the statement text directly between quotes.
        Sql = "Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='" & UCase(str) & "'"
        CurrentRowItem.ItemConn.CommandText = Sql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        ' An empty or missing table gives "" rather than an exception. A caller that formats the
        ' result as an integer then gets whatever FormatValue returns for an empty string.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            Return ""
        Else
            Return (CStr(dt.Rows(0).Item(0)))
        End If
    End Function

    ''' <summary>
    ''' Returns the periods open in CurrentRowItem.Year. In the start year they run from the set's
    ''' first month to 12; in later years they run from 1 to 12. A year outside the range from start
    ''' year to current year returns Nothing.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim rtn As List(Of Integer) = Nothing

        Dim lst As New List(Of Integer)
        Dim iCurrYear As Integer
        Dim iStartYear As Integer
        Dim iUseYear As Integer

        ' The start year is taken from AM_SYSPARAM here, but the first month below comes from the
        ' AcctInfo_UseMonth value that GetAccounts stored on the row item.
        iStartYear = CInt(Common.FormatValue(SD_Option("STARTYEAR"), iDataFormat.Int, Nothing, -1))
        iCurrYear = CInt(Common.FormatValue(SD_Option("CURRACCYEAR"), iDataFormat.Int, Nothing, -1))
        iUseYear = CurrentRowItem.Year

        ' OrElse stops at the first true test. Either bound failing returns Nothing, not an empty
        ' list.
        If iUseYear < iStartYear OrElse iUseYear > iCurrYear Then Return rtn

        ' Only the start year is cut short: with a start month of 7, the list is 7 through 12.
        ' Every later year, including the current one, gets all twelve months, whatever the
        ' current month is.
        If iStartYear = iUseYear Then
            For i As Integer = CurrentRowItem.AcctInfo_UseMonth To 12
                lst.Add(i)
            Next
        Else
            For i As Integer = 1 To 12
                lst.Add(i)
            Next
        End If


        rtn = lst

        Return rtn
    End Function

    ''' <summary>
    ''' Passes the query from the base class's GetDefineData straight to the transfer, with nothing
    ''' specific to this source.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    ''' <summary>
    ''' Sends the base class's period query, built for a yearly period type with 0 as the second
    ''' argument.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim rtn As Boolean = False

        ' The result of TranData is returned directly.
        rtn = CurrentTransfer.TranData(GetPeriodSQL(Core.Enums.ePeriodType.Year, 0))

        Return rtn
    End Function

    ''' <summary>
    ''' Lists every auxiliary item as a one-level, detail project under its kind code: 1 trader, 2
    ''' department, 3 employee, 4 goods and 5 project. These are the same codes that
    ''' TransferProjectType defines and that TransferAccount flags.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        ' Only the first SELECT of a UNION names the columns, so AppendColName is applied here
        ' alone. Every later block must keep the same column count and order.
        sSQL = "Select '1'" & AppendColName("ProjTypeCode")
        ' Each code and name is cast to varchar(40) so the union columns share one type.
        ' Department and project keys are IDs while the other kinds have CODE columns.
        sSQL += ControlChars.NewLine & "," & SD_Cast("CODE") & AppendColName("ProjCode")
        sSQL += ControlChars.NewLine & "," & SD_Cast("NAME") & AppendColName("ProjName")
        sSQL += ControlChars.NewLine & ",''" & AppendColName("ProjParentCode")
        sSQL += ControlChars.NewLine & " ,1" & AppendColName("ProjLevel") '--ProjLevel
        sSQL += ControlChars.NewLine & " ,1" & AppendColName("ProjIsDetail") '--ProjIsDetail
        sSQL += ControlChars.NewLine & " From L_TRADER  "

        ' union all keeps duplicates, so two kinds sharing a code still give separate rows; the
        ' kind code in column 1 tells them apart.
        sSQL += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSQL += ControlChars.NewLine & " Select '2'"
        sSQL += ControlChars.NewLine & "," & SD_Cast("DEPARTMENTID")
        sSQL += ControlChars.NewLine & "," & SD_Cast("NAME")
        sSQL += ControlChars.NewLine & ",''"
        sSQL += ControlChars.NewLine & " ,1"
        sSQL += ControlChars.NewLine & " ,1"
        sSQL += ControlChars.NewLine & " From L_DEPARTMENT"

        sSQL += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSQL += ControlChars.NewLine & " Select '3'"
        sSQL += ControlChars.NewLine & "," & SD_Cast("CODE")
        sSQL += ControlChars.NewLine & "," & SD_Cast("NAME")
        sSQL += ControlChars.NewLine & ",'',1,1"
        sSQL += ControlChars.NewLine & " From L_EMPLOY"

        sSQL += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSQL += ControlChars.NewLine & " Select '4'"
        sSQL += ControlChars.NewLine & "," & SD_Cast("CODE")
        sSQL += ControlChars.NewLine & "," & SD_Cast("NAME")
        sSQL += ControlChars.NewLine & ",'',1,1"
        sSQL += ControlChars.NewLine & " From L_GOODS"

        sSQL += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSQL += ControlChars.NewLine & " Select '5'"
        sSQL += ControlChars.NewLine & "," & SD_Cast("PROJECTID")
        sSQL += ControlChars.NewLine & "," & SD_Cast("NAME")
        sSQL += ControlChars.NewLine & ",'',1,1"
        sSQL += ControlChars.NewLine & " From AL_PROJECT"

        ' Sorting by kind and then by code groups the projects under their types.
        sSQL += ControlChars.NewLine & ControlChars.NewLine & " Order by 1,2"


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Emits one type row for each auxiliary kind. Because each block selects a distinct constant
    ''' from its table, a kind appears only when its table has at least one row, and an empty table
    ''' drops that type entirely.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        ' The query starts with a newline because it is built with += from an empty string. The
        ' leading whitespace is harmless to SQL Server.
        sSQL += ControlChars.NewLine & " SELECT distinct '1'" & AppendColName("ProjTypeCode")
        sSQL += ControlChars.NewLine & ",'往来核算'" & AppendColName("ProjTypeName")
        sSQL += ControlChars.NewLine & " FROM L_TRADER"
        sSQL += ControlChars.NewLine & " union all "
        sSQL += ControlChars.NewLine & " SELECT distinct '2','部门核算'"
        sSQL += ControlChars.NewLine & " FROM L_DEPARTMENT "
        sSQL += ControlChars.NewLine & " union all "
        sSQL += ControlChars.NewLine & " SELECT distinct '3','人员核算'"
        sSQL += ControlChars.NewLine & " FROM L_EMPLOY "
        sSQL += ControlChars.NewLine & " union all "
        sSQL += ControlChars.NewLine & " SELECT distinct '4','产品核算'"
        sSQL += ControlChars.NewLine & " FROM L_GOODS "
        sSQL += ControlChars.NewLine & " union all "
        sSQL += ControlChars.NewLine & " SELECT distinct '5','项目核算'"
        sSQL += ControlChars.NewLine & " FROM AL_PROJECT "
        sSQL += ControlChars.NewLine & " ORDER BY 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Wraps a column expression or literal in cast(... as varchar(40)), so mixed numeric and text
    ''' columns line up in unions. Values longer than 40 characters are cut to fit the cast.
    ''' </summary>
    Private Function SD_Cast(ByVal sFeild As String) As String
        Return "cast(" & sFeild & " as varchar(40))"
    End Function

    ''' <summary>
    ''' Maps each AL_SUBJECT row to an account with its direction and up to five auxiliary-kind
    ''' slots, one per kind in the fixed order 1 to 5.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT distinct SUBCODE" & AppendColName("AcctCode")
        sSQL += ControlChars.NewLine & "," & "name" & AppendColName("AcctName")
        ' The first character of the subject code serves as the category, so code 1001 gives
        ' category 1.
        sSQL += ControlChars.NewLine & "," & "left(SUBCODE,1) " & AppendColName("AcctCate")
        ' This maps a 0/1 debit flag to -1/+1. isdebit 1 gives 1 * 2 - 1 = 1, and isdebit 0 gives
        ' -1.
        sSQL += ControlChars.NewLine & "," & "isdebit * 2 - 1 " & AppendColName("AcctDC")
        ' The five flags are added together, so the count equals the number of kinds enabled. This
        ' holds only while each flag is 0 or 1. A subject with TOTRADER and TOEMP set gets a count
        ' of 2.
        sSQL += ControlChars.NewLine & "," & "TOTRADER + TODEPARTMENT + TOEMP + TOGOODS + TOPROJECT" & AppendColName("AcctProjCount")
        ' Each slot keeps its position: that same subject gets '1' in slot 1, '3' in slot 3, and
        ' '' in the other three slots.
        sSQL += ControlChars.NewLine & "," & "case when TOTRADER =1 then '1' else '' end" & AppendColName("AcctProjTypeCode1")
        sSQL += ControlChars.NewLine & "," & "case when TODEPARTMENT =1 then '2' else '' end" & AppendColName("AcctProjTypeCode2")
        sSQL += ControlChars.NewLine & "," & "case when TOEMP =1 then '3' else '' end" & AppendColName("AcctProjTypeCode3")
        sSQL += ControlChars.NewLine & "," & "case when TOGOODS =1 then '4' else '' end" & AppendColName("AcctProjTypeCode4")
        sSQL += ControlChars.NewLine & "," & "case when TOPROJECT =1 then '5' else '' end" & AppendColName("AcctProjTypeCode5")
        sSQL += ControlChars.NewLine & " FROM AL_SUBJECT"


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Builds opening balances for the first requested period from every voucher line dated before
    ''' it. The first half of the union gives parent (non-detail) accounts summed across all their
    ''' child codes, with blank project codes. The second half gives each posted subject broken down
    ''' by its auxiliary values. Balances are signed by the account's direction, so a normal-side
    ''' balance comes out positive.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""

        ' Only this first SELECT carries AppendColName. The second union block relies on matching
        ' column positions.
        sSQL = "select p.subCode" & AppendColName("AcctCode")
        For i As Integer = 1 To 5
            ' The parent rows have no auxiliary breakdown, so all five ProjCode columns are empty
            ' strings cast to varchar(40), the same type as the detail rows.
            sSQL += ControlChars.NewLine & "," & SD_Cast("''")
            Select Case i
                Case 1
                    sSQL += ControlChars.NewLine & AppendColName("ProjCode1")
                Case 2
                    sSQL += ControlChars.NewLine & AppendColName("ProjCode2")
                Case 3
                    sSQL += ControlChars.NewLine & AppendColName("ProjCode3")
                Case 4
                    sSQL += ControlChars.NewLine & AppendColName("ProjCode4")
                Case 5
                    sSQL += ControlChars.NewLine & AppendColName("ProjCode5")
            End Select
        Next
        ' A debit account (isdebit 1) gives debit - credit as is, while a credit account flips the
        ' sign. For example, debits of 500 and credits of 200 give 300 on a debit account and -300
        ' on a credit account.
        sSQL += ControlChars.NewLine & "," & "Sum((p.isdebit*2-1)*(B.debit-B.credit))" & AppendColName("BegBal")
        ' TODEBIT picks the side of the quantity: 1 adds the quantity and 0 subtracts it. A NULL
        ' quantity counts as 0, and the account direction then signs the total the same way as the
        ' amount.
        sSQL += ControlChars.NewLine & "," & "Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))" & AppendColName("BegQty")
        sSQL += ControlChars.NewLine & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        sSQL += ControlChars.NewLine & " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
        sSQL += ControlChars.NewLine & " ,AL_SUBJECT p "
        ' credyearmonth is compared as a string against the four-digit year followed by the
        ' two-digit period. Period 3 becomes the year followed by 03, which excludes that month
        ' and later ones. Padding both parts keeps the string order the same as the calendar
        ' order.
        sSQL += ControlChars.NewLine & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
        sSQL += ControlChars.NewLine & " and ( p.isdetail=0 "
        sSQL += ControlChars.NewLine & ")"
        ' A parent matches every subject whose code starts with its own code, so 1001 rolls into a
        ' parent coded 1 or 10. A parent row appears only when at least one child has lines before
        ' the cutoff.
        sSQL += ControlChars.NewLine & " and s.subCode like p.subCode + '%'"
        sSQL += ControlChars.NewLine & " Group By p.subCode"

        sSQL += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        ' The detail half groups by subject and all five auxiliary values. A subject without
        ' auxiliaries gives NULL codes and collapses into one row. Department and project are
        ' emitted as raw IDs, matching the codes TransferProject emits for those kinds.
        sSQL += ControlChars.NewLine & " select S.subCode"
        sSQL += ControlChars.NewLine & "," & SD_Cast("t.code")
        sSQL += ControlChars.NewLine & "," & SD_Cast("b.DEPARTMENTID")
        sSQL += ControlChars.NewLine & "," & SD_Cast("e.code")
        sSQL += ControlChars.NewLine & "," & SD_Cast("g.code")
        sSQL += ControlChars.NewLine & "," & SD_Cast("b.PROJECTID")
        sSQL += ControlChars.NewLine & ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
        sSQL += ControlChars.NewLine & ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"
        sSQL += ControlChars.NewLine & " From AA_CRED M "
        sSQL += ControlChars.NewLine & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        sSQL += ControlChars.NewLine & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
        sSQL += ControlChars.NewLine & " Left join L_TRADER T on B.TRADERID=T.TRADERID"
        sSQL += ControlChars.NewLine & " Left join L_EMPLOY E on B.EMPID = E.EMPID"
        sSQL += ControlChars.NewLine & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
        ' This uses the same cutoff as the parent half, so both halves describe the same opening
        ' date.
        sSQL += ControlChars.NewLine & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
        sSQL += ControlChars.NewLine & " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
        sSQL += ControlChars.NewLine & " ORDER BY 1"


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends one cumulative balance query for each period from BegPeriod through EndPeriod, each
    ''' covering only the parent (non-detail) accounts. A range of 1 to 3 issues three queries with
    ''' cutoffs at periods 01, 02 and 03.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""
        ' The loop does not run when EndPeriod is below BegPeriod, and the method then returns
        ' True without sending anything.
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = "select p.subCode" & AppendColName("Code")
            sSQL += ControlChars.NewLine & "," & " " & CStr(i) & AppendColName("IntPeriod")
            sSQL += ControlChars.NewLine & "," & "Sum((p.isdebit*2-1)*(B.debit-B.credit))" & AppendColName("BegBal")
            sSQL += ControlChars.NewLine & "," & "Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))" & AppendColName("BegQty")
            sSQL += ControlChars.NewLine & " ," & "sum(B.debit)" & AppendColName("DebitBal")
            sSQL += ControlChars.NewLine & " ," & "sum(B.credit)" & AppendColName("CreditBal")
            sSQL += ControlChars.NewLine & " ," & "0" & AppendColName("DebitQty")
            sSQL += ControlChars.NewLine & " ," & "0" & AppendColName("CreditQty")
            sSQL += ControlChars.NewLine & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += ControlChars.NewLine & " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
            sSQL += ControlChars.NewLine & " ,AL_SUBJECT p "
            ' Each cutoff excludes period i itself, so the row tagged IntPeriod i holds the
            ' balance at the start of i. DebitBal and CreditBal above use the same filter and sum
            ' all earlier lines too.
            sSQL += ControlChars.NewLine & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(i, "00") & "'"
            sSQL += ControlChars.NewLine & " and ( p.isdetail=0 "
            sSQL += ControlChars.NewLine & ")"
            sSQL += ControlChars.NewLine & " and s.subCode like p.subCode + '%'"
            sSQL += ControlChars.NewLine & " Group By p.subCode"

            ' The first period's call uses the one-argument TranData, and every later period
            ' passes True as a second argument. The order of the calls therefore matters to the
            ' transfer.
            If i = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(sSQL) Then Return False
            Else
                If Not CurrentTransfer.TranData(sSQL, True) Then Return False
            End If
        Next

        ' This returns False as soon as a TranData call fails, otherwise True.
        Return True
    End Function

    ''' <summary>
    ''' Exports every voucher line dated within the requested periods, one row per AA_CREDITEM line
    ''' joined to its header, subject, voucher type, auxiliaries and writer.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT m.credid" & AppendColName("Flag")
        sSQL += ControlChars.NewLine & "," & "m.BILLDATE" & AppendColName("MakeDate")
        ' The period number is the last two characters of credyearmonth, so a value ending in 07
        ' gives period 07.
        sSQL += ControlChars.NewLine & "," & "right(m.CREDYEARMONTH,2)" & AppendColName("IntPeriod")
        sSQL += ControlChars.NewLine & "," & "L.NAME" & AppendColName("VchGroup")
        sSQL += ControlChars.NewLine & "," & "M.CREDNO" & AppendColName("GroupNum")
        sSQL += ControlChars.NewLine & "," & "M.ORIGINBILLNO" & AppendColName("AttachmentCount")
        sSQL += ControlChars.NewLine & "," & "S.SUBCODE" & AppendColName("AcctCode")
        sSQL += ControlChars.NewLine & "," & SD_Cast("t.code") & AppendColName("ProjCode1")
        sSQL += ControlChars.NewLine & "," & SD_Cast("b.DEPARTMENTID") & AppendColName("ProjCode2")
        sSQL += ControlChars.NewLine & "," & SD_Cast("e.code") & AppendColName("ProjCode3")
        sSQL += ControlChars.NewLine & "," & SD_Cast("g.code") & AppendColName("ProjCode4")
        sSQL += ControlChars.NewLine & "," & SD_Cast("b.PROJECTID") & AppendColName("ProjCode5")
        sSQL += ControlChars.NewLine & "," & "B.BRIEF" & AppendColName("Summary")
        sSQL += ControlChars.NewLine & "," & "B.debit" & AppendColName("DebitBal")
        sSQL += ControlChars.NewLine & "," & "B.credit" & AppendColName("CreditBal")
        ' Quantity goes to one side only: TODEBIT 1 puts it in DebitQty and leaves CreditQty at 0,
        ' and TODEBIT 0 does the reverse. A NULL quantity gives NULL on both sides.
        sSQL += ControlChars.NewLine & "," & "B.TODEBIT * B.QUANTITY" & AppendColName("DebitQty")
        sSQL += ControlChars.NewLine & "," & "(1 - B.TODEBIT) * B.QUANTITY" & AppendColName("CreditQty")
        sSQL += ControlChars.NewLine & "," & "o.OPNAME" & AppendColName("MakeUser")
        sSQL += ControlChars.NewLine & " From AA_CRED M  "
        sSQL += ControlChars.NewLine & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        sSQL += ControlChars.NewLine & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID"
        sSQL += ControlChars.NewLine & " Left Join AL_CREDTYPE L on M.CREDTYPEID = L.CREDTYPEID"
        sSQL += ControlChars.NewLine & " Left join L_TRADER T on B.TRADERID=T.TRADERID"
        sSQL += ControlChars.NewLine & " Left join L_EMPLOY E on B.EMPID = E.EMPID"
        sSQL += ControlChars.NewLine & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
        sSQL += ControlChars.NewLine & " Left join M_OPERATOR o on M.WRITERID=O.OPID"

        ' The range is inclusive on BILLDATE, using the first day of BegPeriod and the last day of
        ' EndPeriod from Common. Both dates are quoted and left to SQL Server's string-to-date
        ' conversion.
        sSQL += ControlChars.NewLine & " Where m.BILLDATE between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "'"
        sSQL += ControlChars.NewLine & " and '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "'"
        ' Sorting by voucher ID and then item number keeps each voucher's lines together and in
        ' entry order.
        sSQL += ControlChars.NewLine & " order by M.CREDID,B.itemno"

        Return CurrentTransfer.TranData(sSQL)
    End Function

#Region "进销存"

    ''' <summary>
    ''' Exports goods categories from l_GoodsType as a flat, code-ordered list.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT code" & AppendColName("ICCode")
        sSQL += ControlChars.NewLine & "," & "name " & AppendColName("ICName")
        sSQL += ControlChars.NewLine & " From l_GoodsType "
        sSQL += ControlChars.NewLine & " Order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Builds a list of am_kind rows, the same rows whose ID TransferICItem reports as ICTypeCode.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT id" & AppendColName("ICTypeCode")
        sSQL += ControlChars.NewLine & "," & "name " & AppendColName("ICTypeName")
        sSQL += ControlChars.NewLine & " From am_kind "
        ' This is the same kind filter that TransferICItem's ICTypeCode subquery uses.
        sSQL += ControlChars.NewLine & " where kind =104 "
        sSQL += ControlChars.NewLine & " Order by 1"

        sSQL = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports goods with category, type, model, unit and prices. The unit join is an inner join,
    ''' so goods with no matching unit row are left out. Both branches produce the same column list.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""
        ' A missing MainVer reads as 0. With version 3, unit and prices come from the base unit
        ' row in l_goodsunit (unittype 0). Otherwise they come from l_unit and the goods row.
        If Val(SD_Option("MainVer")) = 3 Then
            sSQL = "SELECT code" & AppendColName("ICItemCode")
            sSQL += ControlChars.NewLine & "," & "name" & AppendColName("ICItemName")
            sSQL += ControlChars.NewLine & "," & "(select code from l_goodstype where gdtypeid = o.gdtypeid)" & AppendColName("ICCateCode")
            sSQL += ControlChars.NewLine & "," & "(select id from am_kind where kind=104 and id = o.kind )" & AppendColName("ICTypeCode")
            sSQL += ControlChars.NewLine & "," & "specs" & AppendColName("ICItemModel")
            sSQL += ControlChars.NewLine & "," & "u.unitname" & AppendColName("ICItemUnit")
            sSQL += ControlChars.NewLine & "," & "0" & AppendColName("PlanPrice")
            sSQL += ControlChars.NewLine & "," & "u.sprice" & AppendColName("SalePrice")
            sSQL += ControlChars.NewLine & "," & "u.pprice" & AppendColName("BuyPrice")
            ' costtype maps to PriceFlag as 1 to 3, 2 to 6, 3 to 2 and 4 to 4. Any other value,
            ' including NULL, falls to 2.
            sSQL += ControlChars.NewLine & ",case when costtype=1 then 3"
            sSQL += ControlChars.NewLine & " when costtype=2 then 6"
            sSQL += ControlChars.NewLine & " when costtype=3 then 2"
            sSQL += ControlChars.NewLine & " when costtype=4 then 4"
            sSQL += ControlChars.NewLine & " else 2 end" & AppendColName("PriceFlag")
            sSQL += ControlChars.NewLine & " FROM l_goods o"
            ' Only the unittype 0 row is joined, so each goods item gives one row as long as it
            ' has exactly one such unit row.
            sSQL += ControlChars.NewLine & " inner join l_goodsunit u on u.goodsid=o.goodsid and u.unittype=0 "
        Else
            sSQL = "SELECT code" & AppendColName("ICItemCode")
            sSQL += ControlChars.NewLine & "," & "o.name" & AppendColName("ICItemName")
            sSQL += ControlChars.NewLine & "," & "(select code from l_goodstype where gdtypeid = o.gdtypeid)" & AppendColName("ICCateCode")
            sSQL += ControlChars.NewLine & "," & "(select id from am_kind where kind=104 and id = o.kind )" & AppendColName("ICTypeCode")
            sSQL += ControlChars.NewLine & "," & "specs" & AppendColName("ICItemModel")
            sSQL += ControlChars.NewLine & "," & "u.name" & AppendColName("ICItemUnit")
            sSQL += ControlChars.NewLine & "," & "0" & AppendColName("PlanPrice")
            sSQL += ControlChars.NewLine & "," & "o.sprice" & AppendColName("SalePrice")
            sSQL += ControlChars.NewLine & "," & "o.pprice" & AppendColName("BuyPrice")
            sSQL += ControlChars.NewLine & ",case when costtype=1 then 3"
            sSQL += ControlChars.NewLine & " when costtype=2 then 6"
            sSQL += ControlChars.NewLine & " when costtype=3 then 2"
            sSQL += ControlChars.NewLine & " when costtype=4 then 4"
            sSQL += ControlChars.NewLine & " else 2 end" & AppendColName("PriceFlag")
            sSQL += ControlChars.NewLine & " FROM l_goods o"
            ' Here the unit and prices come from l_unit and the goods row itself, rather than from
            ' a per-goods unit table.
            sSQL += ControlChars.NewLine & " inner join l_unit u on u.unitid=o.unitid "
        End If


        sSQL += ControlChars.NewLine & " Order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports warehouses, using STOREID as the stock code.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT STOREID" & AppendColName("ICStockCode")
        sSQL += ControlChars.NewLine & "," & "name " & AppendColName("ICStockName")
        sSQL += ControlChars.NewLine & "FROM l_STORE   Order by 1 "


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Derives business types from the bill flow actually recorded, not from the full l_billtype
    ''' list, so unused bill types do not appear.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""

        sSQL = "Select billtype" & AppendColName("ICBussCode")
        ' A type with no l_billtype row falls back to a label with its number in brackets; bill
        ' type 12 gives 单据类型(12).
        sSQL += ControlChars.NewLine & "," & "isnull((select name from l_billtype where id=b.billtype), '单据类型('+ convert(varchar(10),billtype)+')')" & AppendColName("ICBussName")
        ' ioflag 1 becomes 0 and -1 becomes 1; any other value, including NULL, becomes 2.
        sSQL += ControlChars.NewLine & "," & "case when ioflag=1 then 0 when ioflag=-1 then 1 else 2 end" & AppendColName("ICBussTypeFlag")
        sSQL += ControlChars.NewLine & " from aa_billflow b"
        ' Grouping on both columns gives one row per bill type and direction, so a type seen with
        ' two ioflag values is emitted twice with the same code.
        sSQL += ControlChars.NewLine & " group by billtype,ioflag"
        sSQL += ControlChars.NewLine & " Order by 1"


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports stock balances per month and goods for the requested year and period range, summing
    ''' aa_storebalance rows across stores. The cumulative and difference columns are always 0.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT posmonth" & AppendColName("ICBalPeriod")
        sSQL += ControlChars.NewLine & "," & "(select code from l_goods where goodsid=b.goodsid)" & AppendColName("ICItemCode")
        ' SUM over the group merges every row for the same goods and month into one figure.
        sSQL += ControlChars.NewLine & "," & "SUM(bQty)" & AppendColName("ICBegQty")
        sSQL += ControlChars.NewLine & "," & "SUM(bamount)" & AppendColName("ICBegBal")
        ' The cumulative receive and send columns are filled with constant zeros.
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICSumRecQty")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICSumRecBal")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICSumSendQty")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICSumSendBal")
        sSQL += ControlChars.NewLine & "," & "SUM(inqty)" & AppendColName("ICRecQty")
        sSQL += ControlChars.NewLine & "," & "SUM(inamount)" & AppendColName("ICRecBal")
        sSQL += ControlChars.NewLine & "," & "SUM(outqty)" & AppendColName("ICSendQty")
        sSQL += ControlChars.NewLine & "," & "SUM(outamount) " & AppendColName("ICSendBal")
        sSQL += ControlChars.NewLine & "," & "SUM(eqty)" & AppendColName("ICEndQty")
        sSQL += ControlChars.NewLine & "," & "SUM(eamount)" & AppendColName("ICEndBal")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICBegDiff")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICSumRecDiff")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICSumSendDiff")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICRecDiff")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICSendDiff")
        sSQL += ControlChars.NewLine & "," & "0 " & AppendColName("ICEndDiff")
        sSQL += ControlChars.NewLine & " FROM aa_storebalance b"
        ' The year and periods are numbers joined into the text without quotes, and the period
        ' range is inclusive at both ends.
        sSQL += ControlChars.NewLine & " WHERE posyear = " & CurrentRowItem.Year
        sSQL += ControlChars.NewLine & " and posmonth Between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL += ControlChars.NewLine & " GROUP BY posmonth,goodsid "
        sSQL += ControlChars.NewLine & " ORDER BY 1,2 "


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports each aa_billflow line in the date range as a stock-list row. The list ID, sending
    ''' stock, customer, summary and maker are left empty, and the plan price and plan amount are 0.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""

        ' ICListID is NULL on every row.
        sSQL = "SELECT null" & AppendColName("ICListID")
        sSQL += ControlChars.NewLine & "," & "billtype" & AppendColName("ICTypeCode")
        sSQL += ControlChars.NewLine & "," & "billcode" & AppendColName("ICListNo")
        sSQL += ControlChars.NewLine & "," & "billdate" & AppendColName("ICListDate")
        sSQL += ControlChars.NewLine & "," & "b.storeid" & AppendColName("ICStockCode")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("ICSendStockCode")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("ICCustomName")
        sSQL += ControlChars.NewLine & "," & "(select code from l_goods where goodsid=b.goodsid)" & AppendColName("ICItemCode")
        sSQL += ControlChars.NewLine & "," & "price" & AppendColName("ICPrice")
        sSQL += ControlChars.NewLine & "," & "quantity" & AppendColName("ICQty")
        sSQL += ControlChars.NewLine & "," & "amount" & AppendColName("ICAmount")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICPlanPrice")
        sSQL += ControlChars.NewLine & "," & "0" & AppendColName("ICPlanAmount")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("ICSummary")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("ICMaker")
        sSQL += ControlChars.NewLine & " FROM aa_billflow b"
        ' The same inclusive date range as the voucher export, here wrapped in convert(datetime,
        ' ...).
        sSQL += ControlChars.NewLine & " where billdate between convert(datetime,'" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "') and convert(datetime,'" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        sSQL += ControlChars.NewLine & " Order by billdate,billtype,billid,itemno"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports purchase lines in the date range, joining each p_purchase header to its detail rows.
    ''' Lookups by subquery yield NULL when the referenced row is missing.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT m.billid" & AppendColName("ICBuyID")
        sSQL += ControlChars.NewLine & "," & "m.billdate" & AppendColName("ICBuyDate")
        ' The category joins two am_kind names with '+', the second in brackets. Under SQL
        ' Server's default null handling, a missing name on either side makes the whole category
        ' NULL.
        sSQL += ControlChars.NewLine & ",(select name from am_kind where kind=6 and id= m.billkind) "
        sSQL += ControlChars.NewLine & " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " & AppendColName("ICBuyCate")
        sSQL += ControlChars.NewLine & "," & "m.billcode" & AppendColName("ICListNO")
        sSQL += ControlChars.NewLine & "," & "m.noteno" & AppendColName("ICInvoice")
        sSQL += ControlChars.NewLine & "," & "(select name from l_trader where traderid= m.traderid)" & AppendColName("ICCustomer")
        sSQL += ControlChars.NewLine & "," & "'RMB'" & AppendColName("ICCurrency")
        sSQL += ControlChars.NewLine & "," & "1" & AppendColName("ICExchangeRate")
        sSQL += ControlChars.NewLine & "," & "(select code from l_goods where goodsid=b.goodsid)" & AppendColName("ICItemCode")
        sSQL += ControlChars.NewLine & "," & "b.quantity " & AppendColName("ICQty")
        sSQL += ControlChars.NewLine & "," & "(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" & AppendColName("ICUnit")
        ' The price is grossed up by the tax rate, read as a percentage, with a NULL rate treated
        ' as 0, so untaxed lines keep their price.
        sSQL += ControlChars.NewLine & "," & "(b.price*(1+isnull(b.taxrate,0)/100))" & AppendColName("ICPrice")
        sSQL += ControlChars.NewLine & "," & "b.amount" & AppendColName("ICAmount")
        sSQL += ControlChars.NewLine & "," & "1" & AppendColName("ICHasTax")
        sSQL += ControlChars.NewLine & "," & "b.taxrate/100" & AppendColName("ICTaxRate")
        sSQL += ControlChars.NewLine & "," & "b.taxamt" & AppendColName("ICTaxAmount")
        sSQL += ControlChars.NewLine & "," & "m.remark " & AppendColName("ICMemo")
        sSQL += ControlChars.NewLine & "," & "null" & AppendColName("ICBefListNO")
        sSQL += ControlChars.NewLine & "," & "(select opname from m_operator where opid=m.opid)" & AppendColName("ICMaker")
        sSQL += ControlChars.NewLine & " FROM p_purchase m"
        sSQL += ControlChars.NewLine & " Inner join p_purchasedetail b on m.billid=b.billid"
        ' Lines are ordered by date, then bill, then item, so each bill's lines stay together.
        sSQL += ControlChars.NewLine & " where m.billdate between convert(datetime,'" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "') and convert(datetime,'" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        sSQL += ControlChars.NewLine & " Order by m.billdate, m.billid,b.itemno"


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports sales lines from s_sale and s_saledetail, using the same column layout and rules as
    ''' TransferIC_Buy.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT m.billid" & AppendColName("ICSaleID")
        sSQL += ControlChars.NewLine & "," & "m.billdate" & AppendColName("ICSaleDate")
        sSQL += ControlChars.NewLine & ",(select name from am_kind where kind=6 and id= m.billkind) "
        sSQL += ControlChars.NewLine & " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " & AppendColName("ICSaleCate")
        sSQL += ControlChars.NewLine & "," & "m.billcode" & AppendColName("ICListNO")
        sSQL += ControlChars.NewLine & "," & "m.noteno" & AppendColName("ICInvoice")
        sSQL += ControlChars.NewLine & "," & "(select name from l_trader where traderid= m.traderid)" & AppendColName("ICCustomer")
        ' Currency and exchange rate are constants, so every line is reported as RMB at rate 1.
        sSQL += ControlChars.NewLine & "," & "'RMB'" & AppendColName("ICCurrency")
        sSQL += ControlChars.NewLine & "," & "1" & AppendColName("ICExchangeRate")
        sSQL += ControlChars.NewLine & "," & "(select code from l_goods where goodsid=b.goodsid)" & AppendColName("ICItemCode")
        sSQL += ControlChars.NewLine & "," & "b.quantity " & AppendColName("ICQty")
        sSQL += ControlChars.NewLine & "," & "(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" & AppendColName("ICUnit")
        sSQL += ControlChars.NewLine & "," & "(b.price*(1+isnull(b.taxrate,0)/100))" & AppendColName("ICPrice")
        sSQL += ControlChars.NewLine & "," & "b.amount" & AppendColName("ICAmount")
        sSQL += ControlChars.NewLine & "," & "1" & AppendColName("ICHasTax")
        sSQL += ControlChars.NewLine & "," & "b.taxrate/100" & AppendColName("ICTaxRate")
        sSQL += ControlChars.NewLine & "," & "b.taxamt" & AppendColName("ICTaxAmount")
        sSQL += ControlChars.NewLine & "," & "m.remark " & AppendColName("ICMemo")
        sSQL += ControlChars.NewLine & "," & "null" & AppendColName("ICBefListNO")
        sSQL += ControlChars.NewLine & "," & "(select opname from m_operator where opid=m.opid)" & AppendColName("ICMaker")
        sSQL += ControlChars.NewLine & " FROM s_sale m"
        sSQL += ControlChars.NewLine & " Inner join s_saledetail b on m.billid=b.billid"
        sSQL += ControlChars.NewLine & " where m.billdate between convert(datetime,'" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) & "') and convert(datetime,'" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) & "')"
        sSQL += ControlChars.NewLine & " Order by m.billdate, m.billid,b.itemno"

        Return CurrentTransfer.TranData(sSQL)
    End Function

#End Region

    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function

#Region "固定资产"

    ''' <summary>
    ''' Exports fixed-asset categories as a flat list: every category is at level 1 with no parent
    ''' and is marked as detail.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""

        sSQL = "select lcode" & AppendColName("FACode")
        sSQL += ControlChars.NewLine & "," & "name" & AppendColName("FAName")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("FAParent")
        sSQL += ControlChars.NewLine & "," & "1" & AppendColName("FALevel")
        sSQL += ControlChars.NewLine & "," & "1" & AppendColName("FAIsDetail")
        sSQL += ControlChars.NewLine & " from al_fatype "
        sSQL += ControlChars.NewLine & " order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports one card per fixed asset. Left joins keep assets whose category or depreciation
    ''' method row is missing; their category comes out NULL and the method gets a fallback label.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""

        sSQL = "select b.lcode" & AppendColName("FACate")
        sSQL += ControlChars.NewLine & "," & "a.cardcode" & AppendColName("FACardNO")
        sSQL += ControlChars.NewLine & "," & "a.assetcode" & AppendColName("FACode")
        sSQL += ControlChars.NewLine & "," & "a.name" & AppendColName("FAName")
        sSQL += ControlChars.NewLine & "," & "a.specific" & AppendColName("FAModel")
        sSQL += ControlChars.NewLine & "," & "a.unit" & AppendColName("FAUnit")
        sSQL += ControlChars.NewLine & "," & "a.quantity" & AppendColName("FAQty")
        sSQL += ControlChars.NewLine & "," & "a.useddate" & AppendColName("FADate")
        ' A missing depreciation method shows as 未知的折旧方法 rather than NULL.
        sSQL += ControlChars.NewLine & "," & "IsNull(c.name,'未知的折旧方法')" & AppendColName("FADeprMethod")
        sSQL += ControlChars.NewLine & "," & "a.planusemonth" & AppendColName("FAYear")
        sSQL += ControlChars.NewLine & "," & "a.rawamt" & AppendColName("FAOrgValue")
        ' Accumulated depreciation is read from the month at EndPeriod of the current year. It is
        ' NULL when the asset has no row for that month, and the query fails if more than one row
        ' matches.
        sSQL += ControlChars.NewLine & ",(select  e.bmdpramt from aa_msfasset e"
        sSQL += ControlChars.NewLine & " where a.fixedassetid=e.fixedassetid"
        sSQL += ControlChars.NewLine & " and e.nyear =" & CurrentRowItem.Year & " "
        sSQL += ControlChars.NewLine & " and e.nmonth=" & CurrentRowItem.EndPeriod & ")" & AppendColName("FASumDepr")
        ' remainrate is stored as a percentage and divided by 100 here.
        sSQL += ControlChars.NewLine & "," & "a.remainrate/100 " & AppendColName("FARate")
        sSQL += ControlChars.NewLine & " from af_fixedasset a "
        sSQL += ControlChars.NewLine & " left join al_fatype b on a.fatypeid=b.fatypeid"
        sSQL += ControlChars.NewLine & " left join al_fadeprmethod c on a.deprmethodid=c.deprmethodid"
        sSQL += ControlChars.NewLine & " order by 1,2"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Exports monthly depreciation rows from aa_msfasset for the current year, with BegPeriod
    ''' through EndPeriod inclusive.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""

        ' The period is the month number alone; the date and group columns are empty strings.
        sSQL = "select a.nmonth" & AppendColName("FAPeriod")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("FADate")
        sSQL += ControlChars.NewLine & "," & "b.cardcode" & AppendColName("FACardNo")
        sSQL += ControlChars.NewLine & "," & "a.bmsrcamt" & AppendColName("FABegOrgValue")
        sSQL += ControlChars.NewLine & "," & "a.deprrate" & AppendColName("FACurRate")
        sSQL += ControlChars.NewLine & "," & "a.tmincdpramt" & AppendColName("FACurDepr")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("FAGroup")
        sSQL += ControlChars.NewLine & "," & "''" & AppendColName("FAGroupNum")
        sSQL += ControlChars.NewLine & " from aa_msfasset a"
        ' A left join keeps depreciation rows whose asset card is missing, with FACardNo left
        ' NULL.
        sSQL += ControlChars.NewLine & " left join af_fixedasset b on a.fixedassetid=b.fixedassetid"
        sSQL += ControlChars.NewLine & " Where a.nyear = " & CurrentRowItem.Year
        sSQL += ControlChars.NewLine & " and a.nmonth between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL += ControlChars.NewLine & " order by 1,2"

        Return CurrentTransfer.TranData(sSQL)
    End Function

#End Region

End Class
