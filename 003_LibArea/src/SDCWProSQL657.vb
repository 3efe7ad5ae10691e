' Migrates ledger, inventory and fixed-asset data out of SQL Server account databases by
' overriding the Std.LibFinCollect hooks. Initial registers the table checks, InstallResults and
' GetAccounts find the installed program and its account databases, and GetYears and GetPeriods
' derive the selectable range. Each Transfer method builds one SELECT, renames its columns with
' AppendColName and hands it to CurrentTransfer.TranData. The year, period and transfer methods
' read values that GetAccounts stored on each FinRowItem (connection, start year and start month)
' back through CurrentRowItem. They reuse CurrentRowItem.ItemConn by overwriting its CommandText,
' so each query replaces the previous command. Project type codes 1 to 5 are fixed in
' TransferProjectType and reused as slot positions in TransferAccount, TransferBalance and
' TransferVoucher, so those methods must stay in step.
Imports System
Imports System.Collections.Generic

Imports System.Data
Imports System.Data.OleDb
Imports Std
Imports Core

''' <summary>
''' The class declares no fields of its own. All state it reads or changes lives in
''' CurrentMainConfig, CurrentRowItem and CurrentTransfer from the base class.
''' </summary>
Public Class SDCWProSQL657
    Inherits Std.LibFinCollect

#Region "Init"
    ''' <summary>
    ''' Registers Std.Checker entries in four CheckService lists (GL, IC, FA and Wage). Each entry
    ''' pairs a numeric id with a table name. Some entries carry only an id, and the same table can
    ''' appear under several ids, e.g. AA_CRED under 105, 110 and 106.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' The SQL built throughout the class uses SQL Server forms such as ISNULL,
        ' convert(datetime, ...) and the [db]..table syntax, which matches this provider type.
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MSSQL
        'GL
        '模拟摸底任务
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "AL_SUBJECT"))

        '登账任务1-8 
        '表1
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "AA_CRED"))
        '表2
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "AA_CREDITEM"))
        '表3
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "AL_SUBJECT"))
        '表4
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "L_TRADER"))
        '表5
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "L_EMPLOY"))
        '表6
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "L_GOODS"))

        '月结任务
        '表1
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "AA_CRED"))
        '表2
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "AA_CREDITEM"))
        '表3
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "AL_SUBJECT"))

        '年结任务1-7
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101))

        '数据 摸底任务
        '表1
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_TRADER"))
        '表2
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_DEPARTMENT"))
        '表3
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_EMPLOY"))
        '表4
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "L_GOODS"))
        '表5
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "AL_PROJECT"))
        '执行任务
        '表1
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_TRADER"))
        '表2
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_DEPARTMENT"))
        '表3
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_EMPLOY"))
        '表4
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "L_GOODS"))
        '表5
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "AL_PROJECT"))

        '报账
        '表1
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AA_CRED"))
        '表2
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AA_CREDITEM"))
        '表3
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AL_SUBJECT"))
        '表4
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "AL_CREDTYPE"))
        '表5
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "M_OPERATOR"))
        '表6
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "L_TRADER"))
        '表7
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "L_DEPARTMENT"))
        '表8
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "L_EMPLOY"))
        '表9
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "L_GOODS"))

        '进销存模块  速达免加密无账套，账套不可恢复
        '单据流核心表
        '库存数据
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "aa_storebalance"))
        '4
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "aa_billflow"))
        '单据类型
        '5    有外加表
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "l_billtype"))

        '采购业务（采购入库）
        '7
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "l_trader"))
        ' Together with the l_trader entry above, group 209 lists every table TransferIC_Buy
        ' reads: traders, am_kind, goods, units and operators for lookups, plus the purchase
        ' header and detail tables.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "am_kind"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "l_goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "l_unit"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "m_operator"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "p_purchasedetail"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "p_purchase"))

        '元数据
        '1
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, "l_GoodsType"))

        '2
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "l_goodstype"))
        ' Group 203 covers the three tables TransferICItem reads: l_goodstype for the category
        ' code, am_kind for the type id, and l_goods itself.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "am_kind"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "l_goods"))

        '销售业务（销售出库） 
        ' 有外加表
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "l_Store"))
        ' Group 207 names the store table, the goods table and aa_billflow, which TransferICStock,
        ' the item-code lookups and TransferICList/TransferICBussType read.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "l_goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "aa_billflow"))
        '10
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "am_kind"))
        ' Group 210 mirrors group 209 for the sales side and ends with s_sale and s_saledetail,
        ' the pair TransferIC_Sale joins on billid.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "l_trader"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "l_goods"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "l_unit"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "m_operator"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "s_sale"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "s_saledetail"))
        '9
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, "l_STORE"))
        '存货类别
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, "am_kind"))

        '资产模块
        'aa_msfasset    折叠表
        'af_fixedasset  af_fixedasset 卡片表
        '、、外加表
        'al_fadeprmethod 折旧方法
        '摸底任务
        '1   未使用aa_msfasset ，外加默认值折旧方法【无】
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "aa_msfasset"))
        ' Group 404 lists the four tables TransferFA_Card touches: the card table, its type and
        ' depreciation-method lookups, and aa_msfasset for the accumulated-depreciation subquery.
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "af_fixedasset"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "al_fatype"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "al_fadeprmethod"))
        '2
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, "al_fatype"))
        '3
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "aa_msfasset"))
        ' Group 406 pairs aa_msfasset with af_fixedasset, the two tables joined in
        ' TransferFA_Depreciation.
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "af_fixedasset"))

        '工资模块
        '1
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301))
    End Sub
#End Region

