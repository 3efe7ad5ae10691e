' Collects accounting data from SQL Server account-set databases by building one SQL query per
' kind of data and handing it to CurrentTransfer.TranData, with result columns named through
' AppendColName. GetAccounts finds the account sets, either from the EAP_Account table in the
' UFTSystem database or from the database list read through master. It gives each FinRowItem its
' own connection, its start and current periods and a set of ExpPara flags. TransferDefine then
' probes the chosen set's database to set the INTType and AccountdirectionIsInt flags. The
' project, account, balance and voucher methods pick their SQL layout from those flags, checking
' INTType first.
Imports Core
Imports Core.Enums
Imports Std
''' <summary>
''' Every member overrides a Std.LibFinCollect hook. The per-row ones read CurrentRowItem, its
''' ItemConn connection and its ExpPara dictionary, so the row picked from the GetAccounts list
''' decides which database each query runs against.
''' </summary>
Public Class UFCJT3SQL
    Inherits Std.LibFinCollect

    ''' <summary>
    ''' Key of the ExpPara entry that TransferDefine sets to True when AA_Partner.partnerType has
    ''' syscolumns xtype 56. The project, project-type, account, balance, balance-full and voucher
    ''' methods test this entry before they test AccountdirectionIsInt.
    ''' </summary>
    Const INTType = "INTType"

#Region "连接数据库支持"
    ''' <summary>
    ''' Sets the provider category to Sqlserver before any connection is built, because the queries
    ''' in this class use SQL Server syntax such as isnull, top, OBJECT_ID and convert style 120. It
    ''' then registers the checkers for the check service.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Sqlserver
#Region "科目余额表需要核对的科目"
        ' The single GL checker carries AA_Account as its second argument, while the record-count
        ' checkers below pass an empty string; all numeric codes are passed on as given.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "AA_Account"))
#End Region
#Region "记录数检查"
        ' Nine inventory checkers are added in the order written, followed by three fixed-asset
        ' checkers and one wage checker.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, ""))


        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, ""))

        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, ""))
#End Region
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Lists installed programs by scanning the Uninstall subkeys of HKEY_LOCAL_MACHINE and
    ''' returning one SearchParameter per matching subkey that has a non-empty DisplayName; the
    ''' second argument is left empty. If the Uninstall key yields no subkeys the result is Nothing,
    ''' but if subkeys exist and none match, the result is an empty list.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim result As List(Of SearchParameter) = Nothing
        Dim resultItem As New List(Of SearchParameter)()

        Dim installInfo As String
        Dim keys = Core.RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        If keys Is Nothing OrElse keys.Length = 0 Then
            ' The jump skips the result = resultItem assignment, which is why the no-subkey case
            ' returns Nothing and not an empty list.
            GoTo tag
        End If
        Dim items() As String
        For iKey = 0 To keys.Length - 1
            ' VB Like with a trailing * is a prefix match, so only subkeys whose names begin with
            ' the literal before the asterisk pass. Under Option Compare Binary that match is
            ' case-sensitive.
            If Not keys(iKey) Like "TPlusStd*" Then
                Continue For
            End If
            items = RegistryHelper.EnumValues(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall" & "\" & keys(iKey))
            If items Is Nothing OrElse items.Length = 0 Then
                Continue For
            End If
            ' Walks the subkey's value names only to confirm that a DisplayName value exists
            ' before reading it. Value names within one key are unique, so each subkey adds at
            ' most one entry.
            For i = 0 To items.Length - 1
                If Not items(i) = "DisplayName" Then
                    Continue For
                End If
                installInfo = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall" & "\" & keys(iKey), "DisplayName")
                ' A DisplayName that exists but is empty is skipped, not added as a blank entry.
                If installInfo = "" Then
                    Continue For
                End If
                resultItem.Add(New SearchParameter(installInfo, ""))
            Next
        Next
        result = resultItem
tag:
        Return result
    End Function

    ''' <summary>
    ''' Builds the list of account sets offered for selection. Each FinRowItem gets a Code, a Name,
    ''' an ItemConn bound to that set's own database and default ExpPara entries, which
    ''' TransferDefine later adjusts for the chosen row. Returns Nothing when the source query finds
    ''' no rows.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim result As List(Of FinRowItem) = Nothing
        Dim resultItem As New List(Of FinRowItem)()
        Dim accountItem As FinRowItem

        Dim sql As String = ""
        Dim zt As String = ""
        ' The 库 load category reads the account sets registered in EAP_Account; any other category
        ' scans the server's databases instead.
        If Me.AccountLoadCate = StdEnum.LoadCate.库 Then
            sql = "select cAcc_Num,cAcc_Name,DsName,iYear,iDuration from EAP_Account"
                ' MainConn itself is replaced by a provider created from it with UFTSystem as the
                ' database argument, so it keeps that database after this method returns. The
                ' per-set providers below are created from this new MainConn.
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DB, Common.FormatValue("UFTSystem", iDataFormat.strData))
                CurrentMainConfig.MainConn.CommandText = sql
                Dim dt1 As DataTable = CurrentMainConfig.MainConn.GetDataTable
                ' When no sets are registered, result is returned while it is still Nothing.
                If Common.CheckEmpty(dt1) Then Return result

                For I = 0 To dt1.Rows.Count - 1
                    ' The select list order cAcc_Num, cAcc_Name, DsName, iYear, iDuration fixes
                    ' the column indexes 0 to 4 used below; column 2 supplies the database this
                    ' set's provider is created for.
                    Dim dbProvider As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DB, Common.FormatValue(dt1.Rows(I).Item(2), iDataFormat.strData))
                    accountItem = New FinRowItem()
                    accountItem.Code = Common.FormatValue(dt1.Rows(I).Item(0), iDataFormat.strData)
                    accountItem.Name = Common.FormatValue(dt1.Rows(I).Item(1), iDataFormat.strData)
                    ' Every row gets these keys so the Transfer methods can read them by key.
                    ' TransferDefine only raises the flags to True and sets the limit to 6, so a
                    ' row whose probes find nothing still reads False and 0 here.
                    accountItem.ExpPara.Add("AccountdirectionIsInt", False)
                    '设置项目辅助核算最多为6个
                    accountItem.ExpPara.Add("iMaxProjectCount", 0) '6
                    accountItem.ExpPara.Add(INTType, False) '6
                    ' iYear and iDuration are stored twice. They go into ExpPara as UseYear and
                    ' UsePeriod, where TransferBalanceFull reads them, and into the AcctInfo_Use
                    ' properties used by GetYears, GetPeriods and TransferBalance.
                    accountItem.ExpPara.Add("UseYear", Common.FormatValue(dt1.Rows(I).Item(3), iDataFormat.intData))
                    accountItem.ExpPara.Add("UsePeriod", Common.FormatValue(dt1.Rows(I).Item(4), iDataFormat.intData))
                    accountItem.ItemConn = dbProvider
                    accountItem.AcctInfo_UseMonth = Common.FormatValue(dt1.Rows(I).Item(4), iDataFormat.intData)  '启用期间 从1开始
                    accountItem.AcctInfo_UseYear = Common.FormatValue(dt1.Rows(I).Item(3), iDataFormat.intData)  '启用年度

                    ' The current year and month are written into the row's properties through the
                    ' ByRef arguments. A set whose SM_Period query returns no data is left out of
                    ' the list entirely.
                    If GetCurrentPeriodOption(dbProvider, accountItem.AcctInfo_CurrentYear, accountItem.AcctInfo_CurrentMonth) = False Then
                        Continue For
                    End If

                    resultItem.Add(accountItem)
                Next
            Else
                ' MainConn is moved to master so the database list can be read, and it stays on
                ' master afterwards. Each set's provider is then created from it with the set's
                ' own database name.
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DB, Common.FormatValue("master", iDataFormat.strData))
                ' The database list comes from SQLOperator.GetDataBases with AA_Account as its
                ' filter argument, and column 0 of each row is used as a database name.
                Dim dt = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "AA_Account")
                ' An empty list jumps past result = resultItem, so this branch also returns
                ' Nothing.
                If Common.CheckEmpty(dt) Then
                    GoTo tag
                End If
                For i = 0 To dt.Rows.Count - 1
                    ' The display name is the AccountName from that database's latest
                    ' operation-log entry, with the database name as fallback when the log gives
                    ' nothing. The code is always the database name.
                    zt = GetZTName(dt.Rows(i).Item(0))
                    If zt = "" Then zt = Common.FormatValue(dt.Rows(i).Item(0), iDataFormat.strData)
                    Dim dbProvider As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DB, Common.FormatValue(dt.Rows(i).Item(0), iDataFormat.strData))
                    accountItem = New FinRowItem()
                    accountItem.Code = Common.FormatValue(dt.Rows(i).Item(0), iDataFormat.strData)
                    accountItem.Name = zt
                    accountItem.ExpPara.Add("AccountdirectionIsInt", False)
                    '设置项目辅助核算最多为6个
                    accountItem.ExpPara.Add("iMaxProjectCount", 0) '6
                    accountItem.ExpPara.Add(INTType, False) '6
                    ' These sets have no registration record, so UseYear starts at 0 and UsePeriod
                    ' at 1 in ExpPara. Only the AcctInfo properties receive the values read from
                    ' SM_Period.
                    accountItem.ExpPara.Add("UseYear", 0)
                    accountItem.ExpPara.Add("UsePeriod", 1)
                    accountItem.ItemConn = dbProvider

                    ' GetPeriodOption fills the current year, start year, start month and current
                    ' month through ByRef arguments. VB copies each value back into its property
                    ' when the call returns, even when the function returns False partway through.
                    If GetPeriodOption(dbProvider, accountItem.AcctInfo_CurrentYear, accountItem.AcctInfo_UseYear, accountItem.AcctInfo_UseMonth, accountItem.AcctInfo_CurrentMonth) = False Then
                        ' On failure only values still at 0 are replaced, so a current period
                        ' already found by the first SM_Period query survives when the second
                        ' query fails. The year falls back to the current row's Year and the month
                        ' to 1, and the row is added either way.
                        If accountItem.AcctInfo_CurrentYear = 0 Then accountItem.AcctInfo_CurrentYear = CurrentRowItem.Year  '期初年度
                        If accountItem.AcctInfo_CurrentMonth = 0 Then accountItem.AcctInfo_CurrentMonth = 1
                    End If

                    resultItem.Add(accountItem)
                Next
            End If

            result = resultItem
