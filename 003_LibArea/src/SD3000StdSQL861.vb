' Adapts one family of accounting databases on SQL Server to the shared collection pipeline of
' LibFinCollect. InstallResults finds the installed product in the registry. GetAccounts lists the
' account sets on the server and gives each one its own connection and its year and period range.
' The Transfer methods then build one SELECT each and pass it to CurrentTransfer.TranData. These
' methods share state through CurrentRowItem: its connection, Year, BegPeriod, EndPeriod and the
' ExpPara entries "DBName" and "kjzd". TransferDefine must run before TransferAccount, because it
' fills the "kjzd" value that TransferAccount uses to choose its account-category column.
Imports Core
Imports Std
Imports Microsoft.Win32

Public Class SD3000StdSQL861
    Inherits LibFinCollect
    ''' <summary>
    ''' Fixes the database type and registers the checkers for the general ledger, inventory, fixed
    ''' asset and wage screens. Each checker pairs a numeric screen id with a table name, and an
    ''' empty name adds a checker with no table. Several checkers can share one screen id, such as
    ''' the five for 106.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' Set before any connection is created, so that each provider made later in GetAccounts
        ' targets SQL Server.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.MsSql


        '==以下界面的报表及公式需要会计科目检查
        '101:[会计科目表]，108[现金流量表]，109[所有者权益变动表]'
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "subject"))
        ' Screens 104, 105 and 110 each get two table checks; screens 101, 108 and 109 get one
        ' checker each with an empty table name.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "balance"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "balance"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, ""))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "subject"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credence"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "creditem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "currency"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "credtype"))


        '库存检账
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        ' Inventory screens are in the 2xx range; only 201, 203 and 205 name a table ("goodstype",
        ' "goods", "STORE"), and the rest pass an empty name.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "goodstype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "STORE"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        '固定资产
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        ' Fixed asset screens 404, 401 and 406, then the single wage screen 301, are registered
        ' with no table name.
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        '工资
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))

    End Sub
    ''' <summary>
    ''' Returns False unconditionally.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Builds at most one SearchParameter for the installed product. The method first walks the
    ''' vendor key under HKLM\SOFTWARE. If that key yields nothing, it searches the Uninstall keys,
    ''' native first and then Wow6432Node. It returns an empty list, never Nothing, when nothing
    ''' matches, because ItemList is reassigned to RItems before the return.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim ItemList As List(Of Std.SearchParameter) = Nothing

        Dim RItems As New List(Of Std.SearchParameter)
        Dim ProductName As String = ""
        Dim ProdVersion As String = ""
        Dim ProgItem As String = ""

        ' The subkey names are product entries; the loop below picks the first one whose name
        ' contains the product marker string.
        Dim subkeys As String() = Core.RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\superdata")


        Dim thisVersionKeys As String()

        ' An empty key list skips the loop, so RItems stays empty and the Uninstall fallback runs.
        If subkeys.Length > 0 Then


            For index As Integer = 0 To subkeys.Length - 1
                ' Entries that lack the marker are skipped, so unrelated products under the same
                ' vendor key are never reported.
                If subkeys(index).ToString.Contains("速达3000SSTD 3G") = False Then
                    Continue For
                End If
                ' A name that already contains "V" is treated as carrying its own version. It is
                ' added unchanged without opening its subkeys, and the search stops.
                If subkeys(index).Contains("V") Then
                    RItems.Add(New Std.SearchParameter(subkeys(index), ""))
                    ItemList = RItems
                    Exit For
                End If

                '获取版本号
                thisVersionKeys = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\superdata\" & subkeys(index))

                ' The version is the name of the first subkey. For example, an entry with a subkey
                ' "8.61" becomes "<entry> V8.61". An entry whose first subkey is anything else is
                ' skipped, and the loop moves to the next candidate.
                If thisVersionKeys.Length > 0 Then
                    ' This is an exact string match, so "8.6" or "8.610" is rejected.
                    If thisVersionKeys(0) <> "8.61" Then Continue For

                    ' Each successful branch sets ItemList and exits the loop, so at most one item
                    ' comes from this pass.
                    RItems.Add(New Std.SearchParameter(subkeys(index) & " V" & thisVersionKeys(0), ""))
                    ItemList = RItems
                    Exit For
                Else
                    ' An entry with no subkeys at all is still accepted, without a version suffix.
                    RItems.Add(New Std.SearchParameter(subkeys(index), ""))
                    ItemList = RItems
                    Exit For
                End If
            Next
        End If


        '以上无法取到再取
        If RItems.Count = 0 Then
            '从卸载程序中获取
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*速达3000SSTD*", ProductName, ProdVersion)

            ' ProductName is filled only when a DisplayName matched the pattern. The version
            ' suffix is added only when SearchRegedit also found a non-empty DisplayVersion, for
            ' example "Name" plus "8.61" gives "Name V8.61".
            If ProductName <> "" Then
                RItems.Add(New Std.SearchParameter(IIf(ProdVersion = "", ProductName, ProductName & " V" & ProdVersion), ""))
            Else
                ' The 32-bit view of the Uninstall key is searched only when the native view gave
                ' no name.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*速达3000SSTD*", ProductName, ProdVersion)
                If ProductName <> "" Then
                    RItems.Add(New Std.SearchParameter(IIf(ProdVersion = "", ProductName, ProductName & " V" & ProdVersion), ""))
                End If
            End If
        End If

        ' Overwrites whatever the registry loop set, so the returned list always holds the
        ' fallback result as well.
        ItemList = RItems


        Return ItemList
    End Function

    ''' <summary>
    ''' 从安装信息中获取版本号
    ''' </summary>
    Private Shared Sub SearchRegedit(ByVal strzcb As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        ' Holds the currently opened Uninstall entry. It is closed before the next entry is opened
        ' and again in Finally, so at most one entry handle is open at a time.
        Dim MyRegKey As Microsoft.Win32.RegistryKey = Nothing     '注册表
        ' A missing Uninstall path ends the search with DisplayName and DisplayVersion left as the
        ' caller passed them.
        Dim MyReg_Path As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strzcb)
        If MyReg_Path Is Nothing Then
            Exit Sub
        End If

        Try
            '取安装版本
            '取位置
            Dim subkeys As String() = MyReg_Path.GetSubKeyNames()
            Dim keys As String
            Dim nameKey As String
            ' Entries are visited in the order GetSubKeyNames returns them, and the first one with
            ' both a matching name and a non-empty version wins.
            For Each keys In subkeys
                ' Closes the previous entry before reusing the variable, so that handles are not
                ' leaked across iterations.
                If MyRegKey IsNot Nothing Then MyRegKey.Close()
                MyRegKey = MyReg_Path.OpenSubKey(keys) '打开名称
                If MyRegKey Is Nothing Then Continue For
                nameKey = ""
                ' CStr of a missing DisplayName value gives an empty string, and an empty string
                ' cannot match a pattern that requires the marker text, so such entries are passed
                ' over.
                nameKey = CStr(MyRegKey.GetValue("DisplayName"))
                ' LikeName uses VB Like wildcards; with "*marker*" any DisplayName containing the
                ' marker matches.
                If nameKey Like LikeName = False Then Continue For

                DisplayName = nameKey
                ' An entry without a DisplayVersion value gives an empty version, and the search
                ' goes on with the name already set.
                DisplayVersion = Convert.ToString(MyRegKey.GetValue("DisplayVersion")).Trim()
                ' Strips the version out of the name and drops a leading "V" from the version. For
                ' example, a DisplayName of "Name V8.61" with a DisplayVersion of "V8.61" leaves
                ' DisplayName "Name" and DisplayVersion "8.61".
                If DisplayVersion <> "" Then
                    ' This test runs before the "V" is removed, so the full version text,
                    ' including its "V", is what gets cut out of the name.
                    If DisplayName.Contains(DisplayVersion) Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    End If
                    ' The caller adds its own " V" prefix, so a stored "V8.61" would otherwise end
                    ' up as "V V8.61".
                    If DisplayVersion.ToUpper().StartsWith("V") Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If
                    ' Returning here stops the scan at the first entry that has a version; the
                    ' Finally block still closes both keys.
                    Exit Sub
                End If

            Next

        Catch ex As Exception
            ' Any registry error ends the search quietly; whatever name or version had already
            ' been written stays in the ByRef outputs.
            Exit Sub
        Finally
            ' Runs on every exit path, including the early Exit Sub statements inside the Try, and
            ' releases both the entry and the parent key.
            If MyRegKey IsNot Nothing Then MyRegKey.Close()
            If Not MyReg_Path Is Nothing Then MyReg_Path.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Lists the account sets on the server as FinRowItem rows. It first gets a table whose columns
    ''' are, by position: 0 code, 1 database name or stem, 2 set name, 3 database prefix. It then
    ''' keeps only the sets whose database exists and whose accinfo row can be read. It returns
    ''' Nothing when no candidate rows are found and a possibly empty list otherwise.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)

        Dim i As Integer
        Dim ReturnValue As List(Of Std.FinRowItem)
        Dim FinRowItems As New List(Of Std.FinRowItem)
        Dim NewRowItem As FinRowItem


        ReturnValue = Nothing


        Dim AcctDB As DataProvider
        Dim sSQL As String = ""
        Dim TempDB As String
        Dim TempData As DataTable

        ' Repoints the main connection at the master database so that sysdatabases and the
        ' cross-database queries below resolve; later code keeps using this master-bound provider.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.DbServer, "master")

        ' In the DoEasy mode the account sets are read from the ACCSET table of the catalogue
        ' database; the other mode filters the output of SQLOperator.GetDataBases instead.
        If AccountLoadCate = Std.StdEnum.LoadCate.DoEasy Then

            ' The comparison uses upper(name), so the catalogue database is found regardless of
            ' how its name is cased on the server.
            sSQL = "select name "
            sSQL += vbCrLf & " from sysdatabases"
            sSQL += vbCrLf & " where  upper(name) = 'SD103N_SDACCSET' "
            sSQL += vbCrLf & " order by name"
            CurrentMainConfig.MainConn.CommandText = sSQL
            TempData = CurrentMainConfig.MainConn.GetDataTable()
            ' Without a catalogue database there is nothing to list, and Nothing is returned.
            If Common.CheckEmpty(TempData) Then Return Nothing
            sSQL = ""
            ' Builds one SELECT per catalogue database and joins them with Union All, so several
            ' catalogues merge into one result ordered by the first column.
            For i = 0 To TempData.Rows.Count - 1
                If i <> 0 Then
                    sSQL += vbCrLf & vbCrLf & " Union All " & vbCrLf
                End If
                sSQL += vbCrLf & " select "
                ' Column 0 is a three-digit sequence number per catalogue row, so the first
                ' catalogue gives '001' and the second '002'.
                sSQL += vbCrLf & Format(i + 1, "000")
                sSQL += vbCrLf & ", ACCSETNAME "
                sSQL += vbCrLf & ", CORPNAME"
                ' Column 3 is the part of the database name before "SDAccset", quoted as a
                ' literal. For example, "SD103N_SDAccset" yields 'SD103N_', which serves below as
                ' the database prefix.
                sSQL += vbCrLf & ",'" & Split(Common.FormatValue(TempData.Rows(i).Item(0)).ToString(), "SDAccset")(0) & "'"
                ' Uses three-part naming, which works here because the connection now points at
                ' master on the same server.
                sSQL += vbCrLf & " from " & Common.FormatValue(TempData.Rows(i).Item(0)) & ".dbo.ACCSET "
            Next
            ' Ordering by column 1 sorts by the sequence code, which keeps the catalogue order
            ' stable.
            sSQL += vbCrLf & " order by 1"
            CurrentMainConfig.MainConn.CommandText = sSQL
            TempData = CurrentMainConfig.MainConn.GetDataTable()
        Else
            ' The table returned by GetDataBases must have the same four-column layout that the
            ' loop below reads by index.
            TempData = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "ACCINFO")
            If Not Common.CheckEmpty(TempData) Then
                ' Keeps only the rows whose COL1 starts with SD103N; the DataView copy drops every
                ' other row.
                TempData = New DataView(TempData, "COL1 like 'SD103N%' ", "", DataViewRowState.CurrentRows).ToTable()
            End If
        End If
        ' Covers both an empty catalogue result and an empty filtered list, and returns Nothing in
        ' either case.
        If Common.CheckEmpty(TempData) Then Return ReturnValue

        ' Each row becomes one account set only if its database exists and its accinfo row can be
        ' read; a row that fails either test is skipped without error.
        For i = 0 To TempData.Rows.Count - 1
            TempDB = TempData.Rows(i).Item(1).ToString()
            ' Forms the full database name from the stem and the prefix. For example, a stem
            ' "Acc01" with prefix "SD103N_" gives "SD103N_Acc01", while a stem that already
            ' contains the prefix is used unchanged.
            If TempDB.Contains(TempData.Rows(i).Item(3)) = False Then
                TempDB = TempData.Rows(i).Item(3) + TempDB
            End If

            ' The existence check runs on a fresh master-bound provider, and only an existing
            ' database gets its own provider.
            If SQLOperator.CheckDataBase(ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.DbServer, "master"), TempDB) Then
                AcctDB = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.DbServer, TempDB)
            Else
                Continue For
            End If

            NewRowItem = New FinRowItem
            NewRowItem.Code = TempData.Rows(i).Item(0)
            NewRowItem.Name = TempData.Rows(i).Item(2)
            NewRowItem.CompanyName = TempData.Rows(i).Item(2)
            ' "DBName" records the resolved database name. "kjzd" starts empty and is filled by
            ' TransferDefine before TransferAccount reads it.
            NewRowItem.ExpPara.Add("DBName", TempDB)
            NewRowItem.ExpPara.Add("kjzd", "")
            ' Every later Transfer method queries through this per-set connection via
            ' CurrentRowItem.ItemConn.
            NewRowItem.ItemConn = AcctDB


            ' The four year and period properties are passed ByRef. VB copies the values back into
            ' the properties after the call, which is how the start and current periods land on
            ' the row. A False result drops the set.
            If OnGetKingDeeOption(NewRowItem, AcctDB, NewRowItem.AcctInfo_UseYear, NewRowItem.AcctInfo_UseMonth, NewRowItem.AcctInfo_CurrentYear, NewRowItem.AcctInfo_CurrentMonth) = False Then
                Continue For
            End If

            FinRowItems.Add(NewRowItem)


        Next
        ' Returns the list even when it is empty, so callers can tell "no candidates" (Nothing)
        ' apart from "no usable sets" (empty list).
        ReturnValue = FinRowItems

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Reads the first accinfo row. The start year and month come from startdate, and the current
    ''' year and month come from curryear and currmon. Later, GetYears and GetPeriods rely on
    ''' AcctInfo_UseMonth holding the start month.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByRef r As Std.FinRowItem, ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer) As Boolean
        ' All four outputs are zeroed first, so a set with no accinfo row leaves zeros behind as
        ' well as returning False.
        FStartYear = 0 : FStartPeriod = 0 : FCurrYear = 0 : FCurrPeriod = 0
        Dim ReturnValue As Boolean = False

        Dim TempData As Data.DataTable
        db.CommandText = "Select curryear,currmon,startdate from accinfo"
        TempData = db.GetDataTable()
        ' An empty accinfo table is the only case that returns False here.
        If Common.CheckEmpty(TempData) Then
            Exit Function
        End If
        ' For example, a startdate in month 4 gives a start period of 4, which GetPeriods later
        ' uses as the first month offered for the start year.
        FStartYear = Common.FormatValue(Microsoft.VisualBasic.DateAndTime.Year(TempData.Rows(0)("startdate")), Core.Enums.iDataFormat.IntegerOrSingleDigital)
        FStartPeriod = Common.FormatValue(Microsoft.VisualBasic.DateAndTime.Month(TempData.Rows(0)("startdate")), Core.Enums.iDataFormat.IntegerOrSingleDigital)
        ' curryear and currmon are taken as stored, and only converted to integers.
        FCurrYear = Common.FormatValue(TempData.Rows(0)("curryear"), Core.Enums.iDataFormat.IntegerOrSingleDigital)
        FCurrPeriod = Common.FormatValue(TempData.Rows(0)("currmon"), Core.Enums.iDataFormat.IntegerOrSingleDigital)

        ' Reaching this line means the row was read, so the set is kept by GetAccounts.
        ReturnValue = True

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Returns an empty string; company names are carried on each row item as CompanyName instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Lists every year from the year of startdate through curryear, both inclusive, using the
    ''' first ACCINFO row. For example, a start year 2 below curryear gives three years. It returns
    ''' Nothing on an empty table or a non-positive start year.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim ReturnValue As List(Of Integer) = Nothing
        Dim i, j, k As Integer

        Dim Years As New List(Of Integer)
        Dim RS As DataTable

        Dim sSQL As String

        ' Distinct rows are ordered by startdate, so row 0 holds the earliest start date.
        sSQL = "select distinct startdate,curryear,Version "
        sSQL += vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        RS = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(RS) Then
            Exit Function
        End If
        ' The start year j and the current year i bound the loop; if i is less than j the list
        ' comes back empty rather than Nothing.
        j = Year(Common.FormatValue(RS.Rows(0).Item(0), Core.Enums.iDataFormat.DateValue))
        i = Common.FormatValue(RS.Rows(0).Item(1), Core.Enums.iDataFormat.IntegerOrSingleDigital)
        ' A start year of zero or less means no usable date, so Nothing is returned.
        If j <= 0 Then
            Exit Function
        End If

        ' The loop is inclusive at both ends, so a set whose start year and current year are the
        ' same yields exactly one year.
        For k = j To i
            Years.Add(k)
        Next k
        ReturnValue = Years
        Return ReturnValue

    End Function
    ''' <summary>
    ''' Returns the months that can be chosen for CurrentRowItem.Year. A year outside the start to
    ''' current range gives Nothing; the start year gives AcctInfo_UseMonth through 12; any other
    ''' year in range gives 1 through 12.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim ReturnValue As List(Of Integer) = Nothing
        Dim i, j, k As Integer

        Dim Years As New List(Of Integer)
        Dim RS As Object
        Dim sSQL As String

        Dim ArrayList As New ArrayList

        ' The year chosen for this transfer, compared against the range read from ACCINFO.
        Dim CurrentYear As Integer = CurrentRowItem.Year

        sSQL = "select distinct startdate,curryear,Version "
        sSQL += vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        RS = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(RS) Then
            Exit Function
        End If
        ' Year() runs before the FormatValue conversion, so startdate must already hold a date
        ' value.
        j = Common.FormatValue(Year(RS.Rows(0).Item(0)), Core.Enums.iDataFormat.IntegerOrSingleDigital)
        i = Common.FormatValue(RS.Rows(0).Item(1), Core.Enums.iDataFormat.IntegerOrSingleDigital)

        ' For example, with a start year of 5 and a current year of 7, a chosen year of 8 returns
        ' Nothing.
        If ((CurrentYear >= j) AndAlso (CurrentYear <= i)) = False Then
            Exit Function
        End If

        ' In the start year the list starts at the start month, so a start month of 4 gives 4
        ' through 12; the current year is not cut off at currmon.
        If j = CurrentYear Then
            For i = CurrentRowItem.AcctInfo_UseMonth To 12
                Years.Add(i)
            Next
        Else
            ' Any later year in range offers all twelve months.
            For i = 1 To 12
                Years.Add(i)
            Next
        End If
        ReturnValue = Years
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Loads the value of the CROPID option into ExpPara "kjzd" and then transfers the definition
    ''' data built by GetDefineData. This must run before TransferAccount, which chooses its
    ''' category mapping by this value.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        ' accoptions is a key/value table, and GetValue takes the first column of the first row.
        Dim TempSql As String = "SELECT optionvalue FROM accoptions  where optionname='CROPID'"
        CurrentRowItem.ItemConn.CommandText = TempSql
        CurrentRowItem.ExpPara.Item("kjzd") = Common.FormatValue(CurrentRowItem.ItemConn.GetValue())
        ' The result of TranData becomes the result of this method.
        Return CurrentTransfer.TranData(GetDefineData())


    End Function
    ''' <summary>
    ''' Passes the SQL from GetPeriodSQL straight to TranData and returns its result.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim ReturnValue As Boolean = False

        ReturnValue = CurrentTransfer.TranData(GetPeriodSQL())

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Hands TranData an empty query string, as do TransferProjectType, TransferICType,
    ''' TransferIC_Buy, TransferIC_Sale, TransferWage and the three fixed asset methods below.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Builds the chart of accounts from subject, joined to currency. The code column is subcode
    ''' when that column exists in subject and subid otherwise. The category column depends on
    ''' "kjzd", and direction is 1 when dcflag is 'T' and -1 otherwise.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

        ' SQLOperator.CheckTable with a column name decides between subcode and subid; the same
        ' test is repeated in TransferBalance, TransferBalanceFull and TransferVoucher, so all
        ' four use the same code column.
        sSQL = " SELECT  " & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & AppendColName(Std.StdEnum.ColumnName.AcctCode) ''科目编码
        sSQL += vbCrLf & " ,a.name" & AppendColName(Std.StdEnum.ColumnName.AcctName) ''科目名称 

        ' "kjzd" holds the CROPID option read by TransferDefine; the Case values 0, 1 and 2 select
        ' how the category is derived from the first digit of the account code.
        Select Case CurrentRowItem.ExpPara.Item("kjzd")
            ' Cases 0 and 1 use the first character of the code as the category, so account "1001"
            ' is category 1.
            Case 0
                sSQL += vbCrLf & ",left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1) " ''科目级数
            Case 1
                sSQL += vbCrLf & ",left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1) "
            ' Case 2 remaps the first digit: 1 to 1, 2 to 2, 3 to 6, 4 to 3, 5 to 4, 6 to 5, and
            ' anything else to 0. For example, account "4101" becomes category 3.
            Case 2
                sSQL += vbCrLf & ",case when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1)=1 then 1 "
                sSQL += vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1)=2 then 2 "
                sSQL += vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1)=3 then 6 "
                sSQL += vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1)=4 then 3 "
                sSQL += vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1)=5 then 4 "
                sSQL += vbCrLf & " when left(" & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "a.subcode", "a.subid") & ",1)=6 then 5 "
                sSQL += vbCrLf & "else 0 end"
            ' Any other "kjzd" value sets the category to 0 for every account.
            Case Else
                sSQL += vbCrLf & ",0 "
        End Select

        sSQL += AppendColName(Std.StdEnum.ColumnName.AcctCate) ''科目类别
        ' Direction is 1 (debit) when dcflag is 'T'; every other value, including NULL, gives -1
        ' (credit).
        sSQL += vbCrLf & ",case when a.dcflag = 'T' then 1 else -1 end" & AppendColName(StdEnum.ColumnName.AcctDC) ''借贷方向,1为借,-1为贷, '审计人员二次处理

        sSQL += vbCrLf & ",0 " & AppendColName(Std.StdEnum.ColumnName.AcctProjCount) ''科目核算项目数

        ''汇率项目
        sSQL += vbCrLf & " ,case when a.hswbflag<>2 then c.name else (select top 1 name from currency where moneyid<>0 and moneyid<>99) end" & AppendColName(StdEnum.ColumnName.FX_WBBZ) ''外币币种

        ' The rate follows the same rule as the currency name above: with hswbflag 2 it comes from
        ' the first currency whose moneyid is neither 0 nor 99, otherwise from the joined row.
        ' This column carries no appended name, so it is identified by position.
        sSQL += vbCrLf & " ,case when a.hswbflag<>2 then c.rate else (select top 1 rate from currency where moneyid<>0 and moneyid<>99) end" ''汇率

        sSQL += vbCrLf & " ,0" & AppendColName(StdEnum.ColumnName.FX_SFSLHS) ''是否数量核算
        sSQL += vbCrLf & " ,''" & AppendColName(StdEnum.ColumnName.FX_SLHSUnit) ''数量计量单位
        sSQL += vbCrLf & " ,0" & AppendColName(StdEnum.ColumnName.FX_SFQMTH) ''是否期末调汇
        ' The left join keeps accounts with no matching currency; their currency name and rate
        ' come back NULL unless hswbflag is 2.
        sSQL += vbCrLf & " FROM subject a"
        sSQL += vbCrLf & " left join currency c on a.moneyid=c.moneyid "
        ' Ordering by column 1 sorts by account code.
        sSQL += vbCrLf & " Order By 1 "

        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Reads the opening balances of the begin period from balance, one row per account and
    ''' currency, with every currency except moneyid 99. The two branches return the same columns
    ''' and differ only in whether the code column is subid or subcode.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""

        ' When subject has no subcode column, balances are keyed by subid directly.
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = False Then
            ' In this branch subid serves both as the join key and as the exported account code.
            sSQL = "SELECT b.subid" & AppendColName(Std.StdEnum.ColumnName.AcctCode) ''科目编码

            ' The opening balance is signed by the account's direction. For example, bdebit 500
            ' and bcredit 200 give 300 on a debit ('T') account and -300 on any other.
            sSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName(Std.StdEnum.ColumnName.BegBal) ''期初余额   
            sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.BegQty) ''期初数量

            ''汇率项目
            sSQL += vbCrLf & ",b.moneyid" & AppendColName(Std.StdEnum.ColumnName.FX_CurNO) ''外币币种
            sSQL += vbCrLf & ",c.name" & AppendColName(Std.StdEnum.ColumnName.FX_CurName) ''外币名称
            sSQL += vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName(Std.StdEnum.ColumnName.FX_BAmount_s) ''外币金额
            ' The cumulative debit is the year-to-date debit minus the current period's debit, so
            ' a ydebit of 900 with a debit of 100 gives 800; the credit column is built the same
            ' way.
            sSQL += vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_JF)
            sSQL += vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_DF)

            ' The same year-to-date-minus-period rule applied to the raw amounts fills the foreign
            ' currency cumulative columns.
            sSQL += vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_JF_WB)
            sSQL += vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_DF_WB)
            sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.FX_LJ_JF_SL)
            sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.FX_LJ_DF_SL)

            ' The inner join drops balance rows whose subid has no account in subject.
            sSQL += vbCrLf & " FROM  subject s  inner join balance b on b.subid = s.subid "
            sSQL += vbCrLf & " left  join currency c on b.moneyid=c.moneyid"
            ' moneyid 99 rows are left out here; TransferBalanceFull reads exactly those rows.
            sSQL += vbCrLf & " where b.moneyid<>99 "
            ' yearmon is matched as a six-character string of a four-digit year and a two-digit
            ' period, so Year 12 with period 3 gives '001203'.
            sSQL += vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            sSQL += vbCrLf & " ORDER BY 1,2"
        Else
            ' The subcode branch exports the subject's own code while still joining on subid.
            sSQL = "SELECT s.subcode" & AppendColName(Std.StdEnum.ColumnName.AcctCode) ''科目编码

            sSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName(Std.StdEnum.ColumnName.BegBal) ''期初余额   
            sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.BegQty) ''期初数量

            ''汇率项目
            sSQL += vbCrLf & ",b.moneyid" & AppendColName(Std.StdEnum.ColumnName.FX_CurNO) ''外币币种
            sSQL += vbCrLf & ",c.name" & AppendColName(Std.StdEnum.ColumnName.FX_CurName) ''外币名称
            sSQL += vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName(Std.StdEnum.ColumnName.FX_BAmount_s) ''外币金额
            sSQL += vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_JF)
            sSQL += vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_DF)

            sSQL += vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_JF_WB)
            sSQL += vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName(Std.StdEnum.ColumnName.FX_LJ_DF_WB)
            sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.FX_LJ_JF_SL)
            sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.FX_LJ_DF_SL)

            ' Same filters and ordering as the subid branch; only the code column and the join
            ' order differ.
            sSQL += vbCrLf & " FROM balance b   inner join subject s  on b.subid = s.subid "
            sSQL += vbCrLf & " left join currency c on b.moneyid=c.moneyid"
            sSQL += vbCrLf & " where b.moneyid<>99 "
            sSQL += vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            sSQL += vbCrLf & " ORDER BY 1,2"

        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Sends one query per period from BegPeriod through EndPeriod, reading only the moneyid 99
    ''' balance rows. Each query returns the signed opening balance and the raw debit and credit of
    ''' that period.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""
        Dim i, j, k As Integer

        ' j and k bound the loop inclusively, so BegPeriod 1 and EndPeriod 3 send three queries.
        j = CurrentRowItem.BegPeriod
        k = CurrentRowItem.EndPeriod

        ' If BegPeriod is greater than EndPeriod the loop does not run and the method returns True
        ' without sending anything.
        For i = j To k
            ' The same subcode-or-subid test as in TransferAccount picks the exported code column.
            sSQL = "SELECT s." & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "subcode", "subid") & "" & AppendColName(Std.StdEnum.ColumnName.Code) ''科目编码
            ' The period number is written into each row as a literal, because each query covers
            ' exactly one yearmon.
            sSQL += vbCrLf & ", " & i & AppendColName(Std.StdEnum.ColumnName.IntPeriod) ''计划期间s
            sSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end) " & AppendColName(Std.StdEnum.ColumnName.BegBal) ''期初余额 
            sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.BegQty) ''期初数量
            sSQL += vbCrLf & " ,debit" & AppendColName(Std.StdEnum.ColumnName.DebitBal) ''借方余额
            sSQL += vbCrLf & " ,credit" & AppendColName(Std.StdEnum.ColumnName.CreditBal) ''贷方余额
            sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.DebitQty) ''借方数量
            sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.CreditQty) ''贷方数量

            sSQL += vbCrLf & " FROM balance b   inner join subject s  on b.subid = s.subid "
            sSQL += vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(i, "00") & "'"
            ' Selects the moneyid 99 rows, which are the ones that TransferBalance leaves out.
            sSQL += vbCrLf & " and b.moneyid=99"
            sSQL += vbCrLf & " order by 1,2"
            ' TranData's second argument is False only for the first period and True for every
            ' later one. A failing period ends the loop, and the method returns False.
            If Not CurrentTransfer.TranData(sSQL, IIf(i = CurrentRowItem.BegPeriod, False, True)) Then Return False
        Next i
        Return True
    End Function
    ''' <summary>
    ''' Exports voucher lines by joining credence headers to creditem lines, with voucher type and
    ''' currency as optional joins. Only vouchers dated within the chosen year and period range are
    ''' included, and lines are ordered by voucher and then by line number.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""


        sSQL = "SELECT ''" & AppendColName(Std.StdEnum.ColumnName.Flag)  ''过滤字段    2009-08-04新增的
        sSQL += vbCrLf & ",m.creddate" & AppendColName(Std.StdEnum.ColumnName.MakeDate)
        ' The period of each line is the month of its voucher date, not a stored period field.
        sSQL += vbCrLf & ",Month(m.creddate)" & AppendColName(Std.StdEnum.ColumnName.IntPeriod) ''分录期间
        sSQL += vbCrLf & ",t.name" & AppendColName(Std.StdEnum.ColumnName.VchGroup) ''凭证字
        sSQL += vbCrLf & ",m.credcode" & AppendColName(Std.StdEnum.ColumnName.GroupNum) ''凭证号
        sSQL += vbCrLf & ",m.billnumber" & AppendColName(Std.StdEnum.ColumnName.AttachmentCount) ''附件数
        ' With subcode present, each line's subid is looked up in subject; otherwise subid itself
        ' is the code. This matches the code column of TransferAccount.
        sSQL += vbCrLf & "," & IIf(SQLOperator.CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "(select subcode from subject where subid=b.subid)", "b.subid") & "" & AppendColName(Std.StdEnum.ColumnName.AcctCode) ''科目编码
        sSQL += vbCrLf & ",b.brief" & AppendColName(Std.StdEnum.ColumnName.Summary) ''摘要
        sSQL += vbCrLf & ",b.debit" & AppendColName(Std.StdEnum.ColumnName.DebitBal) ''借方本币金额
        sSQL += vbCrLf & ",b.credit" & AppendColName(Std.StdEnum.ColumnName.CreditBal) ''贷方本币金额
        sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.DebitQty) ''借方数量
        sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.CreditQty) ''贷方数量
        sSQL += vbCrLf & ",m.billmaker" & AppendColName(Std.StdEnum.ColumnName.MakeUser) ''制单人

        ' A line is flagged 1 only when its summary is exactly the text for carrying forward this
        ' period's profit and loss; any other wording gives 0.
        sSQL += vbCrLf & ",case when b.brief ='结转本期损益' then 1 else 0 end " & AppendColName(Std.StdEnum.ColumnName.FX_VchState) ''是否结转凭证

        ''汇率项目
        sSQL += vbCrLf & " ,b.rate" & AppendColName(Std.StdEnum.ColumnName.FX_Rate) ''汇率
        sSQL += vbCrLf & " ,''" & AppendColName(Std.StdEnum.ColumnName.FX_UnitID) ''数量单位
        sSQL += vbCrLf & " ,''" & AppendColName(Std.StdEnum.ColumnName.FX_Price) ''数量单价
        ' The foreign amount comes from rawdebit when debit is non-zero, and from rawcredit
        ' otherwise.
        sSQL += vbCrLf & " ,case when debit<>0 then rawdebit else rawcredit end " & AppendColName(Std.StdEnum.ColumnName.FX_Amount_s)
        sSQL += vbCrLf & " ,c.moneyid" & AppendColName(Std.StdEnum.ColumnName.FX_CurNO) ''外币币种
        sSQL += vbCrLf & " ,c.name" & AppendColName(Std.StdEnum.ColumnName.FX_CurName) ''外币名称

        ' The inner join drops headers without lines; the left joins keep lines whose voucher type
        ' or currency is missing.
        sSQL += vbCrLf & " From credence m inner join creditem b on m.credid = b.credid"
        sSQL += vbCrLf & " left join credtype t on m.credtypeid = t.id"
        sSQL += vbCrLf & " left join currency c on b.moneyid=c.moneyid"
        ' The range runs from the first day of BegPeriod to the last day of EndPeriod, both as
        ' produced by Common.GetBegDate and Common.GetEndDate for the chosen year.
        sSQL += vbCrLf & " where (m.creddate between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "'"
        sSQL += vbCrLf & " and '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "')"
        ' Ordering by credid and then fenluno keeps each voucher's lines together and in line
        ' order.
        sSQL += vbCrLf & " order by m.credid,b.fenluno"

        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Exports every goodstype row as an inventory category; the rows are ordered by lcode, not by
    ''' goodstypeid.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT goodstypeid" & AppendColName(Std.StdEnum.ColumnName.ICCode) ''存货分类代码
        sSQL += vbCrLf & ",Name" & AppendColName(Std.StdEnum.ColumnName.ICName) ''存货分类名称
        sSQL += vbCrLf & " FROM goodstype"
        ' Ordering by lcode rather than by the exported code.
        sSQL += vbCrLf & " Order by lcode"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' The type list is sent as an empty query string.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        ''存货分类
        Dim sSQL As String
        sSQL = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Exports each goods row as an inventory item, with aprice as the plan price. The category and
    ''' model are left empty, the type is the item's goodstypeid, and the pricing method is derived
    ''' from INF_COSTINGTYPEID.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT g.code" & AppendColName(Std.StdEnum.ColumnName.ICItemCode) ''存货编码
        sSQL += vbCrLf & ",g.name" & AppendColName(Std.StdEnum.ColumnName.ICItemName) ''存货名称
        ' The category column is empty and the goodstypeid goes into the type column, so the
        ' categories from TransferICCate link to items through the type code.
        sSQL += vbCrLf & ",''" & AppendColName(Std.StdEnum.ColumnName.ICCateCode) ''存货分类
        sSQL += vbCrLf & ",g.goodstypeid" & AppendColName(Std.StdEnum.ColumnName.ICTypeCode) ''存货类别
        sSQL += vbCrLf & ",''" & AppendColName(Std.StdEnum.ColumnName.ICItemModel) ''存货规格
        sSQL += vbCrLf & ",g.unit" & AppendColName(Std.StdEnum.ColumnName.ICItemUnit) ''存货单位
        sSQL += vbCrLf & ",g.aprice" & AppendColName(Std.StdEnum.ColumnName.PlanPrice) ''计划价格
        sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.SalePrice) ''销售价格
        sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.BuyPrice) ''采购价格
        ' A costing type of 1 maps to 3, 2 maps to 2, and any other value, including NULL, maps to
        ' 6.
        sSQL += vbCrLf & ",case when INF_COSTINGTYPEID=1 then 3 when INF_COSTINGTYPEID=2 then 2 else 6 end " & AppendColName(Std.StdEnum.ColumnName.PriceFlag) ''计价方式 1=计划价|2=月末一次加权平均|3=移动平均|4=全月一次加权平均|5=个别计价法|6=后进先出法
        sSQL += vbCrLf & " FROM goods g "
        sSQL += vbCrLf & " Order by 1 "

        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Exports each STORE row as a warehouse, ordered by STOREID; these ids match the stock columns
    ''' written by TransferICList.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT STOREID" & AppendColName(Std.StdEnum.ColumnName.ICStockCode) ''仓库编码
        sSQL += vbCrLf & ",name " & AppendColName(Std.StdEnum.ColumnName.ICStockName) ''仓库名称
        sSQL += vbCrLf & "FROM STORE  " & " Order by 1 "
        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Builds a fixed list of eight business types from literals. Codes 001, 002 and 008 carry flag
    ''' 0, and codes 003 through 007 carry flag 1. These codes must match the bill type codes that
    ''' TransferICList writes.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""

        ' Only the first SELECT names its columns; the Union All branches after it line up with
        ' them by position.
        sSQL = "Select '001'" & AppendColName(Std.StdEnum.ColumnName.ICBussCode)
        sSQL += vbCrLf & ",'采购收货单'" & AppendColName(Std.StdEnum.ColumnName.ICBussName)
        sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICBussTypeFlag)

        ' The trailing Order by 1 applies to the whole union, which sorts the rows by code.
        sSQL += vbCrLf & " union all  Select '002','现款采购单',0  union all  Select '003','采购退货单',1"
        sSQL += vbCrLf & " union all  Select '004','往来销售单',1  union all  Select '005','现款销售单',1  "
        sSQL += vbCrLf & " union all  Select '006','代销结算单',1  union all  Select '007','POS销售单',1  union all  Select '008','销售退货单',0  Order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Builds the monthly inventory balances for the chosen year and periods. Sets reported below
    ''' version "8.6" read stored figures from GOODSINIT. Newer sets rebuild the figures from the
    ''' current on-hand stock by reversing the later flows recorded in detailbillflow. When the
    ''' required tables are absent, TranData gets an empty query string.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""
        ' The version comes from ACCINFO as text; an empty table gives "", which takes the pre-8.6
        ' branch.
        Dim tmpversion As String = GetVersion()


        ' This is a string comparison, so the versions are ordered character by character.
        If tmpversion < "8.6" Then

            ' The old layout keeps monthly opening and closing figures per item in GOODSINIT.
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GOODSINIT") = True Then

                ' One row per GOODSINIT month and item; the receipt and issue totals of that month
                ' come from correlated subqueries.
                sSQL = "SELECT  G.MONTHNUM" & AppendColName(Std.StdEnum.ColumnName.ICBalPeriod)
                sSQL += vbCrLf & " , D.CODE " & AppendColName(Std.StdEnum.ColumnName.ICItemCode)
                sSQL += vbCrLf & " ,G.BQTY" & AppendColName(Std.StdEnum.ColumnName.ICBegQty)
                sSQL += vbCrLf & " ,G.BAMOUNT" & AppendColName(Std.StdEnum.ColumnName.ICBegBal)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICSumRecQty)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICSumRecBal)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICSumSendQty)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICSumSendBal)
                ' Receipt quantity and amount are summed from purchase detail rows in the same
                ' year and month as the GOODSINIT row; a month with no purchases gives NULL rather
                ' than 0.
                sSQL += vbCrLf & " ,(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM) " & AppendColName(Std.StdEnum.ColumnName.ICRecQty)
                sSQL += vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName(Std.StdEnum.ColumnName.ICRecBal)
                sSQL += vbCrLf & " ,(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName(Std.StdEnum.ColumnName.ICSendQty)
                sSQL += vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName(Std.StdEnum.ColumnName.ICSendBal)
                sSQL += vbCrLf & ",G.EQTY" & AppendColName(Std.StdEnum.ColumnName.ICEndQty)
                sSQL += vbCrLf & " ,G.EAMOUNT " & AppendColName(Std.StdEnum.ColumnName.ICEndBal)

                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICBegDiff)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICSumRecDiff)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICSumSendDiff)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICRecDiff)
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICSendDiff)
                sSQL += vbCrLf & " ,0  " & AppendColName(Std.StdEnum.ColumnName.ICEndDiff)

                ''期间
                sSQL += vbCrLf & " FROM GOODSINIT G "
                ' The year and period bounds are concatenated as numbers, so the filter covers
                ' BegPeriod through EndPeriod inclusive.
                sSQL += vbCrLf & " LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID WHERE G.YEARNUM = " & CurrentRowItem.Year & " and G.MONTHNUM " _
                    & "Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & " ORDER BY 1,2 "

            Else
                ' Without GOODSINIT, an empty query is passed on.
                sSQL = ""
            End If
        Else '8.6版本
            ' The rebuild needs both the flow table and the goods master.
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "detailbillflow") = True And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GOODS") = True Then
                ' Rows come from the derived table t at the end of the query, which holds one row
                ' per year, month and item with any flow in the range.
                sSQL = "select monthnum" & AppendColName(Std.StdEnum.ColumnName.ICBalPeriod)
                sSQL += vbCrLf & ",GOODS_CODE" & AppendColName(Std.StdEnum.ColumnName.ICItemCode)

                ' The opening quantity is on-hand minus inflows plus outflows from month
                ' t.monthnum onwards. For example, on-hand 100 with 30 in and 10 out since the
                ' start of month 3 gives 100 - 30 + 10 = 80 at the start of month 3.
                sSQL += vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                sSQL += vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                sSQL += vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)) " & AppendColName(Std.StdEnum.ColumnName.ICBegQty)
                sSQL += vbCrLf & ",(select onhand*aprice From goods where goodsid=T.goodsid)"
                sSQL += vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                sSQL += vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0) " & AppendColName(Std.StdEnum.ColumnName.ICBegBal)

                ' The cumulative receipt and issue columns are fixed at 0 in this branch as well.
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICSumRecQty)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICSumRecBal)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICSumSendQty)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICSumSendBal)

                ' The period receipts and issues are summed from the purchase and sale detail rows
                ' of the same year and month as t.
                sSQL += vbCrLf & ",(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName(Std.StdEnum.ColumnName.ICRecQty)
                sSQL += vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName(Std.StdEnum.ColumnName.ICRecBal)
                sSQL += vbCrLf & ",(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName(Std.StdEnum.ColumnName.ICSendQty)
                sSQL += vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName(Std.StdEnum.ColumnName.ICSendBal)

                ' The closing quantity uses only flows after the month (month > t.monthnum). If
                ' month 3 itself had 20 in and 5 out, closing is 80 + 20 - 5 = 95, which equals
                ' 100 - 10 + 5 when later months hold the other 10 in and 5 out.
                sSQL += vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                sSQL += vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                sSQL += vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName(Std.StdEnum.ColumnName.ICEndQty)
                sSQL += vbCrLf & ",((select onhand*aprice From goods where goodsid=T.goodsid)"
                sSQL += vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                sSQL += vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName(Std.StdEnum.ColumnName.ICEndBal)

                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICBegDiff)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICSumRecDiff)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICSumSendDiff)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICRecDiff)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICSendDiff)
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICEndDiff)

                ' Grouping by year, month, goodsid and code gives one result row per item-month
                ' that had any movement; months without flow for an item produce no row.
                sSQL += vbCrLf & " from (SELECT  year(g.billdate) as yearnum,month(g.billdate) as monthnum,g.goodsid,D.CODE AS GOODS_CODE  FROM detailbillflow G  LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID "
                sSQL += vbCrLf & " WHERE year(g.billdate)= " & CurrentRowItem.Year & " and month(g.billdate) Between " & CurrentRowItem.BegPeriod _
                    & "  And  " & CurrentRowItem.EndPeriod & "  group by year(g.billdate),month(g.billdate),g.goodsid,D.CODE) as t ORDER BY 1,2  "

            Else
                ' With either table missing, an empty query is passed on.
                sSQL = ""
            End If
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns the Version text from the first ACCINFO row in Version order, or "" when the table
    ''' is empty; TransferICBal and TransferICList use it to pick their query layout.
    ''' </summary>
    Private Function GetVersion() As String


        Dim sSQL As String
        sSQL = "select Version "
        sSQL += vbCrLf & " from ACCINFO order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        Dim RS As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        ' An empty result returns "", and that value sorts below "8.6", so such sets get the older
        ' layout.
        If Common.CheckEmpty(RS) Then
            Return ""
        End If
        ' The cell is returned as stored; the implicit conversion to String applies.
        Return RS.Rows(0).Item(0)

    End Function


    ''' <summary>
    ''' Builds one Union All query of inventory documents in the date range. It covers eight bill
    ''' kinds, whose type codes 001 through 008 match TransferICBussType. The pre-8.6 layout names
    ''' counterparties from Vendor for purchases and from Client for sales, and takes the maker from
    ''' the OPERATOR column. The 8.6 layout joins client for every kind and looks up the maker's
    ''' name in operator.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""
        Dim tmpversion As String = GetVersion()

        ' The same string comparison on the version text as in TransferICBal.
        If tmpversion < "8.6" Then
            ' Only these four tables are checked, although the union also reads CRecieved,
            ' PReturn, Invoice, CSale, Deputesettlement, SReturn, DetailBillFlow and their detail
            ' tables.
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Recieved") = True And _
               SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Goods") = True _
                And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Vendor") = True _
                And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") = True Then

                ' The list id is NULL for every row, leaving the numbering to the receiving side.
                sSQL = "SELECT null" & AppendColName(Std.StdEnum.ColumnName.ICListID) ''流水帐号
                ' Casting the type code to Varchar(20) fixes the column type for the whole union,
                ' since the later branches use plain literals.
                sSQL += vbCrLf & ",Cast('001' AS Varchar(20)) " & AppendColName(Std.StdEnum.ColumnName.ICTypeCode) & "" ''帐簿类型
                sSQL += vbCrLf & ", R.Code " & AppendColName(Std.StdEnum.ColumnName.ICListNo) '' 单据号码
                sSQL += vbCrLf & ",Cast(R.BillDate AS DateTime)" & AppendColName(Std.StdEnum.ColumnName.ICListDate) ''单据日期
                ' Purchase-side documents (001 to 003) put the warehouse in the stock column and
                ' leave the send column empty; sale-side documents (004 to 008) do the reverse.
                sSQL += vbCrLf & ",R.STOREID" & AppendColName(Std.StdEnum.ColumnName.ICStockCode) '' 库存编码
                ' Every branch after the first must keep exactly these 15 columns in this order,
                ' because Union All matches them by position.
                sSQL += vbCrLf & ", ''" & AppendColName(Std.StdEnum.ColumnName.ICSendStockCode) ''调拨仓库编码
                sSQL += vbCrLf & ",V.SHORTNAME " & AppendColName(Std.StdEnum.ColumnName.ICCustomName) ''客户
                sSQL += vbCrLf & ", G.Code " & AppendColName(Std.StdEnum.ColumnName.ICItemCode) ''货品编号
                sSQL += vbCrLf & ",S.UnitPrice " & AppendColName(Std.StdEnum.ColumnName.ICPrice) ''单价
                sSQL += vbCrLf & ",S.UnitQty " & AppendColName(Std.StdEnum.ColumnName.ICQty) ''数量
                sSQL += vbCrLf & ",S.UnitPrice * S.UnitQty" & AppendColName(Std.StdEnum.ColumnName.ICAmount) ''' 金额
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICPlanPrice) ''计划单价
                sSQL += vbCrLf & ",0" & AppendColName(Std.StdEnum.ColumnName.ICPlanAmount) ''计划金额
                sSQL += vbCrLf & ",R.MEMO" & AppendColName(Std.StdEnum.ColumnName.ICSummary) ''摘要
                sSQL += vbCrLf & ",R.OPERATOR " & AppendColName(Std.StdEnum.ColumnName.ICMaker) ''制单人

                ' Dates are compared as yyyy-mm-dd text from convert style 23 against the
                ' GetBegDate and GetEndDate bounds, which assumes those helpers return the same
                ' text format.
                sSQL += vbCrLf & " FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G " _
                    & "ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID " _
                    & "where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                ' Type 002 reads the second receipt table pair with the same columns as 001.
                sSQL += vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                    & " FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"
                sSQL += vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                    & " FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  Vendor V ON R.VendorID = V.VendorID where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"


                ' From type 004 onwards the counterparty comes from Client, and STOREID moves to
                ' the send stock column.
                sSQL += vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                    & " FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"
                sSQL += vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                    & " FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"


                sSQL += vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                    & " FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"
                ' Type 007 takes POS retail lines directly from DetailBillFlow rows with BillType
                ' 14. Price and quantity come from OutPrice and Unitqty, a fixed text stands in
                ' for customer and summary, and the maker is empty.
                sSQL += vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS Vendor_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR " _
                    & " FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"


                ' The final Order by 2,3,4 applies to the whole union, sorting by type code,
                ' document number and date.
                sSQL += vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " _
                    & " FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "' Order by 2,3,4"

            Else
                ' If any of the four checked tables is missing, an empty query is passed on.
                sSQL = ""
            End If
        Else 'version>=8.6
            ' The 8.6 layout also requires the client and operator tables, since every branch
            ' joins them.
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Recieved") = True And _
               SQLOperator.CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") = True _
                And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "Goods") = True _
                And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "client") = True _
                    And SQLOperator.CheckTable(CurrentRowItem.ItemConn, "operator") = True Then


                sSQL = "SELECT null" & AppendColName(Std.StdEnum.ColumnName.ICListID) ''流水帐号
                sSQL += vbCrLf & " ,Cast('001' AS Varchar(20)) " & AppendColName(Std.StdEnum.ColumnName.ICTypeCode) & "" ''帐簿类型
                sSQL += vbCrLf & " , R.Code " & AppendColName(Std.StdEnum.ColumnName.ICListNo) '' 单据号码
                sSQL += vbCrLf & " ,Cast(R.BillDate AS DateTime)" & AppendColName(Std.StdEnum.ColumnName.ICListDate) ''单据日期
                sSQL += vbCrLf & " ,R.STOREID" & AppendColName(Std.StdEnum.ColumnName.ICStockCode) '' 库存编码
                sSQL += vbCrLf & " , ''" & AppendColName(Std.StdEnum.ColumnName.ICSendStockCode) ''调拨仓库编码
                sSQL += vbCrLf & " ,V.SHORTNAME " & AppendColName(Std.StdEnum.ColumnName.ICCustomName) ''客户
                sSQL += vbCrLf & " , G.Code " & AppendColName(Std.StdEnum.ColumnName.ICItemCode) ''货品编号
                sSQL += vbCrLf & " ,S.UnitPrice " & AppendColName(Std.StdEnum.ColumnName.ICPrice) ''单价
                sSQL += vbCrLf & " ,S.UnitQty " & AppendColName(Std.StdEnum.ColumnName.ICQty) ''数量
                sSQL += vbCrLf & " ,S.UnitPrice * S.UnitQty" & AppendColName(Std.StdEnum.ColumnName.ICAmount) ''' 金额
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICPlanPrice) ''计划单价
                sSQL += vbCrLf & " ,0" & AppendColName(Std.StdEnum.ColumnName.ICPlanAmount) ''计划金额
                sSQL += vbCrLf & " ,R.MEMO" & AppendColName(Std.StdEnum.ColumnName.ICSummary) ''摘要
                ' The maker is the operator name from the operator table, joined on opid, in place
                ' of the stored OPERATOR text of the older layout.
                sSQL += vbCrLf & " ,O.OPNAME " & AppendColName(Std.StdEnum.ColumnName.ICMaker) ''制单人

                ' Purchase documents here join client on clientID, where the older layout joins
                ' Vendor on VendorID.
                sSQL += vbCrLf & "  FROM Recieved R INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID INNER JOIN Goods G " _
                    & "ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID " _
                    & " LEFT JOIN operator o on o.opid=R.opid " _
                    & "where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                sSQL += vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                    & " FROM CRecieved R INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID " _
                    & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                sSQL += vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                    & " FROM PReturn R INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID LEFT JOIN  client V ON R.clientID = V.clientID " _
                    & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"


                sSQL += vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                    & " FROM Invoice R INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId " _
                    & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"
                sSQL += vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                    & " FROM CSale R INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId " _
                    & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"


                sSQL += vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                    & " FROM Deputesettlement R INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId " _
                    & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"


                ' The POS branch matches the older one, with no client or operator join and an
                ' empty maker.
                sSQL += vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS client_ShortName, G.Code AS Goods_Code, R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR " _
                    & " FROM DetailBillFlow R INNER JOIN Goods G ON R.GoodsID = G.GoodsID  WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"


                sSQL += vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " _
                    & " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code, S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " _
                    & " FROM SReturn  R INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID INNER JOIN Goods G ON S.GoodsID = G.GoodsID  LEFT JOIN Client V ON R.ClientId = V.ClientId  " _
                    & " LEFT JOIN operator o on o.opid=R.opid  where convert(varchar(10),billdate,23) BETWEEN '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "' Order by 2,3,4"

            Else
                ' With any required table missing, an empty query is passed on.
                sSQL = ""
            End If
        End If


        ' Both layouts and the empty case all end with a single TranData call, whose result is
        ' returned.
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Purchases, sales, wages and fixed assets each pass an empty query string to TranData and
    ''' return its result.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    '工资
    Protected Overrides Function TransferWage() As Boolean
        ' The wage transfer likewise passes an empty string.
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    '固定资产
    Protected Overrides Function TransferFA_Cate() As Boolean
        ' The three fixed asset methods (category, card, depreciation) each pass an empty query
        ' string.
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
End Class