#Region "获取账套"
    ''' <summary>
    ''' Answers False unconditionally, without any lookup.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Returns at most one SearchParameter labelled with the installed program's name and version.
    ''' The 32-bit Uninstall key is searched first, and Wow6432Node only when the first search finds
    ''' no name. A version that does not contain 6.5 exits with the Nothing assigned on entry, not
    ''' an empty list.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        InstallResults = Nothing
        Dim al As New List(Of Std.SearchParameter)
        Dim strRegName As String = ""
        Dim strzcb As String = ""
        Dim strregversion As String = ""

        '[HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\速达财务软件2012 (速达财务软件2012)]
        SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*速达财务*", strRegName, strregversion)
        ' DisplayName is filled as soon as a subkey name matches, even when its version is empty.
        ' A match in the first view therefore skips the Wow6432Node search.
        If strRegName <> "" Then
            If strregversion <> "" Then
                ' Like with *6.5* accepts any version holding 6.5 anywhere, e.g. 6.5 or 16.50. A
                ' non-match leaves through Exit Function and returns Nothing.
                If Not strregversion Like "*6.5*" Then
                    Exit Function
                End If
                ' SearchRegedit has already stripped the version from the name, so DisplayName
                ' "Prog 6.5" with version "6.5" becomes the label "Prog V6.5".
                al.Add(New SearchParameter(strRegName & " V" & strregversion, ""))
            End If
        Else
            '64位系统
            SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*速达财务*", strRegName, strregversion)
            If strRegName <> "" Then
                If strregversion <> "" Then
                    If Not strregversion Like "*6.5*" Then
                        Exit Function
                    End If
                    al.Add(New SearchParameter(strRegName & " V" & strregversion, ""))
                End If
            End If
        End If

        ' The list is empty when no name was found in either view, or when the found name had no
        ' version.
        Return al

    End Function
    ''' <summary>
    ''' Scans the subkeys of HKLM\strzcb for the first one whose DisplayName matches the Like
    ''' pattern LikeName and that has a non-empty DisplayVersion, and returns both through ByRef.
    ''' The outputs are written but never cleared, so callers pass them in empty to tell "not found"
    ''' apart. InstallResults does this.
    ''' </summary>
    Private Shared Sub SearchRegedit(ByVal strzcb As String, _
                            ByVal LikeName As String, _
                            ByRef DisplayName As String, _
                            ByRef DisplayVersion As String)

        Dim childkey As Microsoft.Win32.RegistryKey = Nothing
        Dim rootkey As Microsoft.Win32.RegistryKey
        ' OpenSubKey returns Nothing for a missing key. The check below turns that into an early
        ' exit with the outputs untouched.
        rootkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strzcb)
        Dim LastName As String


        '[HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\速达财务软件2012 (速达财务软件2012)]
        If rootkey Is Nothing Then
            Exit Sub
        End If
        Dim myKeys As String()
        ' Any registry exception is swallowed by the empty Catch. The outputs keep whatever the
        ' loop had written before the failure.
        Try
            myKeys = rootkey.GetSubKeyNames()

            For i As Integer = 0 To myKeys.Length - 1

                LastName = myKeys(i)
                ' Only one child key is held open at a time: the previous one is closed before the
                ' next is opened.
                If childkey IsNot Nothing Then childkey.Close()
                childkey = rootkey.OpenSubKey(LastName)
                ' A subkey that cannot be opened comes back as Nothing and is skipped.
                If childkey Is Nothing Then Continue For
                Dim CurrentDisplayName As String = ""
                CurrentDisplayName = childkey.GetValue("DisplayName")
                '如果有这个软件名字
                If Not CurrentDisplayName Like LikeName Then
                    Continue For
                End If
                DisplayName = CurrentDisplayName
                ' A subkey without DisplayVersion gives an empty version, and the scan goes on
                ' with DisplayName already set.
                DisplayVersion = Convert.ToString(childkey.GetValue("DisplayVersion")).Trim

                ' Only a non-empty version ends the scan. Otherwise a later matching subkey may
                ' overwrite DisplayName.
                If DisplayVersion <> "" Then
                    ' Removes the version text from the name, e.g. name "Prog 6.5" with version
                    ' "6.5" gives "Prog". This runs before the leading V is dropped, so a version
                    ' "V6.5" is searched in the name as "V6.5".
                    If DisplayName.Contains(DisplayVersion) Then DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    ' Drops one leading V or v, so "V6.5" becomes "6.5".
                    If DisplayVersion.ToUpper.StartsWith("V") Then DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    ' The first match that has a version wins, and no later subkeys are read.
                    Exit For
                End If

            Next
        Catch
        Finally
            ' The parent key and the last subkey are closed here, including after an exception.
            If childkey IsNot Nothing Then childkey.Close()
            If rootkey IsNot Nothing Then rootkey.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Builds one FinRowItem per account set found on the server. Code is a zero-based three-digit
    ''' counter, ItemConn is a connection to that set's database, and ExpPara("DBName") holds the
    ''' database name. The start and current year and month come from OnGetKingDeeOption. When
    ''' AccountLoadCate is Normal, the sets come from the ACCSET catalogue table; any other value
    ''' scans databases by name.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim rtValue As Core.DataProvider
        GetAccounts = Nothing
        Dim m As Integer
        Dim ls As New List(Of Std.FinRowItem)
        Dim strSQL As String = ""
        ' MainConn is replaced by a provider pointed at master, so the sysdatabases query and the
        ' cross-database SELECTs below run from there. The assignment stays on CurrentMainConfig
        ' after the method returns.
        CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.DataBase, "master")
        Dim ex_DataTable As Object
        If Me.AccountLoadCate = StdEnum.LoadCate.Normal Then
            strSQL = "select name "
            strSQL += vbCrLf + " from sysdatabases"
            ' Matching on upper(name) makes the test independent of how the database name's case
            ' is stored. Because database names are unique, at most one row comes back.
            strSQL += vbCrLf + " where upper(name) = 'SDCW6008_CWACCSET'"
            strSQL += vbCrLf + " order by name"
            CurrentMainConfig.MainConn.CommandText = strSQL
            ex_DataTable = CurrentMainConfig.MainConn.GetDataTable()
            If Not Core.Common.CheckEmpty(ex_DataTable) Then
                strSQL = ""
                ' Each catalogue database found adds one SELECT to a UNION ALL. The first one gets
                ' no union keyword because m is 0.
                For m = 0 To ex_DataTable.Rows.Count - 1
                    If m <> 0 Then strSQL += vbCrLf + vbCrLf + " Union All " + vbCrLf
                    ' Mid(name, 1, Len(name) - 8) drops the last eight characters, so
                    ' SDCW6008_CWACCSET (17 characters) yields SDCW6008_. Prefixed to ACCSET.NAME,
                    ' it gives the account database name used for the connection below.
                    strSQL += vbCrLf + " select '" & Mid(ex_DataTable.Rows(m).item(0), 1, Len(ex_DataTable.Rows(m).item(0)) - 8) & "' + NAME "
                    ' The display name gets a marker suffix when DELFLAG is '1', so deleted sets
                    ' still appear in the list but are labelled.
                    strSQL += vbCrLf + ", NAME + case when DELFLAG='1' then '(已删除)' else '' end "
                    strSQL += vbCrLf + ", CORPNAME"
                    strSQL += vbCrLf + " from " & ex_DataTable.Rows(m).item(0) & ".dbo.ACCSET "
                Next
                ' order by 1 sorts on the built database name, and that order fixes which set
                ' receives code 000, 001 and so on.
                strSQL += vbCrLf + " order by 1"
                CurrentMainConfig.MainConn.CommandText = strSQL
                ex_DataTable = CurrentMainConfig.MainConn.GetDataTable()
                For m = 0 To ex_DataTable.Rows.Count - 1
                    ' Column 0, the database name, selects the database for this row's own
                    ' provider, which is derived from the master connection.
                    rtValue = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.DataBase, ex_DataTable.Rows(m).Item(0))
                    Dim Row As New Std.FinRowItem
                    ' Format(m, "000") gives 000 for the first row and 001 for the second. Codes
                    ' follow the sorted order, not any id stored in the data.
                    Row.Code = Format(m, "000")
                    Row.Name = Core.Common.FormatValue(ex_DataTable.Rows(m).Item(1))
                    Row.CompanyName = Core.Common.FormatValue(ex_DataTable.Rows(m).Item(2))
                    Row.ExpPara.Add("DBName", Core.Common.FormatValue(ex_DataTable.Rows(m).Item(0)))
                    ' AcctInfo_UseMonth later sets the first period GetPeriods offers in the start
                    ' year. AcctInfo_UseYear chooses the branch in TransferBalance.
                    OnGetKingDeeOption(rtValue, Row.AcctInfo_UseYear, Row.AcctInfo_UseMonth, Row.AcctInfo_CurrentYear, Row.AcctInfo_CurrentMonth)
                    Row.ItemConn = rtValue
                    ls.Add(Row)
                Next
            End If
        Else
            ' In this path, GetDataBases is given two table names. The filter below uses its COL1
            ' column, and the loop reads column 0 as the database name.
            ex_DataTable = Core.SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "aa_cred,AM_SYSPARAM")
            If Not Core.Common.CheckEmpty(ex_DataTable) Then
                ' A DataView with a row filter, followed by ToTable, copies only the matching
                ' rows. like 'SDCW6008%' is a prefix match.
                ex_DataTable = New DataView(ex_DataTable, "COL1 like 'SDCW6008%'", "", DataViewRowState.CurrentRows).ToTable
            End If
            If Not Core.Common.CheckEmpty(ex_DataTable) Then
                strSQL = ""
                For m = 0 To ex_DataTable.Rows.Count - 1
                    ' Databases whose name contains Template are skipped. String.Contains is
                    ' case-sensitive, so only that exact spelling is excluded.
                    If Core.Common.FormatValue(ex_DataTable.rows(m).item(0)).ToString.Contains("Template") Then
                        Continue For
                    End If
                    ' The union keyword is added only once strSQL already holds a SELECT, so
                    ' skipped names never leave a dangling union all.
                    If strSQL <> "" Then strSQL += vbCrLf + " union all "
                    strSQL += vbCrLf + "Select '" & Core.Common.FormatValue(ex_DataTable.rows(m).item(0))
                    strSQL += "',(select DATAVALUE "
                    ' Square brackets let the database name be used as an identifier, and the
                    ' db..AM_SYSPARAM form takes the default schema.
                    strSQL += vbCrLf + " from [" & Core.Common.FormatValue(ex_DataTable.rows(m).item(0)) & "]..AM_SYSPARAM"
                    ' The scalar subquery yields NULL when no COMPANYNAME row exists. SQL Server
                    ' raises an error if more than one row matches.
                    strSQL += vbCrLf + " WHERE upper(NAME)='COMPANYNAME')"
                Next
                If strSQL <> "" Then strSQL += vbCrLf + " order by 1"
                Me.CurrentMainConfig.MainConn.CommandText = strSQL
                ex_DataTable = Me.CurrentMainConfig.MainConn.GetDataTable()
                If Not Core.Common.CheckEmpty(ex_DataTable) Then
                    For m = 0 To ex_DataTable.Rows.Count - 1
                        rtValue = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.DataBase, Core.Common.FormatValue(ex_DataTable.Rows(m).Item(0)))
                        Dim Row As New Std.FinRowItem
                        Row.Code = Format(m, "000")
                        ' Name and CompanyName both come from the COMPANYNAME value, because this
                        ' path has no separate account-set name.
                        Row.Name = Core.Common.FormatValue(ex_DataTable.Rows(m).Item(1))
                        Row.CompanyName = Core.Common.FormatValue(ex_DataTable.Rows(m).Item(1))
                        Row.ExpPara.Add("DBName", Core.Common.FormatValue(ex_DataTable.Rows(m).Item(0)))
                        OnGetKingDeeOption(rtValue, Row.AcctInfo_UseYear, Row.AcctInfo_UseMonth, Row.AcctInfo_CurrentYear, Row.AcctInfo_CurrentMonth)
                        Row.ItemConn = rtValue
                        ls.Add(Row)
                    Next
                End If
            End If
        End If
        Return ls
    End Function
    ''' <summary>
    ''' Zeroes the four ByRef outputs, then fills them from the STARTYEAR, STARTMONTH, CURRACCYEAR
    ''' and CURRACCMONTH rows of AM_SYSPARAM in the given database. An empty result keeps all four
    ''' at 0.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As Core.DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        ' upper(NAME) is used in the filter and also returned as column 1, so the Select Case
        ' below can match the parameter name regardless of how it is stored.
        db.CommandText = "Select DATAVALUE, upper(NAME) from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'or upper(NAME)='STARTMONTH' or upper(NAME)='CURRACCYEAR' or upper(NAME)='CURRACCMONTH' "
        Dim tmp As DataTable = db.GetDataTable()
        If Common.CheckEmpty(tmp) Then
            Exit Sub
        Else
            ' Values are matched to the outputs by parameter name, so row order does not matter
            ' and a missing row leaves its output at 0.
            For Each dr As DataRow In tmp.Rows
                Select Case CStr(Common.FormatValue(dr.Item(1)))
                    ' FormatValue with Num converts the stored value to a number before it is
                    ' assigned to the Integer output.
                    Case "STARTYEAR" : FStartYear = Common.FormatValue(dr.Item(0), Core.Enums.iDataFormat.Num)
                    Case "STARTMONTH" : FStartPeriod = Common.FormatValue(dr.Item(0), Core.Enums.iDataFormat.Num)
                    Case "CURRACCYEAR" : FCurrYear = Common.FormatValue(dr.Item(0), Core.Enums.iDataFormat.Num)
                    Case "CURRACCMONTH" : FCurrPeriod = Common.FormatValue(dr.Item(0), Core.Enums.iDataFormat.Num)
                End Select
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty string. GetAccounts stores company names on each row instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        GetCompanyName = ""
    End Function

#End Region

#Region "获取年度"
    ''' <summary>
    ''' Returns every year from STARTYEAR to CURRACCYEAR inclusive, read from the selected row's
    ''' database. For example, a start year two below the current year gives three entries.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        GetYears = Nothing
        Dim ls As New List(Of Integer)
        Dim i As Integer
        Dim FStartYear As Integer
        Dim FCurrYear As Integer

        Dim sql As String
        sql = " Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'"
        CurrentRowItem.ItemConn.CommandText = sql
        Dim mtb As DataTable = CurrentRowItem.ItemConn.GetDataTable
        ' When no STARTYEAR row exists, both years stay 0 and the check below returns Nothing
        ' instead of a list.
        If Not Core.Common.CheckEmpty(mtb) Then
            FStartYear = Common.FormatValue(mtb.Rows(0).Item(0), Core.Enums.iDataFormat.Num)
            ' SD_Option overwrites the CommandText set above. The first result is already held in
            ' mtb, so reusing the connection here does not disturb it.
            FCurrYear = Common.FormatValue(SD_Option("CURRACCYEAR"), Core.Enums.iDataFormat.Num)
        End If

        If FStartYear <= 0 Then Exit Function
        ' If CURRACCYEAR is below STARTYEAR, the loop body never runs and an empty list is
        ' returned.
        For i = FStartYear To FCurrYear
            ls.Add(i)
        Next
        Return ls
    End Function
    ''' <summary>
    ''' Returns the DATAVALUE of the named AM_SYSPARAM row through CurrentRowItem.ItemConn, with the
    ''' name upper-cased on both sides, e.g. "MainVer" is looked up as MAINVER. A missing table or
    ''' no matching row gives "". If several rows match, the first row's value is returned.
    ''' </summary>
    Private Function SD_Option(ByVal str As String) As String
        CurrentRowItem.ItemConn.CommandText = "Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='" & UCase(str) & "'"
        Dim mtb As DataTable = CurrentRowItem.ItemConn.GetDataTable
        If IsNothing(mtb) OrElse mtb.Rows.Count = 0 Then
            Return ""
        Else
            Return mtb.Rows(0).Item(0)
        End If
    End Function
#End Region

#Region "获取期间"
    ''' <summary>
    ''' Returns months 1 to 12 for the selected year, except that the start year begins at
    ''' AcctInfo_UseMonth. For example, a use month of 4 in the start year gives 4 through 12, nine
    ''' periods. A year outside STARTYEAR..CURRACCYEAR returns Nothing.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        GetPeriods = Nothing
        Dim ls As New List(Of Integer)
        Dim IntYear As Integer
        Dim FStartYear As Integer
        Dim FCurrYear As Integer

        Dim i As Integer
        ' Both bounds are read fresh from the database on each call, through two SD_Option
        ' queries.
        FStartYear = Common.FormatValue(SD_Option("STARTYEAR"), Core.Enums.iDataFormat.Num)
        FCurrYear = Common.FormatValue(SD_Option("CURRACCYEAR"), Core.Enums.iDataFormat.Num)
        IntYear = CurrentRowItem.Year
        ' Both ends are inclusive, so the start year and the current year themselves pass.
        If IntYear < FStartYear OrElse IntYear > FCurrYear Then
            Exit Function
        End If
        ' Only the start year is shortened. The current year is not cut at CURRACCMONTH and gets
        ' all twelve months.
        If FStartYear = IntYear Then
            For i = CurrentRowItem.AcctInfo_UseMonth To 12
                ls.Add(i)
            Next
        Else
            For i = 1 To 12
                ls.Add(i)
            Next
        End If
        Return ls
    End Function
#End Region

#Region "迁移"

#Region "账务"
    '科目
    Protected Overrides Function TransferDefine() As Boolean
        ' Uses the base class's GetDefineData query unchanged.
        TransferDefine = CurrentTransfer.TranData(MyBase.GetDefineData)
    End Function
    '期间
    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        ' Period rows come from the base class's Normal period query. The result of TranData
        ' replaces the False assigned just before.
        TransferPeriod = CurrentTransfer.TranData(MyBase.GetPeriodSQL(Core.Enums.ePeriodType.Normal))
    End Function
    '核算项目
    Protected Overrides Function TransferProject() As Boolean
        ' Sends one UNION ALL of every project item with its type code: 1 traders, 2 departments,
        ' 3 employees, 4 goods and 5 projects. Each item is a level-1 detail with no parent. These
        ' codes must match TransferProjectType and the AcctProjTypeCode slots in TransferAccount.
        Dim fSQL As String = ""
        ' AppendColName names only the first SELECT's columns. UNION ALL takes its column names
        ' from the first branch, so later branches only need to keep the same column order.
        fSQL = "Select '1'" & Me.AppendColName("ProjTypeCode")
        ' SD_Cast makes every code and name varchar(40), so the five branches line up. Departments
        ' and projects supply numeric ids as codes, e.g. DEPARTMENTID 7 becomes '7'.
        fSQL += vbCrLf & "," & SD_Cast("CODE") & Me.AppendColName("ProjCode")
        fSQL += vbCrLf & "," & SD_Cast("NAME") & Me.AppendColName("ProjName")
        fSQL += vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        fSQL += vbCrLf & " ,1" & Me.AppendColName("ProjLevel")
        fSQL += vbCrLf & " ,1" & Me.AppendColName("ProjIsDetail")
        fSQL += vbCrLf & " From L_TRADER  "       '往来单位
        ' Rows with traderid -1 are left out of the trader projects.
        fSQL += vbCrLf & "where traderid <>-1 "
        fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
        fSQL += vbCrLf & " Select '2'"
        fSQL += vbCrLf & "," & SD_Cast("DEPARTMENTID")
        fSQL += vbCrLf & "," & SD_Cast("NAME")
        fSQL += vbCrLf & ",''"
        fSQL += vbCrLf & " ,1"
        fSQL += vbCrLf & " ,1"
        fSQL += vbCrLf & " From L_DEPARTMENT"  '部门
        fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
        fSQL += vbCrLf & " Select '3'"
        fSQL += vbCrLf & "," & SD_Cast("CODE")
        fSQL += vbCrLf & "," & SD_Cast("NAME")
        fSQL += vbCrLf & ",'',1,1"
        fSQL += vbCrLf & " From L_EMPLOY"     '职员
        fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
        fSQL += vbCrLf & " Select '4'"
        fSQL += vbCrLf & "," & SD_Cast("CODE")
        fSQL += vbCrLf & "," & SD_Cast("NAME")
        fSQL += vbCrLf & ",'',1,1"
        fSQL += vbCrLf & " From L_GOODS"      '商品
        fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
        fSQL += vbCrLf & " Select '5'"
        fSQL += vbCrLf & "," & SD_Cast("PROJECTID")
        fSQL += vbCrLf & "," & SD_Cast("NAME")
        fSQL += vbCrLf & ",'',1,1"
        fSQL += vbCrLf & " From AL_PROJECT"   '项目
        ' Sorts by type code and then by code text. Because the codes are varchar, they sort as
        ' text, so '10' comes before '9'.
        fSQL += vbCrLf & vbCrLf & " Order by 1,2"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '核算项目类别
    Protected Overrides Function TransferProjectType() As Boolean
        ' Emits one row per project type whose source table has rows. SELECT distinct of a
        ' constant over a table returns one row when the table has rows and none when it is empty,
        ' so a database without departments sends no type 2.
        Dim fSQL As String = ""
        fSQL += vbCrLf & " SELECT distinct '1'" & Me.AppendColName("ProjTypeCode")
        fSQL += vbCrLf & ",'往来核算'" & Me.AppendColName("ProjTypeName")
        fSQL += vbCrLf & " FROM L_TRADER"        '往来单位
        fSQL += vbCrLf & " union all "
        fSQL += vbCrLf & " SELECT distinct '2','部门核算'"
        fSQL += vbCrLf & " FROM L_DEPARTMENT "   '部门
        fSQL += vbCrLf & " union all "
        fSQL += vbCrLf & " SELECT distinct '3','人员核算'"
        fSQL += vbCrLf & " FROM L_EMPLOY "       '员工
        fSQL += vbCrLf & " union all "
        fSQL += vbCrLf & " SELECT distinct '4','产品核算'"
        fSQL += vbCrLf & " FROM L_GOODS "        '商品
        fSQL += vbCrLf & " union all "
        fSQL += vbCrLf & " SELECT distinct '5','项目核算'"
        fSQL += vbCrLf & " FROM AL_PROJECT "     '项目
        fSQL += vbCrLf & " ORDER BY 1"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    ''' <summary>
    ''' Wraps a column or literal in a varchar(40) cast, e.g. SD_Cast("CODE") gives "cast(CODE as
    ''' varchar(40))". TransferBalance also passes the literal "''" to get an empty varchar column.
    ''' SQL Server cuts longer text to 40 characters.
    ''' </summary>
    Private Function SD_Cast(ByVal sFeild As String) As String
        Return "cast(" & sFeild & " as varchar(40))"
    End Function
    '科目金额
    Protected Overrides Function TransferAccount() As Boolean
        ' Sends one row per account subject with its category, balance direction, project flags,
        ' quantity unit, rate-adjustment flag and currency code. distinct removes duplicate rows
        ' the joins could produce.
        Dim fSQL As String = ""
        fSQL = "SELECT distinct s.SUBCODE" & Me.AppendColName("AcctCode")
        fSQL += vbCrLf & ",s.name" & Me.AppendColName("AcctName")
        ' The effective type is b.subtypeid, or, when that is 0, the largest subtypeid among
        ' subjects sharing the first code character. It maps 0→6, 1 and 2→1, 3 and 4→2, 5→3, 6→4,
        ' and anything else (including NULL from an unmatched al_subtype) to 5. For example,
        ' subtypeid 0 on subject 1122 with a MAX of 1 across '1%' gives 1.
        fSQL += vbCrLf & "    ,case when (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=0 then 6"
        fSQL += vbCrLf & " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=1 then 1 "
        fSQL += vbCrLf & "  when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=2 then 1"
        fSQL += vbCrLf & " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=3 then 2"
        fSQL += vbCrLf & "  when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=4 then 2"
        fSQL += vbCrLf & " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=5 then 3"
        fSQL += vbCrLf & " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=6 then 4"
        fSQL += vbCrLf & "  else 5 end" & Me.AppendColName("AcctCate")
        ' isdebit*2-1 turns the 0/1 flag into 1/-1: isdebit 1 gives 1 and 0 gives -1.
        fSQL += vbCrLf & ",s.isdebit * 2 - 1 " & Me.AppendColName("AcctDC")
        ' Adds the five flags, so a subject with TOTRADER and TOEMP at 1 and the rest at 0 gives
        ' 2.
        fSQL += vbCrLf & ",s.TOTRADER + s.TODEPARTMENT + s.TOEMP + s.TOGOODS + s.TOPROJECT" & Me.AppendColName("AcctProjCount")
        ' Each flag set to 1 puts its fixed type code in its own slot, from 1 for traders to 5 for
        ' projects. Unset slots get ''. The slot position, not a count, identifies the type.
        fSQL += vbCrLf & ",case when s.TOTRADER =1 then '1' else '' end" & Me.AppendColName("AcctProjTypeCode1")
        fSQL += vbCrLf & ",case when s.TODEPARTMENT =1 then '2' else '' end" & Me.AppendColName("AcctProjTypeCode2")
        fSQL += vbCrLf & ",case when s.TOEMP =1 then '3' else '' end" & Me.AppendColName("AcctProjTypeCode3")
        fSQL += vbCrLf & ",case when s.TOGOODS =1 then '4' else '' end" & Me.AppendColName("AcctProjTypeCode4")
        fSQL += vbCrLf & ",case when s.TOPROJECT =1 then '5' else '' end" & Me.AppendColName("AcctProjTypeCode5")
        fSQL += vbCrLf & ",s.toqty" & Me.AppendColName("FX_SFSLHS")
        fSQL += vbCrLf & ",u.name" & Me.AppendColName("FX_SLHSUnit")
        fSQL += vbCrLf & ",s.isadjrate" & Me.AppendColName("FX_SFQMTH")  '是否调整汇率
        fSQL += vbCrLf & ",m.code" & Me.AppendColName("FX_WBBZ")   '外币币种
        fSQL += vbCrLf & " FROM AL_SUBJECT s"        '科目
        ' Left joins keep every subject even when the unit, currency or type lookup has no match;
        ' those columns are then NULL.
        fSQL += vbCrLf & " Left Join l_unit u on s.unitid = u.unitid"  '单位
        ' moneyid 0 is kept out of the join, so subjects with moneyid 0 get a NULL currency code.
        fSQL += vbCrLf & " Left Join AL_money m on s.moneyid = m.moneyid and m.moneyid <> 0 " '货币
        fSQL += vbCrLf & " left join al_subtype b on s.subtypeid=b.subtypeid "
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '期初余额（起用期间大于起始期间时，使用发生额=累计借方-累计贷方）
    Protected Overrides Function TransferBalance() As Boolean
        ' Sends opening balances as of period BegPeriod of the selected year, built in subquery AA
        ' at three levels: each non-detail subject rolled up from every subject whose code starts
        ' with its own, each subject with entries on its own, and each subject per combination of
        ' project codes. The branch decides whether the six cumulative columns are filled from
        ' subquery BB or sent as 0.
        Dim fSQL As String = ""
        Dim I As Integer, m As Integer
        '起始年等于起用年
        If CurrentRowItem.Year = CurrentRowItem.AcctInfo_UseYear Then
            fSQL += vbCrLf & "select  "
            fSQL += vbCrLf & " AA.code " & Me.AppendColName("AcctCode")
            fSQL += vbCrLf & ",AA.projCode1" & Me.AppendColName("ProjCode1")
            fSQL += vbCrLf & ",AA.projCode2" & Me.AppendColName("ProjCode2")
            fSQL += vbCrLf & ",AA.projCode3" & Me.AppendColName("ProjCode3")
            fSQL += vbCrLf & ",AA.projCode4" & Me.AppendColName("ProjCode4")
            fSQL += vbCrLf & ",AA.projCode5" & Me.AppendColName("ProjCode5")
            fSQL += vbCrLf & ",AA.begbal" & Me.AppendColName("BegBal")
            fSQL += vbCrLf & ",AA.begqty" & Me.AppendColName("BegQty")
            fSQL += vbCrLf & ",AA.wbcode" & Me.AppendColName("FX_CurNO")
            fSQL += vbCrLf & ",AA.wbname" & Me.AppendColName("FX_CurName")
            fSQL += vbCrLf & ",AA.wbbegbal" & Me.AppendColName("FX_BAmount_s")
            fSQL += vbCrLf & ",BB.LJJF" & Me.AppendColName("FX_LJ_JF")
            fSQL += vbCrLf & ",BB.LJDF" & Me.AppendColName("FX_LJ_DF")
            fSQL += vbCrLf & ",BB.LJJFWB" & Me.AppendColName("FX_LJ_JF_WB")
            fSQL += vbCrLf & ",BB.LJDFWB" & Me.AppendColName("FX_LJ_DF_WB")
            fSQL += vbCrLf & ",BB.LJJFSL" & Me.AppendColName("FX_LJ_JF_SL")
            fSQL += vbCrLf & ",BB.LJDFSL" & Me.AppendColName("FX_LJ_DF_SL")
            fSQL += vbCrLf & " from "
            fSQL += vbCrLf & "(select p.subCode as code"
            ' Fills projCode1..projCode5 with cast('' as varchar(40)) so the rollup branch has the
            ' same column types as the project branch. The Select Case places each alias right
            ' after its own cast.
            For m = 1 To 5      '5个核算项目
                fSQL += vbCrLf & "," & SD_Cast("''")
                Select Case m
                    Case 1
                        fSQL += vbCrLf & "as projCode1"
                    Case 2
                        fSQL += vbCrLf & "as projCode2"
                    Case 3
                        fSQL += vbCrLf & "as projCode3"
                    Case 4
                        fSQL += vbCrLf & "as projCode4"
                    Case 5
                        fSQL += vbCrLf & "as projCode5"
                End Select
            Next
            ' Amounts are signed by the parent's direction. For a debit-side parent (isdebit 1),
            ' debit 100 and credit 30 give 70; for a credit-side parent, the same lines give -70.
            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.debit-B.credit))as begbal"
            ' The quantity sign combines subject direction and line side: TODEBIT 1 adds the
            ' quantity, TODEBIT 0 subtracts it, and a NULL quantity counts as 0.
            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0)) as begqty"
            ' max() picks one currency code and name per group. Subjects without a currency give
            ' NULL.
            fSQL += vbCrLf & ",max (mo.code)as wbcode"
            fSQL += vbCrLf & ",max (mo.name)as wbname"
            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.rawdebit-B.rawcredit))as wbbegbal"
            fSQL += vbCrLf & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "  '科目
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            ' The comma join with AL_SUBJECT p pairs every entry with every subject. The like
            ' condition below keeps only the non-detail subjects whose code is a prefix of the
            ' entry's subject code.
            fSQL += vbCrLf & " ,AL_SUBJECT p "                                     '用于往父科目转移余额
            ' Format builds the cutoff from a four-digit year and a two-digit period, so period 3
            ' gives a value ending in 03. The < comparison is between strings, so it orders
            ' correctly only when credyearmonth has the same fixed yyyymm shape.
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            ' CREDID at or above -2 and binderid other than 3 are the entry filters every
            ' opening-balance branch applies.
            fSQL += vbCrLf & "and M.CREDID >= -2 and ( p.isdetail=0 "
            fSQL += vbCrLf & ")"
            ' The prefix match includes p itself and every deeper code under it, so parent 1002
            ' collects entries posted to 100201 and 10020101.
            fSQL += vbCrLf & "and M.binderid<>3  and s.subCode like p.subCode + '%'"
            fSQL += vbCrLf & " Group By p.subCode"
            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            ' Second level: one row per subject that has entries, with empty project codes, signed
            ' by the subject's own direction.
            fSQL += vbCrLf & " select S.subCode"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"
            fSQL += vbCrLf & ",max (mo.code)"
            fSQL += vbCrLf & ",max (mo.name)"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"
            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            ' Third level: one row per subject and project-code combination. Department and
            ' project ids are cast directly; traders, employees and goods are turned into their
            ' codes through left joins.
            fSQL += vbCrLf & " select S.subCode"
            fSQL += vbCrLf & "," & SD_Cast("t.code")
            fSQL += vbCrLf & "," & SD_Cast("b.DEPARTMENTID")
            fSQL += vbCrLf & "," & SD_Cast("e.code")
            fSQL += vbCrLf & "," & SD_Cast("g.code")
            fSQL += vbCrLf & "," & SD_Cast("b.PROJECTID")
            fSQL += vbCrLf & ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"
            fSQL += vbCrLf & ",max (mo.code)"
            fSQL += vbCrLf & ",max (mo.name)"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " Left join L_TRADER T on B.TRADERID=T.TRADERID"    '往来单位
            fSQL += vbCrLf & " Left join L_EMPLOY E on B.EMPID = E.EMPID"         '员工
            fSQL += vbCrLf & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"     '商品
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            ' Rows where all five project codes are NULL or empty are dropped here, because the
            ' second level already covers them.
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID >= -2 and (isnull(cast(t.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(b.DEPARTMENTID as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(e.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(g.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(b.PROJECTID as varchar(40)),'')<>'' )"
            fSQL += vbCrLf & " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
            fSQL += vbCrLf & " ) AA"

            ' BB holds cumulative debit and credit totals from period 01 through BegPeriod
            ' inclusive, at the same three levels, taken only from entries with CREDID -1.
            fSQL += vbCrLf & "left join "
            fSQL += vbCrLf & "(select p.subCode as Code"
            fSQL += vbCrLf & ",Sum(B.debit) as LJJF"
            fSQL += vbCrLf & ",Sum(B.credit) as LJDF"
            fSQL += vbCrLf & ",Sum(B.rawdebit) as LJJFWB"
            fSQL += vbCrLf & ",Sum(B.rawcredit) as LJDFWB"
            ' The quantity is split by side: TODEBIT 1 adds to the debit total and 0 adds to the
            ' credit total.
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL"
            ' hs1..hs5 are the project columns BB is joined on. The first two BB branches set them
            ' to '', matching the '' codes in AA's first two branches.
            fSQL += vbCrLf & ",'' as hs1"
            fSQL += vbCrLf & ",'' as hs2"
            fSQL += vbCrLf & ",'' as hs3"
            fSQL += vbCrLf & ",'' as hs4"
            fSQL += vbCrLf & ",'' as hs5"
            fSQL += vbCrLf & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID" '凭证主表 凭证明细表
            fSQL += vbCrLf & " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "  '科目
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " ,AL_SUBJECT p "                                     '用于往父科目转移余额
            ' between is inclusive, so with BegPeriod 3 the range is periods 01 to 03 of the year.
            ' That is one period more than AA's strictly-less-than cutoff, which stops at 02.
            fSQL += vbCrLf & " Where (m.credyearmonth between'" & Format(CurrentRowItem.Year, "0000") & Format(1, "00") & "'"
            fSQL += vbCrLf & "and '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "')"
            fSQL += vbCrLf & "and M.CREDID = -1 and ( p.isdetail=0 "
            fSQL += vbCrLf & ")"
            fSQL += vbCrLf & "and M.binderid<>3  and s.subCode like p.subCode + '%'"
            fSQL += vbCrLf & " Group By p.subCode"
            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            fSQL += vbCrLf & "select S.subCode as Code"
            fSQL += vbCrLf & ",Sum(B.debit) as LJJF"
            fSQL += vbCrLf & ",Sum(B.credit) as LJDF"
            fSQL += vbCrLf & ",Sum(B.rawdebit) as LJJFWB"
            fSQL += vbCrLf & ",Sum(B.rawcredit) as LJDFWB"
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where (m.credyearmonth between'" & Format(CurrentRowItem.Year, "0000") & Format(1, "00") & "'"
            fSQL += vbCrLf & "and '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "')"
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID =-1 Group By s.subCode"
            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            fSQL += vbCrLf & "select S.subCode as Code"
            fSQL += vbCrLf & ",Sum(B.debit) as LJJF"
            fSQL += vbCrLf & ",Sum(B.credit) as LJDF"
            fSQL += vbCrLf & ",Sum(B.rawdebit) as LJJFWB"
            fSQL += vbCrLf & ",Sum(B.rawcredit) as LJDFWB"
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL"
            fSQL += vbCrLf & "," & SD_Cast("t.code") & "as hs1"
            fSQL += vbCrLf & "," & SD_Cast("b.DEPARTMENTID") & "as hs2"
            fSQL += vbCrLf & "," & SD_Cast("e.code") & "as hs3"
            fSQL += vbCrLf & "," & SD_Cast("g.code") & "as hs4"
            fSQL += vbCrLf & "," & SD_Cast("b.PROJECTID") & "as hs5"
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " Left join L_TRADER T on B.TRADERID=T.TRADERID"    '往来单位
            fSQL += vbCrLf & " Left join L_EMPLOY E on B.EMPID = E.EMPID"         '员工
            fSQL += vbCrLf & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"     '商品
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where  M.CREDID = -1 and M.binderid<>3 and (m.credyearmonth between'" & Format(CurrentRowItem.Year, "0000") & Format(1, "00") & "'"
            fSQL += vbCrLf & " and '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "')"
            fSQL += vbCrLf & "and (isnull(cast(t.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(b.DEPARTMENTID as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(e.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(g.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(b.PROJECTID as varchar(40)),'')<>'' )"
            fSQL += vbCrLf & " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
            fSQL += vbCrLf & " ) BB"
            fSQL += vbCrLf & "on AA.code=BB.code "
            ' Each side maps NULL to '1' so that two missing project codes compare equal. A
            ' plain "=" never matches NULL. A BB row with no match leaves the cumulative
            ' columns NULL for that AA row.
            fSQL += vbCrLf & "and (case when AA.projCode1 is NULL then '1' else AA.projCode1 end)=(case when BB.hs1 is NULL then '1' else BB.hs1 end) "
            fSQL += vbCrLf & "and (case when AA.projCode2 is NULL then '1' else AA.projCode2 end)=(case when BB.hs2 is NULL then '1' else BB.hs2 end)"
            fSQL += vbCrLf & "and (case when AA.projCode3 is NULL then '1' else AA.projCode3 end)=(case when BB.hs3 is NULL then '1' else BB.hs3 end)"
            fSQL += vbCrLf & "and (case when AA.projCode4 is NULL then '1' else AA.projCode4 end)=(case when BB.hs4 is NULL then '1' else BB.hs4 end)"
            fSQL += vbCrLf & "and (case when AA.projCode5 is NULL then '1' else AA.projCode5 end)=(case when BB.hs5 is NULL then '1' else BB.hs5 end)"
            fSQL += vbCrLf & "order by 1"
            '起始年不等起用年
        Else
            ' For any other year, the same AA subquery is sent, with all six cumulative columns as
            ' constant 0.
            fSQL += vbCrLf & "select  "
            fSQL += vbCrLf & " AA.code " & Me.AppendColName("AcctCode")
            fSQL += vbCrLf & ",AA.projCode1" & Me.AppendColName("ProjCode1")
            fSQL += vbCrLf & ",AA.projCode2" & Me.AppendColName("ProjCode2")
            fSQL += vbCrLf & ",AA.projCode3" & Me.AppendColName("ProjCode3")
            fSQL += vbCrLf & ",AA.projCode4" & Me.AppendColName("ProjCode4")
            fSQL += vbCrLf & ",AA.projCode5" & Me.AppendColName("ProjCode5")
            fSQL += vbCrLf & ",AA.begbal" & Me.AppendColName("BegBal")
            fSQL += vbCrLf & ",AA.begqty" & Me.AppendColName("BegQty")
            fSQL += vbCrLf & ",AA.wbcode" & Me.AppendColName("FX_CurNO")
            fSQL += vbCrLf & ",AA.wbname" & Me.AppendColName("FX_CurName")
            fSQL += vbCrLf & ",AA.wbbegbal" & Me.AppendColName("FX_BAmount_s")
            fSQL += vbCrLf & ",0" & Me.AppendColName("FX_LJ_JF")
            fSQL += vbCrLf & ",0" & Me.AppendColName("FX_LJ_DF")
            fSQL += vbCrLf & ",0" & Me.AppendColName("FX_LJ_JF_WB")
            fSQL += vbCrLf & ",0" & Me.AppendColName("FX_LJ_DF_WB")
            fSQL += vbCrLf & ",0" & Me.AppendColName("FX_LJ_JF_SL")
            fSQL += vbCrLf & ",0" & Me.AppendColName("FX_LJ_DF_SL")
            fSQL += vbCrLf & " from "
            fSQL += vbCrLf & "(select p.subCode as code"

            For m = 1 To 5      '5个核算项目
                fSQL += vbCrLf & "," & SD_Cast("''")
                Select Case m
                    Case 1
                        fSQL += vbCrLf & "as projCode1"
                    Case 2
                        fSQL += vbCrLf & "as projCode2"
                    Case 3
                        fSQL += vbCrLf & "as projCode3"
                    Case 4
                        fSQL += vbCrLf & "as projCode4"
                    Case 5
                        fSQL += vbCrLf & "as projCode5"
                End Select
            Next

            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.debit-B.credit))as begbal"
            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0)) as begqty"
            fSQL += vbCrLf & ",max (mo.code)as wbcode"
            fSQL += vbCrLf & ",max (mo.name)as wbname"
            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.rawdebit-B.rawcredit))as wbbegbal"
            fSQL += vbCrLf & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "  '科目
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " ,AL_SUBJECT p "                                     '用于往父科目转移余额
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID >= -2 and ( p.isdetail=0 "
            fSQL += vbCrLf & ")"
            fSQL += vbCrLf & " and s.subCode like p.subCode + '%'"
            fSQL += vbCrLf & " Group By p.subCode"
            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            fSQL += vbCrLf & " select S.subCode"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",''"
            fSQL += vbCrLf & ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"
            fSQL += vbCrLf & ",max (mo.code)"
            fSQL += vbCrLf & ",max (mo.name)"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"
            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            fSQL += vbCrLf & " select S.subCode"
            fSQL += vbCrLf & "," & SD_Cast("t.code")
            fSQL += vbCrLf & "," & SD_Cast("b.DEPARTMENTID")
            fSQL += vbCrLf & "," & SD_Cast("e.code")
            fSQL += vbCrLf & "," & SD_Cast("g.code")
            fSQL += vbCrLf & "," & SD_Cast("b.PROJECTID")
            fSQL += vbCrLf & ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"
            fSQL += vbCrLf & ",max (mo.code)"
            fSQL += vbCrLf & ",max (mo.name)"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " Left join L_TRADER T on B.TRADERID=T.TRADERID"    '往来单位
            fSQL += vbCrLf & " Left join L_EMPLOY E on B.EMPID = E.EMPID"         '员工
            fSQL += vbCrLf & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"     '商品
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID >= -2 and (isnull(cast(t.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(b.DEPARTMENTID as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(e.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(g.code as varchar(40)),'')<>''"
            fSQL += vbCrLf & "or isnull(cast(b.PROJECTID as varchar(40)),'')<>'' )"
            fSQL += vbCrLf & " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
            fSQL += vbCrLf & " ) AA"
            fSQL += vbCrLf & " order by 1"
        End If
        ' The whole statement goes out in one TranData call, and the method returns that call's
        ' success flag.
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '期初余额（截止到当前的所有期间使用发生额=累计借方-累计贷方）
    Protected Overrides Function TransferBalanceFull() As Boolean
        ' Sends one statement per period from BegPeriod to EndPeriod. For period m, AA unions the
        ' opening balance (entries before m) with the period's own debit and credit (entries in
        ' m), each at parent-rollup and per-subject level. For example, BegPeriod 3 and EndPeriod
        ' 5 send three statements, for periods 3, 4 and 5.
        Dim fSQL As String = ""
        Dim m As Integer
        Dim rsMonthBeg As Integer = CurrentRowItem.BegPeriod
        Dim rsMonthEnd As Integer = CurrentRowItem.EndPeriod
        For m = rsMonthBeg To rsMonthEnd
            fSQL = " select "
            fSQL += vbCrLf & " code" & Me.AppendColName("Code")
            ' The period number is written into the SQL as a constant, so every row of this
            ' statement carries m.
            fSQL += vbCrLf & "," & m & Me.AppendColName("IntPeriod")
            fSQL += vbCrLf & ",sum( begbal) " & Me.AppendColName("BegBal")
            fSQL += vbCrLf & ",sum( begqty) " & Me.AppendColName("BegQty")
            fSQL += vbCrLf & ",sum(ljjf )" & Me.AppendColName("DebitBal")
            fSQL += vbCrLf & ",sum(ljdf )" & Me.AppendColName("CreditBal")
            fSQL += vbCrLf & ",sum(slljjf)" & Me.AppendColName("DebitQty")
            fSQL += vbCrLf & ",sum(slljdf) " & Me.AppendColName("CreditQty")
            fSQL += vbCrLf & "from"
            ' Balance branches put 0 in the four movement columns, and movement branches put 0 in
            ' the two balance columns. Summing per code then merges both halves into one row.
            fSQL += vbCrLf & "(select p.subCode as code"
            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.debit-B.credit))as begbal"
            fSQL += vbCrLf & ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0)) as begqty"
            fSQL += vbCrLf & ",0 as ljjf"
            fSQL += vbCrLf & ",0 as ljdf"
            fSQL += vbCrLf & ",0 as slljjf"
            fSQL += vbCrLf & ",0 as slljdf"
            fSQL += vbCrLf & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "  '科目
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "     '外币币种
            fSQL += vbCrLf & " ,AL_SUBJECT p "                                        '用于往父科目转移余额
            ' Strictly before period m: entries dated in m itself are counted only in the movement
            ' branches below.
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(m, "00") & "'"
            fSQL += vbCrLf & "and M.CREDID >= -2 and ( p.isdetail=0 )"

            fSQL += vbCrLf & "and M.binderid<>3 and s.subCode like p.subCode + '%'"
            fSQL += vbCrLf & " Group By p.subCode"

            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            fSQL += vbCrLf & " select S.subCode"
            fSQL += vbCrLf & ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            fSQL += vbCrLf & ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where m.credyearmonth < '" & Format(CurrentRowItem.Year, "0000") & Format(m, "00") & "'"
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"

            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            '当月期初发生额+本期发生额=累计借(贷)方发生额
            fSQL += vbCrLf & "select p.subCode as code"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & ",Sum(B.debit)"
            fSQL += vbCrLf & ",Sum(B.credit)"
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) "
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)"
            fSQL += vbCrLf & " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID" '凭证主表 凭证明细表
            fSQL += vbCrLf & " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "  '科目
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " ,AL_SUBJECT p "                                     '用于往父科目转移余额
            ' Equality selects only the entries of period m.
            fSQL += vbCrLf & " Where m.credyearmonth = '" & Format(CurrentRowItem.Year, "0000") & Format(m, "00") & "'"
            fSQL += vbCrLf & "and M.CREDID >= -2 and ( p.isdetail=0 )"
            fSQL += vbCrLf & "and M.binderid<>3 and s.subCode like p.subCode + '%'"
            fSQL += vbCrLf & " Group By p.subCode"
            fSQL += vbCrLf & vbCrLf & " union all" & vbCrLf
            fSQL += vbCrLf & " select S.subCode"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & ",0"
            fSQL += vbCrLf & ",Sum(B.debit)"
            fSQL += vbCrLf & ",Sum(B.credit)"
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"   '累计借方数量
            fSQL += vbCrLf & ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL" '累计贷方数量
            fSQL += vbCrLf & " From AA_CRED M "
            fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            fSQL += vbCrLf & " left join AL_money mo on S.moneyid = mo.moneyid "  '外币币种
            fSQL += vbCrLf & " Where m.credyearmonth = '" & Format(CurrentRowItem.Year, "0000") & Format(m, "00") & "'"
            fSQL += vbCrLf & "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"
            fSQL += vbCrLf & ")AA"
            ' Grouping by code merges a parent's rollup row with its per-subject row when both
            ' exist. Each code ends as one row per statement.
            fSQL += vbCrLf & " Group By AA.code order by 1"
            ' The second argument is False for the first period and True for later ones. A False
            ' result from any period stops the loop, so the remaining periods are not sent.
            If Not CurrentTransfer.TranData(fSQL, m > CurrentRowItem.BegPeriod) Then Return False
        Next m
        Return True
    End Function
    '凭证（2重分类）
    Protected Overrides Function TransferVoucher() As Boolean
        ' Sends every voucher line whose BILLDATE falls between GetBegDate(year, BegPeriod) and
        ' GetEndDate(year, EndPeriod). Each row carries the subject code, five project codes,
        ' amounts, quantities and currency details. Unlike the balance queries, no CREDID filter
        ' applies; only binderid other than 3 is excluded.
        Dim fSQL As String = ""
        fSQL = "SELECT m.credid" & Me.AppendColName("Flag")
        fSQL += vbCrLf & ",m.BILLDATE" & Me.AppendColName("MakeDate")
        ' right(..., 2) takes the last two characters of CREDYEARMONTH as the period, so a value
        ' ending in 07 gives '07'.
        fSQL += vbCrLf & ",right(m.CREDYEARMONTH,2)" & Me.AppendColName("IntPeriod")
        fSQL += vbCrLf & ",L.NAME" & Me.AppendColName("VchGroup")
        fSQL += vbCrLf & ",M.CREDNO" & Me.AppendColName("GroupNum")
        fSQL += vbCrLf & ",M.ORIGINBILLNO" & Me.AppendColName("AttachmentCount")
        fSQL += vbCrLf & ",S.SUBCODE" & Me.AppendColName("AcctCode")
        ' The five project slots follow TransferProject's type codes in order: trader code,
        ' department id, employee code, goods code and project id.
        fSQL += vbCrLf & "," & SD_Cast("t.code") & Me.AppendColName("ProjCode1")
        fSQL += vbCrLf & "," & SD_Cast("b.DEPARTMENTID") & Me.AppendColName("ProjCode2")
        fSQL += vbCrLf & "," & SD_Cast("e.code") & Me.AppendColName("ProjCode3")
        fSQL += vbCrLf & "," & SD_Cast("g.code") & Me.AppendColName("ProjCode4")
        fSQL += vbCrLf & "," & SD_Cast("b.PROJECTID") & Me.AppendColName("ProjCode5")
        fSQL += vbCrLf & ",B.BRIEF" & Me.AppendColName("Summary")
        fSQL += vbCrLf & ",B.debit" & Me.AppendColName("DebitBal")
        fSQL += vbCrLf & ",B.credit" & Me.AppendColName("CreditBal")
        ' TODEBIT acts as a 0/1 switch. Quantity 5 with TODEBIT 0 gives DebitQty 0 and CreditQty
        ' 5, and a NULL quantity gives NULL in both columns.
        fSQL += vbCrLf & ",B.TODEBIT * B.QUANTITY" & Me.AppendColName("DebitQty")
        fSQL += vbCrLf & ",(1 - B.TODEBIT) * B.QUANTITY" & Me.AppendColName("CreditQty")
        fSQL += vbCrLf & ",o.OPNAME" & Me.AppendColName("MakeUser")
        ' FX_VchState is 1 only for lines whose summary exactly equals one fixed text. Any other
        ' wording gives 0.
        fSQL += vbCrLf & ",case when B.brief ='结转本期损益' then 1 else 0 end " & Me.AppendColName("FX_VchState")
        fSQL += vbCrLf & ",mo.code" & Me.AppendColName("FX_CurNO")
        fSQL += vbCrLf & ",mo.name" & Me.AppendColName("FX_CurName")
        fSQL += vbCrLf & ",B.excgrate" & Me.AppendColName("FX_Rate")
        fSQL += vbCrLf & ",u.name" & Me.AppendColName("FX_UnitID")
        fSQL += vbCrLf & ",ISNULL(B.price,0)" & Me.AppendColName("FX_Price")
        ' The original-currency amount is rawcredit when rawdebit is 0, otherwise rawdebit, so one
        ' column carries whichever side is used.
        fSQL += vbCrLf & ",(case when B.rawdebit = 0 then  b.rawcredit else b.rawdebit end) " & Me.AppendColName("FX_Amount_s")
        fSQL += vbCrLf & " From AA_CRED M  "
        fSQL += vbCrLf & " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        ' The inner join drops lines whose SubjectID has no subject. The other lookups are left
        ' joins and give NULL when they miss.
        fSQL += vbCrLf & " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID"
        fSQL += vbCrLf & " Left Join AL_CREDTYPE L on M.CREDTYPEID = L.CREDTYPEID"
        fSQL += vbCrLf & " Left join L_TRADER T on B.TRADERID=T.TRADERID"    '往来单位
        fSQL += vbCrLf & " Left join L_EMPLOY E on B.EMPID = E.EMPID"         '员工
        fSQL += vbCrLf & " Left join L_GOODS  G on B.GOODSID = G.GOODSID"     '商品
        fSQL += vbCrLf & " Left join M_OPERATOR o on M.WRITERID=O.OPID"       '操作员
        fSQL += vbCrLf & " Left Join AL_money mo on s.moneyid = mo.moneyid" '外币
        fSQL += vbCrLf & " Left Join l_unit u on s.unitid = u.unitid"       '单位
        ' The date bounds are inlined as text literals, and between includes both ends.
        fSQL += vbCrLf & " Where  M.binderid<>3 and (m.BILLDATE between '" & Core.Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "'"
        fSQL += vbCrLf & " and '" & Core.Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "')"
        ' Ordering by CREDID and then itemno keeps each voucher's lines together, in line order.
        fSQL += vbCrLf & " order by M.CREDID,B.itemno"
        Return CurrentTransfer.TranData(fSQL)
    End Function