tag:
            Return result
    End Function

    ''' <summary>
    ''' Reads two period pairs from SM_Period. Rows with FiTerminalState 0 give the current year and
    ''' period, and rows with FiTerminalState 1 give the start year and period. Returns True only
    ''' when both queries return data. If only the second query is empty, the current outputs have
    ''' already been set and only the start outputs stay unchanged.
    ''' </summary>
    Private Function GetPeriodOption(ByVal db As Core.DataProvider, ByRef currentYear As Integer, ByRef useYear As Integer, ByRef usePeriod As Integer, ByRef currentPeriod As Integer) As Boolean
        Dim blnOK As Boolean = False
        Dim dt As DataTable

        ' min is taken per column, not per row. Rows (2020, 5) and (2021, 1) give year 2020 and
        ' period 1, a pair that need not exist as a single row.
        Dim sqlPeriod As String = "select min(currentyear),min(currentperiod)"
        sqlPeriod &= vbCrLf & " from [SM_Period] [PeriodDTO]"
        sqlPeriod &= vbCrLf & " where  FiTerminalState=0"
        db.CommandText = sqlPeriod
        dt = db.GetDataTable
        If Common.CheckEmpty(dt) Then Return blnOK
        currentYear = Common.FormatValue(dt.Rows(0).Item(0), iDataFormat.intData)
        currentPeriod = Common.FormatValue(dt.Rows(0).Item(1), iDataFormat.intData)

        ' Same query shape with FiTerminalState=1; its results go to the start-year and
        ' start-period outputs.
        sqlPeriod = "select min(currentyear),min(currentperiod)"
        sqlPeriod &= vbCrLf & " from [SM_Period] [PeriodDTO]"
        sqlPeriod &= vbCrLf & " where  FiTerminalState=1"
        db.CommandText = sqlPeriod
        dt = New DataTable
        dt = db.GetDataTable
        If Common.CheckEmpty(dt) Then
            Return blnOK
        End If
        useYear = Common.FormatValue(dt.Rows(0).Item(0), iDataFormat.intData)
        usePeriod = Common.FormatValue(dt.Rows(0).Item(1), iDataFormat.intData)

        blnOK = True
        Return blnOK
    End Function

    ''' <summary>
    ''' Reads only the FiTerminalState 0 pair from SM_Period. GetAccounts uses it for registered
    ''' sets, whose start year and month come from EAP_Account instead. True means both outputs were
    ''' set.
    ''' </summary>
    Private Function GetCurrentPeriodOption(ByVal db As Core.DataProvider, ByRef currentYear As Integer, ByRef currentPeriod As Integer) As Boolean
        Dim blnOK As Boolean = False
        Dim dt As DataTable

        Dim sqlPeriod As String = "select min(currentyear),min(currentperiod)"
        sqlPeriod &= vbCrLf & " from [SM_Period] [PeriodDTO]"
        sqlPeriod &= vbCrLf & " where  FiTerminalState=0"
        db.CommandText = sqlPeriod
        dt = db.GetDataTable
        If Common.CheckEmpty(dt) Then Return blnOK

        currentYear = Common.FormatValue(dt.Rows(0).Item(0), iDataFormat.intData)
        currentPeriod = Common.FormatValue(dt.Rows(0).Item(1), iDataFormat.intData)

        blnOK = True
        Return blnOK
    End Function
    ''' <summary>
    ''' Creates a provider for the named database and returns the AccountName of a row logged at the
    ''' latest time in Eap_OperationLog, or an empty string when the log has no rows.
    ''' </summary>
    Private Function GetZTName(ByVal dbname As String) As String
        Dim zt = ""
        Dim sql As String = ""
            sql = "  select distinct AccountID,AccountName "
            sql &= vbCrLf & " from Eap_OperationLog"
            ' Rows sharing the maximum time can carry different accounts. There is no ORDER BY, so
            ' the query does not fix which of them becomes row 0.
            sql &= vbCrLf & " where time in (select max(time) from Eap_OperationLog)"

            Dim dbProvider As DataProvider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.DB, dbname)
            dbProvider.CommandText = sql
            Dim dt As DataTable = dbProvider.GetDataTable
            If Common.CheckEmpty(dt) Then
                zt = ""
            Else
                zt = Common.FormatValue(dt.Rows(0).Item(1), iDataFormat.strData)
            End If
        Return zt
    End Function
    ''' <summary>
    ''' 账套名称
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function GetCompanyName() As String
        ' The name is whatever GetAccounts stored: cAcc_Name for registered sets, or the
        ' operation-log name or database name for scanned sets.
        Return CurrentRowItem.Name
    End Function

    ''' <summary>
    ''' 年度
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim result As List(Of Integer) = Nothing
        Dim resultItem As New List(Of Integer)()

        ' Inclusive range from the start year to the current year. For example, start 2019 and
        ' current 2021 give 2019, 2020 and 2021, and a start year later than the current year
        ' gives an empty list.
        For iYear = CurrentRowItem.AcctInfo_UseYear To CurrentRowItem.AcctInfo_CurrentYear
            resultItem.Add(iYear)
        Next

        result = resultItem

        Return result
    End Function

    ''' <summary>
    ''' 期间
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim result As List(Of Integer) = Nothing
        Dim resultItem As New List(Of Integer)()

        Dim iStart = 1
        Dim iEnd = 12
        ' Only the start year of the account set starts at the start month, and every year ends at
        ' 12 whatever the current period is. Example: UseMonth 4 gives 4 to 12 in UseYear and 1 to
        ' 12 in later years.
        If CurrentRowItem.Year = CurrentRowItem.AcctInfo_UseYear Then
            iStart = CurrentRowItem.AcctInfo_UseMonth
        End If
        For iPeriod = iStart To iEnd
            resultItem.Add(iPeriod)
        Next
        result = resultItem
        Return result
    End Function

    Protected Overrides Sub CustomizeDataRow(ByRef r As Std.FinRowItem)
        MyBase.CustomizeDataRow(r)
    End Sub


    ''' <summary>
    ''' 定义
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        ' Probes the chosen set's database to decide which SQL layout the later Transfer methods
        ' use, then transfers the base class's define data. The flags are written into
        ' CurrentRowItem.ExpPara, so they apply to this row only and keep their GetAccounts
        ' defaults until this method runs.
        Dim sql As String = ""
        sql = "select top 1 direction from GL_Journal where isnumeric(direction)=1"
        CurrentRowItem.ItemConn.CommandText = sql
        ' GetValue reads the single result of the top 1 query. Any non-empty result, meaning at
        ' least one GL_Journal row has a numeric direction, turns the flag on; otherwise the flag
        ' keeps its prior value.
        If Common.FormatValue(CurrentRowItem.ItemConn.GetValue, iDataFormat.strData, "", -1) <> "" Then
            CurrentRowItem.ExpPara("AccountdirectionIsInt") = True
        End If
        sql = "select xtype,name from syscolumns "
        sql &= vbCrLf & " where id=OBJECT_ID('AA_Partner') and name='partnerType'"
        CurrentRowItem.ItemConn.CommandText = sql
        ' syscolumns holds one row per table column, and this compares the xtype of
        ' AA_Partner.partnerType with 56. When there is no such column, nothing equal to 56 comes
        ' back and INTType stays False.
        If Common.FormatValue(CurrentRowItem.ItemConn.GetValue, iDataFormat.intData, 0, -1) = 56 Then
            CurrentRowItem.ExpPara(INTType) = True
        End If
        ' The project-count limit is set to 6 for every layout. TransferProjectType lowers it to 1
        ' for the AccountdirectionIsInt layout, so that method must run after this one for the
        ' lower value to hold.
        CurrentRowItem.ExpPara("iMaxProjectCount") = 6
        Return CurrentTransfer.TranData(MyBase.GetDefineData)
    End Function

    ''' <summary>
    ''' 期间
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim result As Boolean = False
        ' The period list comes from the base class's GetPeriodSQL for the UF period type with 0
        ' as its second argument; nothing set-specific is added here.
        result = CurrentTransfer.TranData(MyBase.GetPeriodSQL(ePeriodType.UF, 0))
        Return result
    End Function
#End Region

#Region "项目"
    ''' <summary>
    ''' 项目
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        ' Exports the auxiliary-dimension items as one flat list, each row tagged with a
        ' one-letter type code (D, P, C, S, I, X) that matches the codes from TransferProjectType
        ' and TransferAccount. The layout is chosen by INTType first, then AccountdirectionIsInt,
        ' and otherwise defaults to the GUID-based layout.
        Dim sql As String = ""
        Dim bo As Boolean

        bo = CurrentRowItem.ExpPara(INTType)
        If bo = True Then
            ' In a UNION ALL only the first SELECT names the result columns, so only it carries
            ' AppendColName. The later SELECTs must keep the same six columns in the same order.
            sql = "select 'D'" & AppendColName("ProjTypeCode")
            sql &= vbCrLf & ",a.code" & AppendColName("ProjCode")
            sql &= vbCrLf & ",a.name" & AppendColName("ProjName")
            ' Departments are self-joined to their parent through idparent; a top-level department
            ' finds no parent and gets '' as parent code. Depth and isEndNode pass through as
            ' level and detail flag, while every other type is flat with level 1 and detail 1.
            sql &= vbCrLf & ",isnull(b.code,'')" & AppendColName("ProjParentCode")
            sql &= vbCrLf & ",a.depth" & AppendColName("ProjLevel")
            sql &= vbCrLf & ",a.isEndNode" & AppendColName("ProjIsDetail")
            sql &= vbCrLf & " from AA_Department a "
            sql &= vbCrLf & "left join AA_Department b on a.idparent=b.id "
            sql &= vbCrLf & "union all select 'P',code,name,'',1,1 from AA_Person "
            ' Customers are partners with partnerType 211 or 228 and suppliers are those with 226
            ' or 228, so a partner with 228 appears twice, once under C and once under S. ORDER BY
            ' 1 sorts the whole union by type code.
            sql &= vbCrLf & "union all select 'C',code,name,'',1,1 from AA_Partner where partnerType=211 or partnerType=228 "
            sql &= vbCrLf & "union all select 'S',code,name,'',1,1 from AA_Partner where partnerType=226 or partnerType=228  "
            sql &= vbCrLf & "union all select 'I',a.code,a.name,'',1,1 from AA_Inventory a "
            sql &= vbCrLf & "union all select 'X',code,name,'',1,1 from AA_Project order by 1"
            Return CurrentTransfer.TranData(sql)
        Else
            ' This layout exports only partners, all under type C with no partnerType filter,
            ' sorted by type and then code.
            bo = CurrentRowItem.ExpPara("AccountdirectionIsInt")
            If bo = True Then
                sql = "select 'C'" & AppendColName("ProjTypeCode")
                sql &= vbCrLf & ",code" & AppendColName("ProjCode")
                sql &= vbCrLf & ",name" & AppendColName("ProjName")
                sql &= vbCrLf & ",''" & AppendColName("ProjParentCode")
                sql &= vbCrLf & ",1" & AppendColName("ProjLevel")
                sql &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
                sql &= vbCrLf & " from AA_Partner  "
                sql &= vbCrLf & " order by 1,2"
                Return CurrentTransfer.TranData(sql)
            Else
                sql = "select 'D'" & AppendColName("ProjTypeCode")
                sql &= vbCrLf & ",a.code" & AppendColName("ProjCode")
                sql &= vbCrLf & ",a.name" & AppendColName("ProjName")
                sql &= vbCrLf & ",isnull(b.code,'')" & AppendColName("ProjParentCode")
                sql &= vbCrLf & ",a.depth" & AppendColName("ProjLevel")
                sql &= vbCrLf & ",a.isEndNode" & AppendColName("ProjIsDetail")
                sql &= vbCrLf & " from AA_Department a "
                sql &= vbCrLf & "left join AA_Department b on a.idparent=b.id "
                ' Customers and suppliers are picked by fixed partnerType GUID literals in this
                ' layout. A partner whose type matches none of those literals is not exported
                ' under any type.
                sql &= vbCrLf & "union all select 'P',code,name,'',1,1 from AA_Person "

                '客户类型0C90A0C3-960D-493A-869D-72D97189E4FC为2011标准版
                sql &= vbCrLf & "union all select 'C',code,name,'',1,1 from AA_Partner where partnerType='0C90A0C3-960D-493A-869D-72D97189E4FC' or partnerType='45A62402-6AAF-42DE-9A27-7BA96B9B9D2C'" _
                 & " union all select 'S',code,name,'',1,1 from AA_Partner where partnerType='8E849744-D6F6-4A46-9428-7B438DF6BE54' "
                sql &= vbCrLf & "union all select 'I',a.code,a.name,'',1,1 from AA_Inventory a "
                sql &= vbCrLf & "union all select 'X',code,name,'',1,1 from AA_Project order by 1"
                Return CurrentTransfer.TranData(sql)
            End If
        End If
    End Function

    ''' <summary>
    ''' 项目类型
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        ' Exports the list of dimension types, one row per type code with its Chinese display
        ' name. The codes must match those emitted by TransferProject and TransferAccount.
        Dim sql As String = ""

        If CurrentRowItem.ExpPara(INTType) = True Then
            ' With INTType set, all six types are listed unconditionally. These SELECTs have no
            ' FROM clause, so each yields exactly one row.
            sql = "select 'D'" & AppendColName("ProjTypeCode")
            sql &= vbCrLf & ",'部门'" & AppendColName("ProjTypeName")
            sql &= vbCrLf & "union all select 'P','个人' "
            sql &= vbCrLf & "union all select 'C','客户'"
            sql &= vbCrLf & "union all select 'S','供应商'"
            sql &= vbCrLf & "union all select 'I','存货' "
            sql &= vbCrLf & "union all select 'X','项目' "
        Else
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                ' This layout exposes only the customer dimension, so the row's project-count
                ' limit drops from the 6 set in TransferDefine to 1.
                CurrentRowItem.ExpPara("iMaxProjectCount") = 1
                ' DISTINCT over AA_PartnerClass yields one C row when that table has any rows and
                ' none when it is empty.
                sql = "select distinct 'C'" & AppendColName("ProjTypeCode")
                sql &= vbCrLf & ",'往来核算'" & AppendColName("ProjTypeName")
                sql &= vbCrLf & " from AA_PartnerClass order by 1"
            Else
                sql = "select distinct 'D'" & AppendColName("ProjTypeCode")
                sql &= vbCrLf & ",'部门'" & AppendColName("ProjTypeName")
                sql &= vbCrLf & "from AA_Department "
                sql &= vbCrLf & "union all select distinct 'P','个人' from AA_Person "
                sql &= vbCrLf & "union all select distinct 'C','客户' from AA_Partner "
                sql &= vbCrLf & "union all select distinct 'S','供应商' from AA_Partner "
                sql &= vbCrLf & "union all select distinct 'I','存货' from AA_Inventory "
                sql &= vbCrLf & "union all select distinct 'X','项目' from AA_Project"
            End If
        End If
        Return CurrentTransfer.TranData(sql)
    End Function

#End Region

#Region "科目"
    ''' <summary>
    ''' 科目
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        ' Exports the chart of accounts for CurrentRowItem.Year. Each account gets a category from
        ' its AA_AccountType name, a direction of 1 or -1, a count of enabled dimensions and up to
        ' six dimension slots. Each slot position belongs to a fixed type, which lets the balance
        ' and voucher queries line up their ProjCode columns with it.
        Dim strSQL As String = ""
        If CurrentRowItem.ExpPara(INTType) = True Then
            strSQL = "select a.code" & AppendColName("AcctCode")
            strSQL &= vbCrLf & ",a.name" & AppendColName("AcctName")
            ' Each type name maps to its own category number; any other type name, or a missing
            ' type, gives 0.
            strSQL &= vbCrLf & ",case when t.name='资产' then 1 " & " when t.name='负债' then 2" & " when t.name='权益' then 3" & " when t.name='成本' then 4" & " when t.name='损益' then 5" & " when t.name='共同' then 6" & " else 0 end " & AppendColName("AcctCate")
            ' Accounts whose dcdirection equals 652 get AcctDC 1; every other value, including
            ' NULL, gets -1.
            strSQL &= vbCrLf & ",(case when dcdirection=652 then 1 else -1 end)" & AppendColName("AcctDC")
            ' The count adds one for each of the six isauxacc flags that equals 1, giving 0 to 6;
            ' a NULL flag counts as 0.
            strSQL &= vbCrLf & ",(case when isauxaccdepartment=1 then 1 else 0 end)" & "+(case when isauxaccperson=1 then 1 else 0 end)" & "+(case when isauxacccustomer=1 then 1 else 0 end)" & "+(case when isauxaccsupplier=1 then 1 else 0 end)" & "+(case when isauxaccinventory=1 then 1 else 0 end)" & "+(case when isauxaccproject=1 then 1 else 0 end)" & AppendColName("AcctProjCount")
            ' Each type keeps its own slot whether or not earlier types are used. An account with
            ' department and project dimensions has count 2, 'D' in slot 1, 'X' in slot 6 and NULL
            ' in slots 2 to 5.
            strSQL &= vbCrLf & ",(case when isauxaccdepartment=1 then 'D' else null end)" & AppendColName("AcctProjTypeCode1")
            strSQL &= vbCrLf & ",(case when isauxaccperson=1 then 'P' else null end)" & AppendColName("AcctProjTypeCode2")
            strSQL &= vbCrLf & ",(case when isauxacccustomer=1 then 'C' else null end)" & AppendColName("AcctProjTypeCode3")
            strSQL &= vbCrLf & ",(case when isauxaccsupplier=1 then 'S' else null end)" & AppendColName("AcctProjTypeCode4")
            strSQL &= vbCrLf & ",(case when isauxaccinventory=1 then 'I' else null end)" & AppendColName("AcctProjTypeCode5")
            strSQL &= vbCrLf & ",(case when isauxaccproject=1 then 'X' else null end)" & AppendColName("AcctProjTypeCode6")
            strSQL &= vbCrLf & ",a.isquantity" & AppendColName("FX_SFSLHS")
            ' Unit, currency and account type come through LEFT JOINs, so an account lacking any
            ' of them is still exported, with NULL unit or currency and category 0.
            strSQL &= vbCrLf & ",u.name " & AppendColName("FX_SLHSUnit")
            strSQL &= vbCrLf & ",a.isFinalTransferExchange " & AppendColName("FX_SFQMTH")
            strSQL &= vbCrLf & ",c.code " & AppendColName("FX_WBBZ")
            strSQL &= vbCrLf & " from AA_Account a"
            strSQL &= vbCrLf & " left join AA_Unit u on a.idUnit =u.id "
            strSQL &= vbCrLf & " left join AA_Currency c on a.iddefaultcurrencyDTO=c.id  "
            strSQL &= vbCrLf & " left join AA_AccountType t on a.idaccounttypeDTO=t.id  "
            strSQL &= vbCrLf & " where accountingyear = " & CurrentRowItem.Year
            strSQL &= vbCrLf & " order by 1"
        Else
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                ' Same columns as the INTType layout except that only slot 3, the customer slot,
                ' is exported, matching the single C type listed by TransferProjectType for this
                ' layout. The count still sums all six flags.
                strSQL = "select a.code" & AppendColName("AcctCode")
                strSQL &= vbCrLf & ",a.name" & AppendColName("AcctName")
                ' A type name of 负债 gives category 2 and 损益 gives 5, following the mapping
                ' described above.
                strSQL &= vbCrLf & ",case when t.name='资产' then 1 " & " when t.name='负债' then 2" & " when t.name='权益' then 3" & " when t.name='成本' then 4" & " when t.name='损益' then 5" & " when t.name='共同' then 6" & " else 0 end " & AppendColName("AcctCate")
                strSQL &= vbCrLf & ",(case when dcdirection=652 then 1 else -1 end)" & AppendColName("AcctDC")
                strSQL &= vbCrLf & ",(case when isauxaccdepartment=1 then 1 else 0 end)" & "+(case when isauxaccperson=1 then 1 else 0 end)" & "+(case when isauxacccustomer=1 then 1 else 0 end)" & "+(case when isauxaccsupplier=1 then 1 else 0 end)" & "+(case when isauxaccinventory=1 then 1 else 0 end)" & "+(case when isauxaccproject=1 then 1 else 0 end)" & AppendColName("AcctProjCount")
                strSQL &= vbCrLf & ",(case when isauxacccustomer=1 then 'C' else null end)" & AppendColName("AcctProjTypeCode3")
                strSQL &= vbCrLf & ",a.isquantity" & AppendColName("FX_SFSLHS")
                strSQL &= vbCrLf & ",u.name " & AppendColName("FX_SLHSUnit")
                strSQL &= vbCrLf & ",a.isFinalTransferExchange " & AppendColName("FX_SFQMTH")
                strSQL &= vbCrLf & ",c.code " & AppendColName("FX_WBBZ")
                strSQL &= vbCrLf & " from AA_Account a"
                strSQL &= vbCrLf & " left join AA_Unit u on a.idUnit =u.id "
                strSQL &= vbCrLf & " left join AA_Currency c on a.iddefaultcurrencyDTO=c.id  "
                strSQL &= vbCrLf & " left join AA_AccountType t on a.idaccounttypeDTO=t.id  "
                strSQL &= vbCrLf & " where accountingyear = " & CurrentRowItem.Year
                strSQL &= vbCrLf & " order by 1"
            Else
                strSQL = "select a.code" & AppendColName("AcctCode")
                strSQL &= vbCrLf & ",a.name" & AppendColName("AcctName")
                strSQL &= vbCrLf & ",case when t.name='资产' then 1 " & " when t.name='负债' then 2" & " when t.name='权益' then 3" & " when t.name='成本' then 4" & " when t.name='损益' then 5" & " when t.name='共同' then 6" & " else 0 end " & AppendColName("AcctCate")
                ' In this layout dcdirection is compared with a fixed GUID literal instead of 652;
                ' a match gives 1 and anything else gives -1.
                strSQL &= vbCrLf & ",(case when dcdirection='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then 1 else -1 end)" & AppendColName("AcctDC")
                strSQL &= vbCrLf & ",(case when isauxaccdepartment=1 then 1 else 0 end)" & "+(case when isauxaccperson=1 then 1 else 0 end)" & "+(case when isauxacccustomer=1 then 1 else 0 end)" & "+(case when isauxaccsupplier=1 then 1 else 0 end)" & "+(case when isauxaccinventory=1 then 1 else 0 end)" & "+(case when isauxaccproject=1 then 1 else 0 end)" & AppendColName("AcctProjCount")
                strSQL &= vbCrLf & ",(case when isauxaccdepartment=1 then 'D' else null end)" & AppendColName("AcctProjTypeCode1")
                strSQL &= vbCrLf & ",(case when isauxaccperson=1 then 'P' else null end)" & AppendColName("AcctProjTypeCode2")
                strSQL &= vbCrLf & ",(case when isauxacccustomer=1 then 'C' else null end)" & AppendColName("AcctProjTypeCode3")
                strSQL &= vbCrLf & ",(case when isauxaccsupplier=1 then 'S' else null end)" & AppendColName("AcctProjTypeCode4")
                strSQL &= vbCrLf & ",(case when isauxaccinventory=1 then 'I' else null end)" & AppendColName("AcctProjTypeCode5")
                strSQL &= vbCrLf & ",(case when isauxaccproject=1 then 'X' else null end)" & AppendColName("AcctProjTypeCode6")
                strSQL &= vbCrLf & ",a.isquantity" & AppendColName("FX_SFSLHS")
                strSQL &= vbCrLf & ",u.name " & AppendColName("FX_SLHSUnit")
                strSQL &= vbCrLf & ",a.isFinalTransferExchange " & AppendColName("FX_SFQMTH")
                strSQL &= vbCrLf & ",c.code " & AppendColName("FX_WBBZ")
                strSQL &= vbCrLf & " from AA_Account a"
                strSQL &= vbCrLf & " left join AA_Unit u on a.idUnit =u.id "
                strSQL &= vbCrLf & " left join AA_Currency c on a.iddefaultcurrencyDTO=c.id  "
                strSQL &= vbCrLf & " left join AA_AccountType t on a.idaccounttypeDTO=t.id  "
                strSQL &= vbCrLf & " where accountingyear = " & CurrentRowItem.Year
                strSQL &= vbCrLf & " order by 1"
            End If
        End If

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' 科目余额表
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        ' Exports opening balances for CurrentRowItem.Year as account-level rows plus rows per
        ' account and dimension item, with each dimension code in the slot TransferAccount uses
        ' for its type. The layout again follows INTType first, then AccountdirectionIsInt.
        Dim strSQL As String = ""
        Dim blnTemp As Boolean = False

        blnTemp = CurrentRowItem.ExpPara(INTType)
        If blnTemp = True Then
            ' Account-level rows carry '' in all six ProjCode slots; the second half of the union
            ' supplies the actual dimension codes.
            strSQL = "select a.code" & AppendColName("AcctCode")
            strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode1")
            strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode2")
            strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode3")
            strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode4")
            strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode5")
            strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode6")
            strSQL &= vbCrLf & " ,b.periodbeginbalanceamount" & AppendColName("BegBal")
            strSQL &= vbCrLf & " ,b.periodbeginbalancequantity " & AppendColName("BegQty")
            strSQL &= vbCrLf & " ,c.code" & vbTab & AppendColName("FX_CurNO")
            strSQL &= vbCrLf & " ,c.name" & vbTab & AppendColName("FX_CurName")
            strSQL &= vbCrLf & " ,b.periodbeginbalanceorigamount" & AppendColName("FX_BAmount_s")
            strSQL &= vbCrLf & " ,b.cumamountdr" & AppendColName("FX_LJ_JF")
            strSQL &= vbCrLf & " ,b.cumamountcr" & vbTab & AppendColName("FX_LJ_DF")
            strSQL &= vbCrLf & " ,b.cumorigamountdr" & AppendColName("FX_LJ_JF_WB")
            strSQL &= vbCrLf & " ,b.cumorigamountcr" & AppendColName("FX_LJ_DF_WB")
            strSQL &= vbCrLf & " ,b.cumquantitydr" & AppendColName("FX_LJ_JF_SL")
            strSQL &= vbCrLf & " ,b.cumquantitycr" & AppendColName("FX_LJ_DF_SL")
            strSQL &= vbCrLf & " from GL_AccountPeriodBegin b "
            strSQL &= vbCrLf & " left join AA_Account a on b.idaccountDTO=a.id"
            strSQL &= vbCrLf & " left join AA_Unit u on a.idUnit=u.id"
            ' Currency is matched by comparing b.currency with the currency name, not by id.
            strSQL &= vbCrLf & " left join AA_Currency c on b.currency=c.name"
            ' The opening period is UseMonth in the set's start year and 1 in other years, and
            ' period 0 rows are always included. With UseYear 2020 and UseMonth 4, year 2020 reads
            ' periods 4 and 0 and year 2021 reads periods 1 and 0.
            strSQL &= vbCrLf & " where b.accountingyear=" & CurrentRowItem.Year _
                           & " and (b.accountingperiod=" & IIf(CurrentRowItem.Year = CurrentRowItem.AcctInfo_UseYear, CurrentRowItem.AcctInfo_UseMonth, 1) & " or b.accountingperiod=0)"

            strSQL &= vbCrLf & " union all "
            strSQL &= vbCrLf & " select a.code" & vbTab
            strSQL &= vbCrLf & " ,d.code,p.code,c.code,s.code,i.code,proj.code"
            ' The dimension balance is built from the journal's period-begin and movement columns,
            ' with isnull turning each NULL into 0 before the arithmetic.
            strSQL &= vbCrLf & " ,(isnull(periodBeginAmountDr,0)+isnull(periodBeginAmountCr,0))+(isnull(amountDr,0)-isnull(amountCr,0))"
            strSQL &= vbCrLf & " ,(isnull(periodBeginQuantityDr,0)+isnull(periodBeginQuantityCr,0))+(isnull(QuantityDr,0)-isnull(QuantityCr,0))"
            strSQL &= vbCrLf & " ,cur.code"
            strSQL &= vbCrLf & " ,cur.name"
            strSQL &= vbCrLf & " ,(isnull(periodBeginOrigAmountDr,0)+isnull(periodBeginOrigAmountCr,0))+(isnull(OrigamountDr,0)-isnull(OrigamountCr,0))"
            strSQL &= vbCrLf & " ,isnull(amountDr,0)" & vbTab
            strSQL &= vbCrLf & " ,isnull(amountCr,0)"
            strSQL &= vbCrLf & " ,isnull(OrigamountDr,0)" & vbTab
            strSQL &= vbCrLf & " ,isnull(OrigamountCr,0)" & vbTab
            strSQL &= vbCrLf & " ,isnull(QuantityDr,0)" & vbTab
            strSQL &= vbCrLf & " ,isnull(QuantityCr,0)"

            strSQL &= vbCrLf & " from GL_Journal b "
            strSQL &= vbCrLf & " left join AA_Account a on b.idaccount=a.id"
            strSQL &= vbCrLf & " left join AA_Department d on b.idauxAccDepartment=d.id"
            strSQL &= vbCrLf & " left join AA_Person p on b.idauxAccPerson=p.id"
            ' The customer join matches either the customer id or the supplier id on the journal
            ' line, and the supplier join does the same. A partner of type 228 in either field can
            ' therefore fill both the C slot and the S slot of one row.
            strSQL &= vbCrLf & " left join (select * from AA_Partner where partnerType=211 or partnerType=228) c on (b.idauxAccCustomer=c.id or b.idauxAccSupplier=c.id)"
            strSQL &= vbCrLf & " left join (select * from AA_Partner where partnerType=226 or partnerType=228) s on (b.idauxAccSupplier=s.id or b.idauxAccCustomer=s.id)"
            strSQL &= vbCrLf & " left join AA_Inventory i on b.idauxAccInventory=i.id "
            strSQL &= vbCrLf & " left join AA_Project proj on b.idauxAccProject=proj.id"
            strSQL &= vbCrLf & " left join AA_Currency cur on b.idcurrency =cur.id"
            strSQL &= vbCrLf & " where 1=1"
            ' isnull(x,-1)<>-1 keeps only lines where at least one of the six dimension ids is
            ' present and is not -1. Lines without any dimension are covered by the account-level
            ' half.
            strSQL &= vbCrLf & " and (isnull(b.idauxAccDepartment,-1)<>-1"
            strSQL &= vbCrLf & " " & vbTab & "or isnull(b.idauxAccInventory,-1)<>-1"
            strSQL &= vbCrLf & " " & vbTab & "or isnull(b.idauxAccCustomer,-1)<>-1"
            strSQL &= vbCrLf & " " & vbTab & "or isnull(b.idauxAccSupplier,-1)<>-1"
            strSQL &= vbCrLf & " " & vbTab & "or isnull(b.idauxAccPerson,-1)<>-1"
            strSQL &= vbCrLf & " " & vbTab & "or isnull(b.idauxAccProject,-1)<>-1 )"
            ' Only journal rows of the year with currentperiod 0 are read here.
            strSQL &= vbCrLf & " and b.year=" & CurrentRowItem.Year & " and b.currentperiod=0"
            strSQL &= vbCrLf & "   order by 1"
        Else
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                ' This layout has four columns: account code, one dimension slot, balance and a
                ' zero quantity. Customer codes go into ProjCode1 here.
                strSQL = "select b.code" & AppendColName("AcctCode")
                strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode1")
                strSQL &= vbCrLf & " ,isnull(sum(a.NCYE),0)" & AppendColName("BegBal")
                strSQL &= vbCrLf & " ,0" & AppendColName("BegQty")
                strSQL &= vbCrLf & " from ( "
                strSQL &= vbCrLf & "       select a.科目代码 as KMDM"
                strSQL &= vbCrLf & "       ,a.科目名称 as KMMC"
                ' For each account code and direction, the inner query keeps the summed debit
                ' opening when direction is 652 and the summed credit opening otherwise, giving
                ' one NCYE per code and direction.
                strSQL &= vbCrLf & "       ,case when a.direction=652 then isnull(sum(a.借方余额),0) else isnull(SUM(a.贷方余额),0) end as NCYE,0 as NCSL"
                strSQL &= vbCrLf & "       ,a.direction "
                strSQL &= vbCrLf & "       from (select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称"
                strSQL &= vbCrLf & "       ,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction "
                strSQL &= vbCrLf & "       from GL_Journal a "
                strSQL &= vbCrLf & "       right join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "       where a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "       and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   ) a group by a.科目代码,a.科目名称,a.direction) a "
                ' The LIKE b.code+'%' join adds each ledger code's NCYE to every account whose
                ' code is a prefix of it; an NCYE of 500 on 100101 counts toward both 1001 and
                ' 100101. AA_Account is the preserved side, so every account code appears, with
                ' balance 0 through isnull when nothing matches.
                strSQL &= vbCrLf & "   right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   group by b.code "


                strSQL &= vbCrLf & " union all "
                strSQL &= vbCrLf & "   select distinct b.code"
                strSQL &= vbCrLf & "   ,isnull(c.code,'') as XMDM1"
                ' Customer balances are signed per journal row. With direction 652, a debit
                ' opening of 300 and a credit opening of 100 give 200; with any other direction
                ' they give -200.
                strSQL &= vbCrLf & "   ,sum(isnull(a.periodBeginAmountDr,0)*(case when a.direction=652 then 1 else -1 end))-sum(ISNULL(a.periodBeginAmountCr,0)*(case when a.direction=652 then 1 else -1 end))"
                strSQL &= vbCrLf & "   ,0 "
                strSQL &= vbCrLf & "   from GL_Journal a "
                strSQL &= vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "   left join AA_Partner c on a.idauxAccCustomer=c.id "
                strSQL &= vbCrLf & "   where a.idauxAccCustomer is not null "
                strSQL &= vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   group by b.code,c.code"
                strSQL &= vbCrLf & " order by 1,2"
            Else
                ' Same prefix roll-up as the AccountdirectionIsInt layout, except that NCYE takes
                ' the debit sum when direction equals the GUID literal.
                strSQL = "select b.code" & AppendColName("AcctCode")
                strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode1")
                strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode2")
                strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode3")
                strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode4")
                strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode5")
                strSQL &= vbCrLf & " ,''" & AppendColName("ProjCode6")
                strSQL &= vbCrLf & " ,isnull(sum(a.NCYE),0)" & AppendColName("BegBal")
                strSQL &= vbCrLf & " ,0 " & AppendColName("BegQty")
                strSQL &= vbCrLf & " from  ( "

                strSQL &= vbCrLf & "       select a.科目代码 as KMDM"
                strSQL &= vbCrLf & "       ,a.科目名称 as KMMC"
                strSQL &= vbCrLf & "       ,case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then isnull(sum(a.借方余额),0) else isnull(SUM(a.贷方余额),0) end as NCYE,0 as NCSL"
                strSQL &= vbCrLf & "       ,a.direction from (select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction "
                strSQL &= vbCrLf & "       from GL_Journal a "
                strSQL &= vbCrLf & "       right join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "       where a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "       and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "       ) a group by a.科目代码,a.科目名称,a.direction) a "
                strSQL &= vbCrLf & "       right join AA_Account b on a.KMDM like b.code+'%' group by b.code "

                strSQL &= vbCrLf & " union all "
                ' Each dimension has its own union block, which puts its code in its own slot
                ' (slot 1 for departments here) and sets the other five to ''. The amount is the
                ' absolute difference of summed debit and credit openings, so debit 300 and credit
                ' 500 give 200 with no sign.
                strSQL &= vbCrLf & "   select b.code as KMDM, c.code as XMDM1, '' as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6,abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                strSQL &= vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "   left join AA_Department c on a.idauxAccDepartment=c.id "
                strSQL &= vbCrLf & "   where a.idauxAccDepartment is not null "
                strSQL &= vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   group by b.code,c.code "


                strSQL &= vbCrLf & " union all "
                strSQL &= vbCrLf & "   select b.code,'' as XMDM1,c.code as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a left join AA_Account b on a.idaccount=b.id left join AA_Person c on a.idauxAccPerson=c.id "
                strSQL &= vbCrLf & "   where a.idauxAccPerson is not null "
                strSQL &= vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   group by b.code,c.code "


                strSQL &= vbCrLf & " union all "
                ' The customer and supplier blocks limit the partner join to one partnerType GUID
                ' each. A line pointing at a partner of another type keeps its amount, with '' as
                ' its code.
                strSQL &= vbCrLf & "   select distinct b.code,'' as XMDM1,'' as XMDM2,isnull(c.code,'') as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                strSQL &= vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "   left join (select * from AA_Partner where partnerType='0C90A0C3-960D-493A-869D-72D97189E4FC') c on a.idauxAccCustomer=c.id "
                strSQL &= vbCrLf & "   where a.idauxAccCustomer is not null "
                strSQL &= vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   group by b.code,c.code "


                strSQL &= vbCrLf & " union all "
                strSQL &= vbCrLf & "   select distinct b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,isnull(c.code,'') as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                strSQL &= vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "   left join (select * from AA_Partner where partnerType='8E849744-D6F6-4A46-9428-7B438DF6BE54') c on a.idauxAccSupplier=c.id "
                strSQL &= vbCrLf & "   where a.idauxAccSupplier is not null "
                strSQL &= vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "   group by b.code,c.code "


                strSQL &= vbCrLf & " union all "
                strSQL &= vbCrLf & "   select b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,'' as XMDM4,c.code as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                strSQL &= vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "   left join AA_Inventory c on a.idauxAccInventory=c.id "
                strSQL &= vbCrLf & "   where a.idauxAccInventory is not null "
                strSQL &= vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "   group by b.code,c.code "


                strSQL &= vbCrLf & " union all "
                strSQL &= vbCrLf & "   select b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,c.code as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                strSQL &= vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                strSQL &= vbCrLf & "   left join AA_Project c on a.idauxAccProject=c.id "
                strSQL &= vbCrLf & "   where a.idauxAccProject is not null "
                strSQL &= vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                strSQL &= vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                strSQL &= vbCrLf & "   group by b.code,c.code "


                ' ORDER BY 1 applies to the whole union, sorting all rows by account code.
                strSQL &= vbCrLf & "   order by 1"
            End If
        End If

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Exports one balance row per account for each period from BegPeriod to EndPeriod, sending
    ''' each period in its own TranData call. A failed transfer returns False at once, so the
    ''' periods after it are not sent.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSQL As String = ""
        Dim iStartYear As Integer = 0
        Dim iStartPeriod As Integer = 1
        Dim blnTemp As Boolean = False
        blnTemp = CurrentRowItem.ExpPara(INTType)
        If blnTemp = True Then
            iStartYear = CurrentRowItem.ExpPara("UseYear")
            If CurrentRowItem.Year > iStartYear Then
                iStartPeriod = 1
            Else
                iStartPeriod = CurrentRowItem.ExpPara("UsePeriod")
            End If
            ' For example, BegPeriod 3 and EndPeriod 5 run three queries, with iPeriod 3, 4 and 5.
            For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
                strSQL = "   select    "
                strSQL &= vbCrLf & "   km.code  " & AppendColName("Code")
                strSQL &= vbCrLf & "   ,km.name  "
                ' The period is embedded as a literal column, so every row of one call carries the
                ' same IntPeriod.
                strSQL &= vbCrLf & "   ,km.period  " & AppendColName("IntPeriod")
                strSQL &= vbCrLf & "   ,isnull(qc.amountBalance,0)   " & AppendColName("BegBal")
                strSQL &= vbCrLf & " ,isnull(qc.quantityBalance,0)" & AppendColName("BegQty")
                strSQL &= vbCrLf & "   ,isnull(bqfs.bqjf,0)  " & AppendColName("DebitBal")
                strSQL &= vbCrLf & "   ,isnull(bqfs.bqdf,0)   " & AppendColName("CreditBal")
                strSQL &= vbCrLf & " ,isnull(bqfs.bqdfsl,0) " & AppendColName("CreditQty")
                strSQL &= vbCrLf & " ,isnull(bqfs.bqjfsl,0) " & AppendColName("DebitQty")
                strSQL &= vbCrLf & "   from  "
                strSQL &= vbCrLf & "    (   --科目  "
                strSQL &= vbCrLf & "   select distinct  "
                strSQL &= vbCrLf & "   Account.code as code  "
                strSQL &= vbCrLf & "  , Account.name as name "
                strSQL &= vbCrLf & "," & iPeriod & "  as period  "
                strSQL &= vbCrLf & "   FROM" & vbTab & "  "
                strSQL &= vbCrLf & "   GL_Journal as  GLReport" & vbTab & "  "
                ' Journal lines are mapped through AA_ParentAccount from idSon to idParent, so a
                ' posted line counts toward each account listed as its parent. The account list km
                ' holds the accounts with posted lines up to and including iPeriod.
                strSQL &= vbCrLf & "   LEFT JOIN AA_ParentAccount AS ParentAccount ON GLReport.idaccount=ParentAccount.idSon  "
                strSQL &= vbCrLf & "   LEFT JOIN AA_Account AS Account ON ParentAccount.idParent=Account.id "
                strSQL &= vbCrLf & "   WHERE     GLReport.currentperiod<= " & iPeriod & "  and Account.accountingyear = " & CurrentRowItem.Year
                strSQL &= vbCrLf & "   AND GLReport.ispost=1    "
                strSQL &= vbCrLf & "   )  km  "
                strSQL &= vbCrLf & "   left join (  "
                strSQL &= vbCrLf & "     --期初  "
                strSQL &= vbCrLf & "   select   "
                strSQL &= vbCrLf & "  Account.code as code "
                ' The opening quantity and amount sum the posted lines before iPeriod, combining
                ' begin and movement values and signing them by the parent account's dcdirection.
                ' A net debit of 100 gives 100 on a 652 account and -100 on any other.
                strSQL &= vbCrLf & "  ,  SUM((case when Account.dcdirection=652 then 1 else -1 end)* ( ISNULL(GLReport.periodBeginQuantityDr,0) - ISNULL(  GLReport.periodBeginQuantityCr,0) + ISNULL(GLReport.quantityDr,0) - ISNULL(GLReport.quantityCr,0)) ) as quantityBalance"
                strSQL &= vbCrLf & "  ,  SUM( (case when Account.dcdirection=652 then 1 else -1 end)*(ISNULL(GLReport.periodBeginAmountDr,0) - ISNULL(GLReport.periodBeginAmountCr,0)  +ISNULL(GLReport.AmountDr,0) - ISNULL(GLReport.AmountCr,0))) as amountBalance  "
                strSQL &= vbCrLf & " , " & iPeriod & " AS Period  "
                strSQL &= vbCrLf & "   FROM  "
                strSQL &= vbCrLf & "   GL_Journal AS GLReport  "
                strSQL &= vbCrLf & "   LEFT JOIN AA_ParentAccount AS ParentAccount ON GLReport.idaccount=ParentAccount.idSon " & vbTab & "  "
                strSQL &= vbCrLf & "   LEFT JOIN AA_Account AS Account ON ParentAccount.idParent=Account.id" & vbTab & " "
                strSQL &= vbCrLf & "   WHERE    GLReport.currentperiod< " & iPeriod & "  and Account.accountingyear = " & CurrentRowItem.Year
                strSQL &= vbCrLf & "   AND GLReport.ispost=1  "
                strSQL &= vbCrLf & "   Group By  Account.code, Account.name "
                strSQL &= vbCrLf & "   ) qc  "
                strSQL &= vbCrLf & "   on   km.code= qc.code  "
                strSQL &= vbCrLf & "   left join (  "
                strSQL &= vbCrLf & "   -- 本期发生  "
                strSQL &= vbCrLf & "      SELECT   "
                strSQL &= vbCrLf & "       Account.code as code  "
                strSQL &= vbCrLf & "     ,SUM(isnull(amountDr,0)) as bqjf  "
                strSQL &= vbCrLf & "     ,SUM(isnull(amountCr,0)) as bqdf  "
                strSQL &= vbCrLf & "     , SUM(ISNull(GLReport.quantityCr,0)) AS bqdfsl  "
                strSQL &= vbCrLf & "     , SUM(ISNull(GLReport.quantityDr,0)) AS bqjfsl  "
                strSQL &= vbCrLf & "  FROM  GL_Journal as  GLReport  "
                strSQL &= vbCrLf & "   LEFT JOIN AA_ParentAccount AS ParentAccount ON GLReport.idaccount=ParentAccount.idSon   "
                strSQL &= vbCrLf & "   LEFT JOIN AA_Account AS Account ON ParentAccount.idParent=Account.id  "
                ' The movement columns sum the posted debits and credits of iPeriod itself,
                ' without any sign.
                strSQL &= vbCrLf & "    WHERE  ( GLReport.ispost=1 and GLReport.currentperiod= " & iPeriod & " and Account.accountingyear = " & CurrentRowItem.Year & ")  "
                strSQL &= vbCrLf & "   group by Account.code  ) bqfs  "
                strSQL &= vbCrLf & "   on bqfs.code =km.code  "
                strSQL &= vbCrLf & "   order by 3,1  "

                ' The second argument is False for the first period and True for every later one.
                If Not CurrentTransfer.TranData(strSQL, iPeriod > CurrentRowItem.BegPeriod) Then Return False
            Next iPeriod
            Return True
        Else
            ' Without INTType, the period query is built from GL_Journal and AA_Account using the
            ' GUID direction test, unless AccountdirectionIsInt replaces it further down.
            For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
                ''科目余额表始
                blnTemp = iPeriod = 1
                If blnTemp = True Then '期初余额
                    strSQL = "select b.code" & AppendColName("Code")
                    strSQL &= vbCrLf & ",1" & AppendColName("IntPeriod")
                    strSQL &= vbCrLf & ",isnull(sum(a.NCYE),0)" & AppendColName("BegBal")
                    strSQL &= vbCrLf & ",0" & AppendColName("BegQty")
                    strSQL &= vbCrLf & ",isnull(sum(a.jfe),0)" & AppendColName("DebitBal")
                    strSQL &= vbCrLf & ",isnull(sum(a.dfe),0)" & AppendColName("CreditBal")
                    strSQL &= vbCrLf & ",0" & AppendColName("DebitQty")
                    strSQL &= vbCrLf & ",0" & AppendColName("CreditQty")
                    ' For period 1, the opening is the direction-chosen period-begin sum of
                    ' period-1 journal rows, and debit and credit come from those same rows. The
                    ' LIKE join matches them only against accounts of the year.
                    strSQL &= vbCrLf & " from (select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,sum(a.jfe) as jfe,sum(a.dfe) as dfe,0 as NCSL,a.direction from (select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,isnull(a.amountDr,0) as jfe, isnull(a.amountCr,0) as dfe, a.direction from GL_Journal a right join AA_Account b on a.idaccount=b.id where a.currentperiod=1) a group by a.科目代码,a.科目名称,a.direction) a right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurrentRowItem.Year & " group by b.code"
                Else

                    strSQL = "select t_ncye.kmdm" & AppendColName("Code")
                    strSQL += "," & Common.FormatValue(iPeriod, iDataFormat.strData) & AppendColName("IntPeriod")
                    ' The opening of a later period is the year opening plus the debits minus the
                    ' credits of all earlier periods. For example, an opening of 1000 with earlier
                    ' debits of 300 and credits of 100 gives 1200.
                    strSQL &= ",(isnull(SUM(t_ncye.ncye),0)+isnull(SUM(b.jfe),0)-ISNULL(sum(b.dfe),0))" & AppendColName("BegBal")
                    strSQL &= ",0" & AppendColName("BegQty")
                    strSQL &= ",ISNULL(sum(c.jfe),0)" & AppendColName("DebitBal")
                    strSQL &= ",ISNULL(SUM(c.dfe),0)" & AppendColName("CreditBal")
                    strSQL &= ",0" & AppendColName("DebitQty")
                    strSQL &= ",0" & AppendColName("CreditQty")
                    strSQL &= " from "
                    ' t_ncye takes the year opening from journal rows flagged isPeriodBegin=1 and
                    ' rolls it up to every AA_Account code that is a prefix of the ledger code.
                    strSQL &= "(select b.code as kmdm,isnull(sum(a.NCYE),0) as ncye from (select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,0 as NCSL,a.direction from "
                    strSQL += "(select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction from GL_Journal a right join AA_Account b on a.idaccount=b.id where a.isPeriodBegin=1) a "
                    strSQL += "group by a.科目代码,a.科目名称,a.direction) a right join AA_Account b on a.KMDM like b.code+'%' group by b.code) t_ncye"
                    strSQL += " left join "
                    ' Subquery b sums the debit and credit movement of periods before iPeriod,
                    ' rolled up the same way and joined to t_ncye by code.
                    strSQL += "(select b.code as KMDM, isnull(sum(a.NCYE),0) as ncye,isnull(sum(a.jfe),0) as jfe, isnull(sum(a.dfe),0) as dfe from "
                    strSQL += "(select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,sum(a.jfe) as jfe,sum(a.dfe) as dfe,0 as NCSL,a.direction from "
                    strSQL += "(select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,isnull(a.amountDr,0) as jfe, isnull(a.amountCr,0) as dfe, a.direction from GL_Journal a right join AA_Account b on a.idaccount=b.id "
                    strSQL += "where a.currentperiod<" & Common.FormatValue(iPeriod, iDataFormat.strData) & ") a group by a.科目代码,a.科目名称,a.direction) a "
                    strSQL += "right join AA_Account b on a.KMDM like b.code+'%' group by b.code) b on t_ncye.kmdm=b.KMDM"
                    strSQL += " left join "
                    ' Subquery c sums the movement within iPeriod and supplies the period's
                    ' DebitBal and CreditBal.
                    strSQL += "(select b.code as KMDM, isnull(sum(a.jfe),0) as jfe, isnull(sum(a.dfe),0) as dfe from "
                    strSQL += "(select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,sum(a.jfe) as jfe,sum(a.dfe) as dfe,0 as NCSL,a.direction from "
                    strSQL += "(select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,isnull(a.amountDr,0) as jfe, isnull(a.amountCr,0) as dfe, a.direction from GL_Journal a right join AA_Account b on a.idaccount=b.id "
                    strSQL += "where a.currentperiod=" & Common.FormatValue(iPeriod, iDataFormat.strData) & ") a group by a.科目代码,a.科目名称,a.direction) a "
                    strSQL += "right join AA_Account b on a.KMDM like b.code+'%' group by b.code) c"
                    strSQL += " on b.KMDM=c.KMDM"
                    strSQL += " group by t_ncye.kmdm"
                End If
                ''科目余额表始

                If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                    ' When AccountdirectionIsInt is set, this query replaces the one built above
                    ' for the same period.
                    strSQL = " select b.code" & AppendColName("Code")
                    strSQL &= vbCrLf & "," & iPeriod & AppendColName("IntPeriod")
                    strSQL &= vbCrLf & ",sum(isnull(fbegin,0))" & AppendColName("BegBal")
                    strSQL &= vbCrLf & ",sum(isnull(fbeginQty,0))" & AppendColName("BegQty")
                    strSQL &= vbCrLf & ",sum(isnull(fdebit,0))" & AppendColName("DebitBal")
                    strSQL &= vbCrLf & ",sum(isnull(fcredit,0))" & AppendColName("CreditBal")
                    strSQL &= vbCrLf & ",sum(isnull(fdebitQty,0))" & AppendColName("DebitQty")
                    strSQL &= vbCrLf & ",sum(isnull(fcreditQty,0))" & AppendColName("CreditQty")
                    strSQL &= vbCrLf & " from"
                    strSQL &= vbCrLf & " ("
                    '方法三
                    strSQL &= vbCrLf & " select facctno,sum(fbegin) as fbegin,sum(fbeginQty) as fbeginQty,sum(fdebit) as fdebit,sum(fcredit) as fcredit,sum(fdebitQty) as fdebitQty,sum(fcreditQty) as fcreditQty"
                    strSQL &= vbCrLf & " from"
                    strSQL &= vbCrLf & " (" & vbCr
                    strSQL &= vbCrLf & " select b.code as fAcctNo"
                    strSQL &= vbCrLf & " ,a.currentperiod as fPeriod"
                    ' For example, a debit of 100 plus a begin debit of 50 against a credit of 30
                    ' gives 120 for a 652 account and -120 for any other.
                    strSQL &= vbCrLf & " ,((isnull(amountDr,0)+isnull(a.periodBeginAmountDr,0))-(isnull(amountCr,0)+isnull(a.periodBeginAmountCr,0)))*(case when b.dcdirection=652 then 1 else -1 end) as fBegin"
                    strSQL &= vbCrLf & " ,((isnull(quantityDr,0)+isnull(a.periodBeginQuantityDr,0))-(isnull(quantityCr,0)+isnull(a.periodBeginQuantityCr,0)))*(case when b.dcdirection=652 then 1 else -1 end) as fBeginQty"
                    strSQL &= vbCrLf & " ,0 as fDebit"
                    strSQL &= vbCrLf & " ,0 as fCredit"
                    strSQL &= vbCrLf & " ,0 as fDebitQty"
                    strSQL &= vbCrLf & " ,0 as fCreditQty"
                    strSQL &= vbCrLf & " from GL_Journal a"
                    strSQL &= vbCrLf & " right join AA_Account b on a.idaccount=b.id"
                    strSQL &= vbCrLf & " where a.year = " & CurrentRowItem.Year
                    strSQL &= vbCrLf & " and a.currentperiod<" & iPeriod
                    strSQL &= vbCrLf & " " & vbCr
                    strSQL &= vbCrLf & " union all" & vbCr
                    strSQL &= vbCrLf & " select b.code as fAcctNo"
                    strSQL &= vbCrLf & " ,a.currentperiod as fPeriod"
                    strSQL &= vbCrLf & " ,(isnull(a.periodBeginAmountDr,0)-isnull(a.periodBeginAmountCr,0))*(case when b.dcdirection=652 then 1 else -1 end) as fBegin"
                    strSQL &= vbCrLf & " ,(isnull(a.periodBeginQuantityDr,0)-isnull(a.periodBeginQuantityCr,0))*(case when b.dcdirection=652 then 1 else -1 end) as fBeginQty"
                    strSQL &= vbCrLf & " ,isnull(amountDr,0) as fDebit"
                    strSQL &= vbCrLf & " ,isnull(amountCr,0) as fCredit"
                    strSQL &= vbCrLf & " ,isnull(quantityDr,0) as fDebitQty"
                    strSQL &= vbCrLf & " ,isnull(quantityCr,0) as fCreditQty"
                    strSQL &= vbCrLf & " from GL_Journal a"
                    strSQL &= vbCrLf & " left join AA_Account b on a.idaccount=b.id"
                    strSQL &= vbCrLf & " where a.year = " & CurrentRowItem.Year
                    strSQL &= vbCrLf & " and a.currentperiod=" & iPeriod & " " & vbCr
                    strSQL &= vbCrLf & " ) b"
                    strSQL &= vbCrLf & " group by facctno"
                    strSQL &= vbCrLf & " ) a"
                    ' rtrim on both sides strips trailing spaces so padded codes still match as
                    ' prefixes. Each account of the year then sums the rows of every code it is a
                    ' prefix of.
                    strSQL &= vbCrLf & " RIGHT JOIN AA_Account b ON rtrim(a.facctno) LIKE rtrim(b.code) + '%'"
                    strSQL &= vbCrLf & " where b.accountingyear = " & CurrentRowItem.Year
                    strSQL &= vbCrLf & " group by b.code"
                    strSQL &= vbCrLf & " order by 1,2"
                End If
                ' Returning False here ends the loop, so the periods already sent stay transferred
                ' and the later ones are never queried.
                If Not CurrentTransfer.TranData(strSQL, iPeriod > CurrentRowItem.BegPeriod) Then Return False
            Next iPeriod
            Return True
        End If

    End Function

    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSQL As String = ""

        ' The INTType layout selects the six-slot query below.
        If CBool(CurrentRowItem.ExpPara(INTType)) Then
            ' Exports posted voucher lines of the year whose voucher period lies between BegPeriod
            ' and EndPeriod inclusive. Every line carries VchGroup 1, the voucher code as GroupNum
            ' and 'ADMIN' as maker.
            strSQL = "select  null" & AppendColName("Flag")
            strSQL &= vbCrLf & ",a.voucherdate" & AppendColName("MakeDate")
            strSQL &= vbCrLf & ",a.accountingperiod " & AppendColName("IntPeriod")
            strSQL &= vbCrLf & ",1" & AppendColName("VchGroup")
            strSQL &= vbCrLf & ",a.code" & AppendColName("GroupNum")
            strSQL &= vbCrLf & ",isnull(a.attachedvouchernum,0)" & AppendColName("AttachmentCount")
            strSQL &= vbCrLf & ",c.code" & AppendColName("AcctCode")
            ' A dimension code is emitted only when the line's account has that dimension enabled;
            ' otherwise the slot gets ''. Slot positions match those of TransferAccount.
            strSQL &= vbCrLf & ",(case when c.isauxaccdepartment=1 then e.code else '' end) " & AppendColName("ProjCode1")
            strSQL &= vbCrLf & ",(case when c.isauxaccperson=1 then f.code else '' end) " & AppendColName("ProjCode2")
            strSQL &= vbCrLf & ",(case when c.isauxacccustomer=1 then g.code else '' end) " & AppendColName("ProjCode3")
            strSQL &= vbCrLf & ",(case when c.isauxaccsupplier=1 then h.code else '' end) " & AppendColName("ProjCode4")
            strSQL &= vbCrLf & ",(case when c.isauxaccinventory=1 then i.code else '' end) " & AppendColName("ProjCode5")
            strSQL &= vbCrLf & ",(case when c.isauxaccproject=1 then j.Code else '' end) " & AppendColName("ProjCode6")
            strSQL &= vbCrLf & ",b.summary" & AppendColName("Summary")
            strSQL &= vbCrLf & ",isnull(b.amountdr,0)" & AppendColName("DebitBal")
            strSQL &= vbCrLf & ",ISNULL(b.amountcr,0)" & AppendColName("CreditBal")
            strSQL &= vbCrLf & ",ISNULL(b.quantitydr,0)" & AppendColName("DebitQty")
            strSQL &= vbCrLf & ",ISNULL(b.quantitycr,0)" & AppendColName("CreditQty")
            strSQL &= vbCrLf & ",'ADMIN'" & AppendColName("MakeUser")
            ' FX_VchState is 1 for vouchers whose SourceType is 'Trans', unless the line summary
            ' is 结转汇兑损益; every other line gets 0.
            strSQL &= vbCrLf & " ,case when (a.SourceType='Trans' and b.summary<>'结转汇兑损益') then 1 else 0 end " & AppendColName("FX_VchState")
            strSQL &= vbCrLf & ",curr.code" & AppendColName("FX_CurNO")
            strSQL &= vbCrLf & ",curr.name" & AppendColName("FX_CurName")
            strSQL &= vbCrLf & ",b.exchangerate" & AppendColName("FX_Rate")
            strSQL &= vbCrLf & ",unit.name" & AppendColName("FX_UnitID")
            strSQL &= vbCrLf & ",b.price" & AppendColName("FX_Price")
            ' The foreign amount follows the side in use. A line with a nonzero debit takes
            ' origamountdr; otherwise it takes origamountcr, so a line with debit 0 and credit 50
            ' takes its foreign credit.
            strSQL &= vbCrLf & ",case when isnull(b.amountdr,0)<>0  then isnull(b.origamountdr,0) else isnull(b.origamountcr,0) end " & AppendColName("FX_Amount_s")
            strSQL &= vbCrLf & " from GL_Doc a left join GL_Entry b on a.id=b.idDocDTO "
            strSQL &= vbCrLf & "left join AA_Account c on b.idaccount=c.id "
            strSQL &= vbCrLf & "left join GL_Journal d on b.id=d.entryid "
            strSQL &= vbCrLf & "left join AA_Department e on d.idauxAccDepartment=e.id "
            strSQL &= vbCrLf & "left join AA_Person f on d.idauxAccPerson=f.id "
            strSQL &= vbCrLf & "left join AA_Partner g on d.idauxAccCustomer=g.id "
            strSQL &= vbCrLf & "left join AA_Partner h on d.idauxAccSupplier=h.id "
            strSQL &= vbCrLf & "left join AA_Inventory i on d.idauxAccInventory=i.id "
            strSQL &= vbCrLf & "left join AA_Project j on d.idauxAccProject=j.id "
            strSQL &= vbCrLf & "left join AA_Unit unit on b.idUnit =unit.id "
            strSQL &= vbCrLf & "left join AA_Currency curr on b.idcurrency=curr.id  "
            ' The d.ispost=1 test on the LEFT JOINed journal drops lines without a posted journal
            ' row, so that join acts like an inner join.
            strSQL &= vbCrLf & "where  d.ispost=1 and a.accountingperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & " "
            strSQL &= vbCrLf & " and a.accountingyear=" & CurrentRowItem.Year
            ' Rows are sorted by period, then group, then voucher code.
            strSQL &= vbCrLf & "order by 3,4,5"
        Else
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                strSQL = "select null" & AppendColName("Flag")
                strSQL &= vbCrLf & ",a.voucherdate" & AppendColName("MakeDate")
                strSQL &= vbCrLf & ",a.accountingperiod" & AppendColName("IntPeriod")
                strSQL &= vbCrLf & ",1" & AppendColName("VchGroup")
                strSQL &= vbCrLf & ",a.code" & AppendColName("GroupNum")
                strSQL &= vbCrLf & ",isnull(a.attachedvouchernum,0)" & AppendColName("AttachmentCount")
                strSQL &= vbCrLf & ",c.code" & AppendColName("AcctCode")
                strSQL &= vbCrLf & ",(case when c.isauxacccustomer=1 then g.code else '' end)" & AppendColName("ProjCode3")
                strSQL &= vbCrLf & ",b.summary" & AppendColName("Summary")
                strSQL &= vbCrLf & ",isnull(b.amountdr,0)" & AppendColName("DebitBal")
                strSQL &= vbCrLf & ",ISNULL(b.amountcr,0)" & AppendColName("CreditBal")
                strSQL &= vbCrLf & ",ISNULL(b.quantitydr,0)" & AppendColName("DebitQty")
                strSQL &= vbCrLf & ",ISNULL(b.quantitycr,0)" & AppendColName("CreditQty")
                strSQL &= vbCrLf & ",'ADMIN' " & AppendColName("MakeUser")
                strSQL &= vbCrLf & ",curr.code" & AppendColName("FX_CurNO")
                strSQL &= vbCrLf & ",curr.name" & AppendColName("FX_CurName")
                strSQL &= vbCrLf & ",b.exchangerate" & AppendColName("FX_Rate")
                strSQL &= vbCrLf & ",unit.name" & AppendColName("FX_UnitID")
                strSQL &= vbCrLf & ",b.price" & AppendColName("FX_Price")
                strSQL &= vbCrLf & ",case when isnull(b.amountdr,0)<>0  then isnull(b.origamountdr,0) else isnull(b.origamountcr,0) end " & AppendColName("FX_Amount_s")
                strSQL &= vbCrLf & "from GL_Doc a "
                strSQL &= vbCrLf & "left join GL_Entry b on a.id=b.idDocDTO "
                strSQL &= vbCrLf & "left join AA_Account c on b.idaccount=c.id "
                ' This layout ties each entry to its journal row by entry id together with period,
                ' year, date and document code, and joins only the customer partner, for slot 3.
                strSQL &= vbCrLf & "left join GL_Journal d on b.id=d.entryid and d.currentperiod=a.accountingperiod  and  d.year=a.accountingyear and d.madedate=a.voucherdate and d.docno=a.code "
                strSQL &= vbCrLf & "left join AA_Partner g on d.idauxAccCustomer=g.id "
                strSQL &= vbCrLf & "left join AA_Unit unit on b.idUnit =unit.id "
                strSQL &= vbCrLf & "left join AA_Currency curr on b.idcurrency=curr.id  "
                strSQL &= vbCrLf & "where d.ispost=1 and  a.accountingperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & " "
                strSQL &= vbCrLf & " and a.accountingyear=" & CurrentRowItem.Year
                ' Voucher date is added as the last sort key, after period, group and code.
                strSQL &= vbCrLf & "order by 3,4,5,2"

            End If
        End If
        Return CurrentTransfer.TranData(strSQL)
    End Function

#End Region

#Region "库存"
    Protected Overrides Function TransferICCate() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim sql As String = ""
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sql As String = ""
        Return CurrentTransfer.TranData(sql)
    End Function

#End Region
#Region "WAGE"
    Protected Overrides Function TransferWage() As Boolean
        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)
    End Function
#End Region
#Region "资产"

    ''' <summary>
    ''' 资产类别
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        ' The class id serves as both the code and the parent reference, so parent links refer to
        ' ids, not to class codes.
        Dim sql As String = ""
        sql = "select id" & AppendColName("FACode")
        sql &= vbCrLf & " ,name" & AppendColName("FAName")
        sql &= vbCrLf & " ,idparent" & AppendColName("FAParent")
        sql &= vbCrLf & " ,depth" & AppendColName("FALevel")
        sql &= vbCrLf & " ,isendnode" & AppendColName("FAIsDetail")
        sql &= vbCrLf & " from [AA_AssetClass]"
        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' 资产卡片
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sql As String = ""
        ' Exports asset cards booked in CurrentRowItem.Year, one row per distinct combination of
        ' the grouped columns. The numeric columns are summed across cards that share that
        ' combination.
        sql = "select  "
        sql &= vbCrLf & "c.id" & AppendColName("FACate")
        sql &= vbCrLf & ",a.cardid" & AppendColName("FACardNO")
        sql &= vbCrLf & ",a.code" & AppendColName("FACode")
        sql &= vbCrLf & ",a.name" & AppendColName("FAName")
        sql &= vbCrLf & ",a.spec" & AppendColName("FAModel")
        sql &= vbCrLf & ",u.name " & AppendColName("FAUnit")
        sql &= vbCrLf & ",a.qty " & AppendColName("FAQty")
        sql &= vbCrLf & ",a.bookdate " & AppendColName("FADate")
        sql &= vbCrLf & ",m.name " & AppendColName("FADeprMethod")
        ' Useful life and used life are stored in years and multiplied by 12 to give months; 5
        ' years gives 60.
        sql &= vbCrLf & ",sum(a.expyears*12) " & AppendColName("FAYear")
        sql &= vbCrLf & ",sum(a.origvalue) " & AppendColName("FAOrgValue")
        sql &= vbCrLf & ",sum(a.totaldepr)" & AppendColName("FASumDepr")
        ' The residual rate is scaled by 0.01, turning 5 into 0.05.
        sql &= vbCrLf & ",sum(a.expnrvrate*0.01) " & AppendColName("FARate")
        sql &= vbCrLf & ",sum(a.expyears*12)" & AppendColName("FX_WUseMonths")
        sql &= vbCrLf & ",sum(a.usedyears*12)" & AppendColName("FX_DeprMonths")
        sql &= vbCrLf & ",sum(a.netamount)" & AppendColName("FX_AssetValue")
        ' The last four columns are constants, 0 or ''.
        sql &= vbCrLf & ",0" & AppendColName("FX_AssetDecPreValueT")
        sql &= vbCrLf & ",''" & AppendColName("FX_AssetCheckAcct")
        sql &= vbCrLf & ",''" & AppendColName("FX_DeprSumCheckAcctv")
        sql &= vbCrLf & ",''" & AppendColName("FX_AMiuValueRead")
        sql &= vbCrLf & "from am_asset a"
        sql &= vbCrLf & "left join AA_AssetClass c on a.idassetclass =c.id"
        sql &= vbCrLf & "left join AA_Unit u on a.idunit=u.id "
        sql &= vbCrLf & "left join AA_DeprMethod m on a.iddeprmethod =m.id"
        ' Style 120 formats bookdate as yyyy-mm-dd hh:mi:ss, so its first four characters are the
        ' year, such as '2021'. That string is compared with the integer year, which SQL Server
        ' converts implicitly.
        sql &= vbCrLf & " where 1=1 and left(convert(varchar(20),a.bookdate,120),4)=" & CurrentRowItem.Year
        sql &= vbCrLf & " group by c.id ,a.cardid ,a.code ,a.name ,a.spec ,u.name  ,a.qty  ,a.bookdate  ,m.name  "
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sql As String = ""
        ' Exports the depreciation lines of assets booked in the year. Each line carries the
        ' handle voucher's period, the asset's original value, the monthly rate and the
        ' depreciation amount.
        sql = "select "
        sql &= vbCrLf & " v.idperiod" & AppendColName("FAPeriod")
        sql &= vbCrLf & " ,a.voucherdate" & AppendColName("FADate")
        sql &= vbCrLf & " ,a.cardid" & AppendColName("FACardNo")
        sql &= vbCrLf & " ,a.origvalue" & AppendColName("FABegOrgValue")
        sql &= vbCrLf & " ,b.MonthDeprRate" & AppendColName("FACurRate")
        sql &= vbCrLf & " ,d.Amount" & AppendColName("FACurDepr")
        sql &= vbCrLf & " ,1" & AppendColName("FAGroup")
        sql &= vbCrLf & " ,vou.code" & AppendColName("FAGroupNum")
        sql &= vbCrLf & " from am_asset a"
        ' The three INNER JOINs drop any asset that lacks a depreciation summary, a handle voucher
        ' or a voucher detail row. Only the GL_Doc join is a LEFT join, so FAGroupNum is NULL when
        ' no document matches.
        sql &= vbCrLf & " inner join AM_DeprSummary d on a.id=d.idhandlevoucherDto"
        sql &= vbCrLf & " inner join AM_HandleVoucher v on a.srcvouchernum=v.code"
        sql &= vbCrLf & " inner join AM_HandleVoucher_b b on b.idhandlevoucherDto=a.id"
        sql &= vbCrLf & " left join GL_Doc vou on vou.id=a.id"
        ' Uses the same bookdate year filter as TransferFA_Card.
        sql &= vbCrLf & " where 1=1 and left(convert(varchar(20),a.bookdate,120),4)=" & CurrentRowItem.Year
        Return CurrentTransfer.TranData(sql)
    End Function

#End Region


End Class