#End Region

#Region "供应链"

    '存货功能目录
    Protected Overrides Function TransferICCate() As Boolean
        ' Sends goods types as inventory categories (code and name), sorted by code.
        Dim strSQL As String = ""
        strSQL = "SELECT code" & Me.AppendColName("ICCode")
        strSQL += vbCrLf & ",name " & Me.AppendColName("ICName")
        strSQL += vbCrLf & " From l_GoodsType "  '商品类别表
        strSQL += vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '存货类别
    Protected Overrides Function TransferICType() As Boolean
        Dim strSQL As String = ""
        strSQL = "SELECT id" & Me.AppendColName("ICTypeCode")
        strSQL += vbCrLf & ",name " & Me.AppendColName("ICTypeName")
        strSQL += vbCrLf & " From am_kind "  '（货币，单位，收支项目，部门档案，计量单位，职位档案，工资级别，工资项目，工资期间档案）
        strSQL += vbCrLf & " where kind =104 "  '单位组
        strSQL += vbCrLf & " Order by 1"
        strSQL = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '存货档案
    Protected Overrides Function TransferICItem() As Boolean
        ' Sends the goods list with category code, type id, spec, unit, sale and purchase prices
        ' and a mapped costing flag. The MainVer parameter chooses where unit and prices come
        ' from: value 3 reads l_goodsunit rows with unittype 0, and anything else reads l_unit and
        ' l_goods. A missing parameter counts as anything else, because Val("") is 0.
        Dim strSQL As String = ""
        If Val(SD_Option("MainVer")) = 3 Then
            strSQL = "SELECT code" & Me.AppendColName("ICItemCode")
            strSQL += vbCrLf & ",name" & Me.AppendColName("ICItemName")
            ' These correlated subqueries give NULL when no category, or no am_kind row of kind
            ' 104 with this id, exists.
            strSQL += vbCrLf & ",(select code from l_goodstype where gdtypeid = o.gdtypeid)" & Me.AppendColName("ICCateCode")
            strSQL += vbCrLf & ",(select id from am_kind where kind=104 and id = o.kind )" & Me.AppendColName("ICTypeCode")
            strSQL += vbCrLf & ",specs" & Me.AppendColName("ICItemModel")
            strSQL += vbCrLf & ",u.unitname" & Me.AppendColName("ICItemUnit")
            strSQL += vbCrLf & ",0" & Me.AppendColName("PlanPrice")          '计划单价/售价
            strSQL += vbCrLf & ",u.sprice" & Me.AppendColName("SalePrice")
            strSQL += vbCrLf & ",u.pprice" & Me.AppendColName("BuyPrice")
            ' costtype maps 1→3, 2→6, 3→2, 4→4, and any other value, including NULL, to 2.
            strSQL += vbCrLf & ",case when costtype=1 then 3"               '计价方法
            strSQL += vbCrLf & " when costtype=2 then 6"
            strSQL += vbCrLf & " when costtype=3 then 2"
            strSQL += vbCrLf & " when costtype=4 then 4"
            strSQL += vbCrLf & " else 2 end" & Me.AppendColName("PriceFlag")
            strSQL += vbCrLf & " FROM l_goods o"                               '商品
            ' The inner join leaves out goods that have no unittype 0 row in l_goodsunit.
            strSQL += vbCrLf & " inner join l_goodsunit u on u.goodsid=o.goodsid and u.unittype=0 " '商品计量单位
        Else
            strSQL = "SELECT code" & Me.AppendColName("ICItemCode")
            strSQL += vbCrLf & ",o.name" & Me.AppendColName("ICItemName")
            strSQL += vbCrLf & ",(select code from l_goodstype where gdtypeid = o.gdtypeid)" & Me.AppendColName("ICCateCode")
            strSQL += vbCrLf & ",(select id from am_kind where kind=104 and id = o.kind )" & Me.AppendColName("ICTypeCode")
            strSQL += vbCrLf & ",specs" & Me.AppendColName("ICItemModel")
            strSQL += vbCrLf & ",u.name" & Me.AppendColName("ICItemUnit")
            strSQL += vbCrLf & ",0" & Me.AppendColName("PlanPrice")         '计划单价/售价
            strSQL += vbCrLf & ",o.sprice" & Me.AppendColName("SalePrice")  '售价
            strSQL += vbCrLf & ",o.pprice" & Me.AppendColName("BuyPrice")   '进价
            strSQL += vbCrLf & ",case when costtype=1 then 3"               '计价方法
            strSQL += vbCrLf & " when costtype=2 then 6"
            strSQL += vbCrLf & " when costtype=3 then 2"
            strSQL += vbCrLf & " when costtype=4 then 4"
            strSQL += vbCrLf & " else 2 end" & Me.AppendColName("PriceFlag")
            strSQL += vbCrLf & " FROM l_goods o"                           '商品
            ' The inner join leaves out goods whose unitid has no l_unit row.
            strSQL += vbCrLf & " inner join l_unit u on u.unitid=o.unitid " '计量单位
        End If
        strSQL += vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '仓库档案
    Protected Overrides Function TransferICStock() As Boolean
        ' STOREID serves as the stock code, and names come straight from the store table.
        Dim strSQL As String = ""
        strSQL = "SELECT STOREID" & Me.AppendColName("ICStockCode")
        strSQL += vbCrLf & ",name " & Me.AppendColName("ICStockName")
        strSQL += vbCrLf & "FROM l_STORE  " & " Order by 1 "              '仓库档案
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '出入库类型
    Protected Overrides Function TransferICBussType() As Boolean
        ' Derives business types from the bill flow itself, one row per distinct (billtype,
        ' ioflag) pair. A bill type that occurs with two ioflag values therefore gives two rows
        ' with the same code.
        Dim fSQL As String = ""
        fSQL = "Select billtype" & Me.AppendColName("ICBussCode")
        ' The name comes from l_billtype. When no row matches, a fallback label carries the
        ' number, e.g. billtype 12 gives a label ending in (12).
        fSQL += vbCrLf & ",isnull((select name from l_billtype where id=b.billtype), '单据类型('+ convert(varchar(10),billtype)+')')" & Me.AppendColName("ICBussName") '单据档案
        ' ioflag 1 maps to 0, -1 maps to 1, and anything else, including 0 or NULL, maps to 2.
        fSQL += vbCrLf & ",case when ioflag=1 then 0 when ioflag=-1 then 1 else 2 end" & Me.AppendColName("ICBussTypeFlag")
        fSQL += vbCrLf & " from aa_billflow b"
        fSQL += vbCrLf & " group by billtype,ioflag" '"单据状态表"
        fSQL += vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '库存余额
    Protected Overrides Function TransferICBal() As Boolean
        ' Sends per-month, per-goods inventory totals from aa_storebalance for the selected year
        ' and period range, summing opening, in, out and ending quantities and amounts. The
        ' cumulative and difference columns are constant 0.
        Dim strSQL As String = ""
        strSQL = "SELECT posmonth" & Me.AppendColName("ICBalPeriod") '期间 
        ' The goods code comes from a correlated subquery and is NULL when goodsid has no l_goods
        ' row. Such a row is still grouped and sent.
        strSQL += vbCrLf & ",(select code from l_goods where goodsid=b.goodsid)" & Me.AppendColName("ICItemCode")
        strSQL += vbCrLf & ",SUM(bQty)" & Me.AppendColName("ICBegQty")
        strSQL += vbCrLf & ",SUM(bamount)" & Me.AppendColName("ICBegBal")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICSumRecQty")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICSumRecBal")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICSumSendQty")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICSumSendBal")
        strSQL += vbCrLf & ",SUM(inqty)" & Me.AppendColName("ICRecQty")
        strSQL += vbCrLf & ",SUM(inamount)" & Me.AppendColName("ICRecBal")
        strSQL += vbCrLf & ",SUM(outqty)" & Me.AppendColName("ICSendQty")
        strSQL += vbCrLf & ",SUM(outamount) " & Me.AppendColName("ICSendBal")
        strSQL += vbCrLf & ",SUM(eqty)" & Me.AppendColName("ICEndQty")
        strSQL += vbCrLf & ",SUM(eamount)" & Me.AppendColName("ICEndBal")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICBegDiff")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICSumRecDiff")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICSumSendDiff")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICRecDiff")
        strSQL += vbCrLf & ",0" & Me.AppendColName("ICSendDiff")
        strSQL += vbCrLf & ",0 " & Me.AppendColName("ICEndDiff")
        strSQL += vbCrLf & " FROM aa_storebalance b"  '外加余额表存放期初余额，自建期初表aa_storebalance
        strSQL += vbCrLf & " WHERE posyear = " & CurrentRowItem.Year
        strSQL += vbCrLf & " and posmonth Between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        ' Grouping by posmonth and goodsid merges every row of one goods in one month into a
        ' single total.
        strSQL += vbCrLf & " GROUP BY posmonth,goodsid "
        strSQL += vbCrLf & " ORDER BY 1,2 "
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '单据
    Protected Overrides Function TransferICList() As Boolean
        ' Sends each aa_billflow row dated inside the selected period range as a bill line.
        ' ICListID is NULL, and the issue-stock, customer, summary and maker columns are empty.
        Dim fSQL As String = ""
        fSQL = "SELECT null" & Me.AppendColName("ICListID")
        fSQL += vbCrLf & ",billtype" & Me.AppendColName("ICTypeCode")
        fSQL += vbCrLf & ",billcode" & Me.AppendColName("ICListNo")
        fSQL += vbCrLf & ",billdate" & Me.AppendColName("ICListDate")
        ' storeid matches the STOREID values TransferICStock sends as stock codes.
        fSQL += vbCrLf & ",b.storeid" & Me.AppendColName("ICStockCode")    '仓库档案
        fSQL += vbCrLf & ",''" & Me.AppendColName("ICSendStockCode")
        fSQL += vbCrLf & ",''" & Me.AppendColName("ICCustomName")        '客户/供应商
        fSQL += vbCrLf & ",(select code from l_goods where goodsid=b.goodsid)" & Me.AppendColName("ICItemCode")    '商品档案
        fSQL += vbCrLf & ",price" & Me.AppendColName("ICPrice")       '单价
        fSQL += vbCrLf & ",quantity" & Me.AppendColName("ICQty")       '数量
        fSQL += vbCrLf & ",amount" & Me.AppendColName("ICAmount")      '金额
        fSQL += vbCrLf & ",0" & Me.AppendColName("ICPlanPrice")          '计划单价
        fSQL += vbCrLf & ",0" & Me.AppendColName("ICPlanAmount")         '计划金额
        fSQL += vbCrLf & ",''" & Me.AppendColName("ICSummary")         ' 摘要
        fSQL += vbCrLf & ",''" & Me.AppendColName("ICMaker")
        fSQL += vbCrLf & " FROM aa_billflow b"
        ' convert(datetime, ...) turns the inlined text bounds into dates, and between includes
        ' both of them.
        fSQL += vbCrLf & " where billdate between convert(datetime," & "'" & core.Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "') and convert(datetime,'" & core.Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "')"
        fSQL += vbCrLf & " Order by billdate,billtype,billid,itemno"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '采购入库
    Protected Overrides Function TransferIC_Buy() As Boolean
        ' Sends one row per purchase detail line joined to its header, for bills dated in the
        ' selected range. Rows carry trader, goods, unit, tax-inclusive price, tax rate and tax
        ' amount. The currency is fixed at 'RMB' with rate 1.
        Dim fSQL As String = ""
        fSQL = "SELECT m.billid" & Me.AppendColName("ICBuyID")
        fSQL += vbCrLf & ",m.billdate" & Me.AppendColName("ICBuyDate")
        fSQL += vbCrLf & ",(select name from am_kind where kind=6 and id= m.billkind) "  '客户供应商
        ' The category joins the kind 6 name with the kind 14 name in parentheses. Under SQL
        ' Server's default NULL concatenation, a miss in either lookup makes the whole value NULL.
        fSQL += vbCrLf & " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " & Me.AppendColName("ICBuyCate")
        fSQL += vbCrLf & ",m.billcode" & Me.AppendColName("ICListNO")
        fSQL += vbCrLf & ",m.noteno" & Me.AppendColName("ICInvoice")
        fSQL += vbCrLf & ",(select name from l_trader where traderid= m.traderid)" & Me.AppendColName("ICCustomer")
        fSQL += vbCrLf & ",'RMB'" & Me.AppendColName("ICCurrency")
        fSQL += vbCrLf & ",1" & Me.AppendColName("ICExchangeRate")
        fSQL += vbCrLf & ",(select code from l_goods where goodsid=b.goodsid)" & Me.AppendColName("ICItemCode")           '商品
        fSQL += vbCrLf & ",b.quantity " & Me.AppendColName("ICQty")         '数量
        ' The unit comes from the goods record's unitid, not from the detail line.
        fSQL += vbCrLf & ",(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" & Me.AppendColName("ICUnit")
        ' A NULL taxrate counts as 0 here, so price 10 at rate 13 gives 11.3, and at NULL rate
        ' stays 10.
        fSQL += vbCrLf & ",(b.price*(1+isnull(b.taxrate,0)/100))" & Me.AppendColName("ICPrice") '单价，为含税单价=不含税单价*（1+税率）
        fSQL += vbCrLf & ",b.amount" & Me.AppendColName("ICAmount")               '金额
        fSQL += vbCrLf & ",1" & Me.AppendColName("ICHasTax")                 '含税
        ' The rate is scaled to a fraction, so 13 becomes 0.13. Unlike in the price, a NULL rate
        ' stays NULL here.
        fSQL += vbCrLf & ",b.taxrate/100" & Me.AppendColName("ICTaxRate")    '税率
        fSQL += vbCrLf & ",b.taxamt" & Me.AppendColName("ICTaxAmount")       '税额
        fSQL += vbCrLf & ",m.remark " & Me.AppendColName("ICMemo")
        fSQL += vbCrLf & ",null" & Me.AppendColName("ICBefListNO")
        fSQL += vbCrLf & ",(select opname from m_operator where opid=m.opid)" & Me.AppendColName("ICMaker") '制单人
        fSQL += vbCrLf & " FROM p_purchase m"  '采购单据明细  采购单据主表
        fSQL += vbCrLf & " Inner join p_purchasedetail b on m.billid=b.billid" '采购入库
        fSQL += vbCrLf & " where m.billdate between convert(datetime," & "'" & core.Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "') and convert(datetime,'" & core.Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "')"
        fSQL += vbCrLf & " Order by m.billdate, m.billid,b.itemno"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '销售出库
    ' s_sale,s_saledetail
    Protected Overrides Function TransferIC_Sale() As Boolean
        ' Builds the same columns as TransferIC_Buy, with the same lookups, fixed currency and
        ' price formula, but reads the sales header and detail tables.
        Dim fSQL As String = ""
        fSQL = "SELECT m.billid" & Me.AppendColName("ICSaleID")
        fSQL += vbCrLf & ",m.billdate" & Me.AppendColName("ICSaleDate")
        fSQL += vbCrLf & ",(select name from am_kind where kind=6 and id= m.billkind) " '同上
        fSQL += vbCrLf & " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " & Me.AppendColName("ICSaleCate")
        fSQL += vbCrLf & ",m.billcode" & Me.AppendColName("ICListNO")
        fSQL += vbCrLf & ",m.noteno" & Me.AppendColName("ICInvoice")
        fSQL += vbCrLf & ",(select name from l_trader where traderid= m.traderid)" & Me.AppendColName("ICCustomer")
        fSQL += vbCrLf & ",'RMB'" & Me.AppendColName("ICCurrency")
        fSQL += vbCrLf & ",1" & Me.AppendColName("ICExchangeRate")
        fSQL += vbCrLf & ",(select code from l_goods where goodsid=b.goodsid)" & Me.AppendColName("ICItemCode")
        fSQL += vbCrLf & ",b.quantity " & Me.AppendColName("ICQty")
        fSQL += vbCrLf & ",(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" & Me.AppendColName("ICUnit")
        ' Same rule as the purchase side: price 10 at rate 13 gives 11.3, and a NULL rate counts
        ' as 0.
        fSQL += vbCrLf & ",(b.price*(1+isnull(b.taxrate,0)/100))" & Me.AppendColName("ICPrice")
        fSQL += vbCrLf & ",b.amount" & Me.AppendColName("ICAmount")
        fSQL += vbCrLf & ",1" & Me.AppendColName("ICHasTax")
        fSQL += vbCrLf & ",b.taxrate/100" & Me.AppendColName("ICTaxRate")
        fSQL += vbCrLf & ",b.taxamt" & Me.AppendColName("ICTaxAmount")
        fSQL += vbCrLf & ",m.remark " & Me.AppendColName("ICMemo")
        fSQL += vbCrLf & ",null" & Me.AppendColName("ICBefListNO")
        fSQL += vbCrLf & ",(select opname from m_operator where opid=m.opid)" & Me.AppendColName("ICMaker")
        fSQL += vbCrLf & " FROM s_sale m" '销售单据头
        fSQL += vbCrLf & " Inner join s_saledetail b on m.billid=b.billid" '销售单据明细
        fSQL += vbCrLf & " where m.billdate between convert(datetime," & "'" & core.Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "') and convert(datetime,'" & core.Common.GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "')"
        fSQL += vbCrLf & " Order by m.billdate, m.billid,b.itemno"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '迁移余额
    ' aa_storebalancewb （介质不同，不处理）

#End Region

#Region "工资系统"
    '工资项目设置
    Protected Overrides Function TransferWage() As Boolean
        Dim fSQL As String = ""
        Return CurrentTransfer.TranData(fSQL)
    End Function

#End Region

#Region "固定资产"

    '资产类型
    '1摸底管理
    Protected Overrides Function TransferFA_Cate() As Boolean
        ' Sends each asset type as a flat level-1 detail category keyed by lcode, with no parent.
        Dim fSQL As String = ""
        fSQL = "select lcode" & Me.AppendColName("FACode")
        fSQL += vbCrLf & ",name" & Me.AppendColName("FAName")
        fSQL += vbCrLf & ",''" & Me.AppendColName("FAParent")
        fSQL += vbCrLf & ",1" & Me.AppendColName("FALevel")
        fSQL += vbCrLf & ",1" & Me.AppendColName("FAIsDetail")
        fSQL += vbCrLf & " from al_fatype "
        fSQL += vbCrLf & " order by 1"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '基础设置累计折旧  1
    '2摸底管理
    '固定资产卡片
    Protected Overrides Function TransferFA_Card() As Boolean
        ' Sends every card in af_fixedasset, with no date filter. Each row carries its type code,
        ' its depreciation method name and its accumulated depreciation taken from aa_msfasset at
        ' the selected year and EndPeriod.
        Dim fSQL As String = ""
        fSQL = "select b.lcode" & Me.AppendColName("FACate")
        fSQL += vbCrLf & ",a.cardcode" & Me.AppendColName("FACardNO")
        fSQL += vbCrLf & ",a.assetcode" & Me.AppendColName("FACode")
        fSQL += vbCrLf & ",a.name" & Me.AppendColName("FAName")
        fSQL += vbCrLf & ",a.specific" & Me.AppendColName("FAModel")
        fSQL += vbCrLf & ",a.unit" & Me.AppendColName("FAUnit")
        fSQL += vbCrLf & ",a.quantity" & Me.AppendColName("FAQty")
        fSQL += vbCrLf & ",a.useddate" & Me.AppendColName("FADate")
        ' A card with no matching method gets a fixed placeholder text instead of NULL.
        fSQL += vbCrLf & ",IsNull(c.name,'未知的折旧方法')" & Me.AppendColName("FADeprMethod")
        fSQL += vbCrLf & ",a.planusemonth" & Me.AppendColName("FAYear")
        fSQL += vbCrLf & ",a.rawamt" & Me.AppendColName("FAOrgValue")
        ' The subquery gives NULL when no aa_msfasset row exists for that card in that month.
        fSQL += vbCrLf & ",(select  e.bmdpramt from aa_msfasset e"
        fSQL += vbCrLf & " where a.fixedassetid=e.fixedassetid"
        fSQL += vbCrLf & " and e.nyear =" & CurrentRowItem.Year & " "
        fSQL += vbCrLf & " and e.nmonth=" & CurrentRowItem.EndPeriod & ")" & Me.AppendColName("FASumDepr")
        ' remainrate is scaled to a fraction, so 5 becomes 0.05.
        fSQL += vbCrLf & ",a.remainrate/100 " & Me.AppendColName("FARate")
        fSQL += vbCrLf & " from af_fixedasset a "
        fSQL += vbCrLf & " left join al_fatype b on a.fatypeid=b.fatypeid"
        fSQL += vbCrLf & " left join al_fadeprmethod c on a.deprmethodid=c.deprmethodid"
        ' Sorted by category code, then by card number.
        fSQL += vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(fSQL)
    End Function
    '折旧单据  aa_msfasset
    '3摸底管理
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        ' Sends one row per aa_msfasset record in the selected year and period range, with the
        ' card number taken from af_fixedasset. Date, group and group number are empty. The sort
        ' is by month and then by the constant date column, so rows within a month have no fixed
        ' order.
        Dim fSQL As String = ""
        fSQL = "select a.nmonth" & Me.AppendColName("FAPeriod")
        fSQL += vbCrLf & ",''" & Me.AppendColName("FADate")
        fSQL += vbCrLf & ",b.cardcode" & Me.AppendColName("FACardNo")
        fSQL += vbCrLf & ",a.bmsrcamt" & Me.AppendColName("FABegOrgValue")
        fSQL += vbCrLf & ",a.deprrate" & Me.AppendColName("FACurRate")
        fSQL += vbCrLf & ",a.tmincdpramt" & Me.AppendColName("FACurDepr")
        fSQL += vbCrLf & ",''" & Me.AppendColName("FAGroup")
        fSQL += vbCrLf & ",''" & Me.AppendColName("FAGroupNum")
        fSQL += vbCrLf & " from aa_msfasset a"
        fSQL += vbCrLf & " left join af_fixedasset b on a.fixedassetid=b.fixedassetid"
        fSQL += vbCrLf & " Where a.nyear = " & CurrentRowItem.Year
        fSQL += vbCrLf & " and a.nmonth between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        fSQL += vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(fSQL)
    End Function

#End Region

#End Region

End Class
