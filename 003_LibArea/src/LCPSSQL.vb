' Reads ledger and fixed-asset data from SQL Server account databases and hands SQL text to the
' base class's transfer object. InstallResults finds the installed package in the registry through
' SearchRegedit. GetAccounts lists account sets and uses OnGetKingDeeOption to fill each set's
' start and current year and period. GetYears and GetPeriods build ranges from those values, and
' the Transfer methods build aliased SELECTs for CurrentTransfer.TranData. The methods share
' CurrentMainConfig, whose MainConn is rebound repeatedly, and CurrentRowItem, so the transfers
' need an item produced by GetAccounts to be selected.
Imports System
Imports System.Data
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Std
Imports Std.StdEnum
Imports Microsoft.Win32


''' <summary>
''' CurrentRowItem.ExpPara holds the "DBname" and "owner" entries written in GetAccounts. The
''' SQL-building methods pass the "owner" entry to fn_TBName so that every table is qualified with
''' that schema.
''' </summary>
Public Class LCPSSQL
    Inherits LibFinCollect

    '---------------------------------------------------------------------------
    '接口定义
    '---------------------------------------------------------------------------

    '导出参数
    Protected Overrides Sub Initial()
        ' This must be set first, because the automatic branch of GetAccounts and every
        ' per-account connection pass DataBaseType to CreateProvider.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer

        '检查函数
        '--科目
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "*ZWKMZD"))
        '--科目期初
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "*ZWKMJE"))
        ' This group lists the tables TransferBalance joins (ZWKMJE, ZWKMZD, LSWBZD, ZWKMWB,
        ' ZWKMSL) under code 105. A pattern may be registered under several codes, as *ZWKMZD is
        ' under 104, 105 and 106.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "*ZWKMZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "*LSWBZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "*ZWKMWB"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "*ZWKMSL"))

        ' Code 110 repeats three of the code-105 patterns: the amount, foreign-currency and
        ' quantity balance tables.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "*ZWKMJE"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "*ZWKMWB"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "*ZWKMSL"))

        '--会计期间 
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "*LSKJQJ"))

        '----辅助
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "*ZWZGZD"))
        ' The four tables registered under codes 108 and 109 are the four sources that
        ' TransferProject unions into its G, D, B and Z rows.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "*ZWWLDW"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "*LSBMZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "*ZWHSXM"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "*ZWZGZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "*ZWWLDW"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "*LSBMZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "*ZWHSXM"))

        '--凭证
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "*ZWPZFL"))
        ' This group matches the tables TransferVoucher joins to its ZWPZFL lines: ZWPZK headers,
        ' ZWPZLX types, ZWKMZD accounts, LSWBZD currencies and ZWFZYS project lines.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "*ZWPZK"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "*ZWPZLX"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "*ZWKMZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "*LSWBZD"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "*ZWFZYS"))

    End Sub

    '获取所有核算主体
    Protected Overrides Function AutoGet() As Boolean
        ' Returns False unconditionally; no entities are gathered here.
        Return False
    End Function

    '安装搜索
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        ' The Wow6432Node key is searched only when the native uninstall key gave no matching
        ' name. The result therefore holds at most one SearchParameter, or is an empty list when
        ' neither key matches.
        Dim result As List(Of SearchParameter) = Nothing

        Dim searchResults As New List(Of SearchParameter)
        Dim _disName As String = ""
        Dim _disVersion As String = ""

        SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall" _
               , "*浪潮PS管理软件*", _disName, _disVersion)

        ' Example: name "Suite" with version "10.5" gives "Suite V10.5", and an empty version
        ' leaves the name alone. SearchRegedit has already stripped one leading V from the
        ' version, so a stored "V10.5" is not shown as "VV10.5".
        If _disName <> "" Then
            '在x64注册表中寻找到，直接返回
            searchResults.Add(New SearchParameter(IIf(_disVersion = "", _disName, _disName + " V" + _disVersion), ""))
        Else
            '再到x86位下搜寻
            SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall" _
           , "*浪潮PS管理软件*", _disName, _disVersion)
            If _disName <> "" Then
                searchResults.Add(New SearchParameter(IIf(_disVersion = "", _disName, _disName + " V" + _disVersion), ""))
            End If
        End If

        result = searchResults
        Return result
    End Function

    '搜索目标注册表
    Private Shared Sub SearchRegedit(ByVal strzcb As String _
    , ByVal LikeName As String _
    , ByRef DisplayName As String _
    , ByRef DisplayVersion As String)
        ' Walks the subkeys of an HKLM path and matches each DisplayName with the VB Like
        ' operator, so the pattern uses Like wildcards. The two ByRef outputs are left untouched
        ' when the path is missing or no subkey matches.
        Dim childkey As RegistryKey = Nothing
        ' OpenSubKey returns Nothing for a missing path, and the sub then exits before any output
        ' is written.
        Dim rootkey As RegistryKey = Registry.LocalMachine.OpenSubKey(strzcb)

        If rootkey Is Nothing Then
            Exit Sub
        End If
        Dim SubKeyName As String


        Dim DisName As String

        Dim tNames As String()

        Try
            tNames = rootkey.GetSubKeyNames()
            For i As Integer = 0 To tNames.Length - 1
                SubKeyName = tNames(i)
                ' The previous child is closed before the next one is opened, so at most one child
                ' key is open at a time. The last child is closed in Finally.
                If childkey IsNot Nothing Then
                    childkey.Close()
                End If
                childkey = rootkey.OpenSubKey(SubKeyName)
                DisName = ""

                ' A subkey without a DisplayName value gives Nothing, which Like treats as an
                ' empty string. That fails the wildcard pattern, so the subkey is skipped.
                DisName = childkey.GetValue("DisplayName")
                If Not DisName Like LikeName Then
                    Continue For
                End If

                DisplayName = DisName
                ' Both outputs are written as soon as a name matches. If the version is empty the
                ' scan continues, so a later match overwrites them; if none follows, the last
                ' matching name is kept with an empty version.
                DisplayVersion = childkey.GetValue("DisplayVersion").ToString.Trim

                If DisplayVersion <> "" Then
                    ' Example: DisplayName "Suite V10.5" with DisplayVersion "V10.5" becomes name
                    ' "Suite" once the version text is removed and trimmed. The version then
                    ' becomes "10.5" after its leading V (either case) is dropped.
                    If DisplayName.Contains(DisplayVersion) Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    End If

                    If DisplayVersion.ToUpper.StartsWith("V") Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If

                    ' The scan stops at the first match whose version is non-empty.
                    Exit For

                End If

            Next

        Catch

        Finally
            ' The empty Catch makes any exception during the scan end it quietly. Whatever the
            ' outputs already hold is kept, and both keys are closed here either way.
            If childkey IsNot Nothing Then
                childkey.Close()
            End If
            If rootkey IsNot Nothing Then
                rootkey.Close()
            End If
        End Try

    End Sub

    '获取帐套列表
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        ' Builds one FinRowItem per usable account set, either from the gsdbztxx catalogue
        ' (automatic loading) or by scanning databases named cwbase*. A set is added only if
        ' CheckDataBase accepts its database, OnGetKingDeeOption succeeds and the start year is
        ' non-zero. Paths that leave through Exit Function return Nothing, not an empty list.
        Dim result As List(Of FinRowItem) = Nothing
        Dim tmp As String
        Dim owner As String
        Dim dt, dt1 As New DataTable
        Dim sql As String = ""
        Dim accounts As New List(Of FinRowItem)

        If AccountLoadCate = LoadCate.Auto Then
            ' The master connection made here is replaced by the next statement, so MainConn ends
            ' up bound to cwmaster, where the catalogue is queried.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType,
                                                                                "master",
                                                          CurrentMainConfig.ConnectParamter.Server,
                                                          CurrentMainConfig.ConnectParamter.User,
                                                          CurrentMainConfig.ConnectParamter.Password)

            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType,
                                                                                "cwmaster",
                                                          CurrentMainConfig.ConnectParamter.Server,
                                                          CurrentMainConfig.ConnectParamter.User,
                                                          CurrentMainConfig.ConnectParamter.Password)

            ' The loop reads these columns by position: 0 is the code, 1 the name (used for both
            ' Name and CompanyName), 2 the account database and 3 its owner schema.
            sql = "SELECT gsdbztxx_ztbh ,gsdbztxx_ztmc ,gsdbztxx_base ,gsdbztxx_owner FROM gsdbztxx "
            CurrentMainConfig.MainConn.CommandText = sql

            dt = CurrentMainConfig.MainConn.GetDataTable()
            If CheckEmpty(dt) Then
                Exit Function
            End If
            Dim acctInfo As FinRowItem
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Rows with a blank code are skipped before any check or connection.
                If FormatValue(dt.Rows(i)(0)) = "" Then
                    Continue For
                End If

                acctInfo = New FinRowItem
                acctInfo.Code = FormatValue(dt.Rows(i)(0))
                acctInfo.Name = FormatValue(dt.Rows(i)(1))
                acctInfo.CompanyName = FormatValue(dt.Rows(i)(1))
                ' The "owner" entry is the schema that fn_TBName and OnGetKingDeeOption put in
                ' front of table names, as in owner.LSCONF.
                acctInfo.ExpPara.Add("DBname", FormatValue(dt.Rows(i)(2)))
                acctInfo.ExpPara.Add("owner", FormatValue(dt.Rows(i)(3)))


                '账套库是否已经通读
                If SQLOperator.CheckDataBase(CurrentMainConfig.MainConn, FormatValue(dt.Rows(i)(2)), "") = False Then
                    ' The item is already built but is dropped when CheckDataBase, run on the
                    ' cwmaster connection, rejects its database.
                    Continue For
                End If

                '针对帐套连接
                Dim actconn As DataProvider
                ' Each account set gets its own provider on its own database, kept in ItemConn.
                ' fn_TBName later checks table existence through CurrentRowItem.ItemConn.
                actconn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType,
                                                                                    FormatValue(dt.Rows(i)(2)),
                                                              CurrentMainConfig.ConnectParamter.Server,
                                                              CurrentMainConfig.ConnectParamter.User,
                                                              CurrentMainConfig.ConnectParamter.Password)

                acctInfo.ItemConn = actconn

                ' The four year and period fields are filled by reference. A set whose setup value
                ' or voucher data cannot be read is left out.
                If OnGetKingDeeOption(actconn, FormatValue(dt.Rows(i)(3)) _
                                      , acctInfo.AcctInfo_UseYear, acctInfo.AcctInfo_UseMonth _
                                      , acctInfo.AcctInfo_CurrentYear, acctInfo.AcctInfo_CurrentMonth) = False Then
                    Continue For
                End If

                ' Drops a set whose start-date text parsed to year 0.
                If acctInfo.AcctInfo_UseYear = 0 Then
                    Continue For
                End If

                accounts.Add(acctInfo)
            Next

        Else

            ' In manual loading, a blank server name ends the call, and Nothing is returned.
            If CurrentMainConfig.ConnectParamter.Server = "" Then
                Exit Function
            End If

            'master
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.MainConn.ProviderType,
                                                                                "master",
                                                          CurrentMainConfig.ConnectParamter.Server,
                                                          CurrentMainConfig.ConnectParamter.User,
                                                          CurrentMainConfig.ConnectParamter.Password)

            'cwbase字开始的库
            sql = "select name from sysdatabases where name like 'cwbase%'"
            ' This branch reads MainConn.ProviderType, so MainConn must already exist. The query
            ' lists every database whose name starts with cwbase.
            CurrentMainConfig.MainConn.CommandText = sql

            dt1 = CurrentMainConfig.MainConn.GetDataTable()
            If CheckEmpty(dt1) Then
                Exit Function
            End If

            'cwbase库扫描
            For k As Integer = 0 To dt1.Rows.Count - 1
                ' Rows with a blank database name are skipped.
                If FormatValue(dt1.Rows(k)(0)).ToString.Trim = "" Then
                    Continue For
                End If

                ' MainConn is rebound to each candidate database in turn, so after the loop it
                ' points at the last one scanned.
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.MainConn.ProviderType,
                                                             FormatValue(dt1.Rows(k)(0)),
                                                             CurrentMainConfig.ConnectParamter.Server,
                                                             CurrentMainConfig.ConnectParamter.User,
                                                             CurrentMainConfig.ConnectParamter.Password)

                '默认库所属帐套
                sql = "select sys.schemas.name from sys.objects,sys.schemas where sys.objects.type='U'AND sys.objects.schema_id=sys.schemas.schema_id"
                CurrentMainConfig.MainConn.CommandText = sql
                ' The first schema found owning a user table is taken as the account's owner. A
                ' blank result skips the database.
                owner = FormatValue(CurrentMainConfig.MainConn.GetValue())

                If owner.Trim = "" Then
                    Continue For
                End If

                '帐套名
                sql = "select F_VAL  from " & owner & ".LSCONF where F_VKEY = 'CW_SYDWMC'"
                CurrentMainConfig.MainConn.CommandText = sql
                ' The company name is the CW_SYDWMC setting in the owner's LSCONF table. A blank
                ' value skips the database.
                tmp = FormatValue(CurrentMainConfig.MainConn.GetValue())

                If tmp.Trim = "" Then

                    Continue For
                End If


                Dim actInfo As FinRowItem
                ' 添加账套
                actInfo = New FinRowItem

                ' Codes are positional. The database at row k = 2 of the cwbase list gets "03",
                ' skipped rows leave gaps, and codes shift when databases are added or removed.
                actInfo.Code = Format(k + 1, "00")
                actInfo.Name = tmp
                actInfo.CompanyName = tmp
                actInfo.ExpPara.Add("DBname", FormatValue(dt1.Rows(k)(0).ToString.Trim))
                actInfo.ExpPara.Add("owner", owner)

                '账套库是否已经通读
                If SQLOperator.CheckDataBase(CurrentMainConfig.MainConn, FormatValue(dt1.Rows(k)(0).ToString.Trim), "") = False Then

                    ' Here CheckDataBase runs on MainConn, which is already bound to this same
                    ' database.
                    Continue For
                End If

                '针对帐套连接
                Dim actconn As DataProvider
                ' The per-account provider uses DataBaseType, while the scan above used
                ' MainConn.ProviderType.
                actconn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType,
                                                             FormatValue(dt1.Rows(k)(0).ToString.Trim),
                                                             CurrentMainConfig.ConnectParamter.Server,
                                                             CurrentMainConfig.ConnectParamter.User,
                                                             CurrentMainConfig.ConnectParamter.Password)
                actInfo.ItemConn = actconn

                ' The same start and current-period rules apply as in the automatic branch, with
                ' the owner found above.
                If OnGetKingDeeOption(actconn, owner _
                                  , actInfo.AcctInfo_UseYear, actInfo.AcctInfo_UseMonth,
                                  actInfo.AcctInfo_CurrentYear, actInfo.AcctInfo_CurrentMonth) = False Then
                    Continue For
                End If

                If actInfo.AcctInfo_UseYear = 0 Then
                    Continue For
                End If

                accounts.Add(actInfo)
            Next
        End If

        result = accounts
        Return result
    End Function
    ''' <summary>
    ''' Fills the four ByRef values from an account database. The start year and period come from
    ''' the ZW_CSNDQJ setting in an LSCONF table. The current year and period come from the latest
    ''' voucher-line date or, failing that, from year-suffixed ZWPZFL table names. All four are
    ''' reset to 0 first, and True is returned only at the end.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByVal db As DataProvider _
                                        , ByVal owner As String _
                                        , ByRef FStartYear As Integer _
                                        , ByRef FStartPeriod As Integer _
                                        , ByRef FCurrYear As Integer _
                                        , ByRef FCurrPeriod As Integer) As Boolean
        Dim result As Boolean = False
        Dim tmp As String = ""

        Dim FStartDate As String = ""
        Dim FCurrDate As String = ""

        Dim acctView As DataTable
        Dim viewResult As New DataTable

        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0

        Dim sql As String = ""

        ' Every user table whose name contains LSCONF is listed except names containing BAK, for
        ' example LSCONF, LSCONF2018 and LSCONF2019.
        sql = " select name from sysobjects where xtype='U' and name like '%LSCONF%' and NOT name like '%BAK%'"
        db.CommandText = sql
        acctView = db.GetDataTable()

        Dim sysView As New List(Of String)
        Dim suffix As New List(Of Integer)
        ' With no matching table the function returns False.
        If CheckEmpty(acctView) = False _
            AndAlso acctView.Rows.Count <> 0 Then
        Else
            Exit Function
        End If

        '获取所有表后缀
        For i As Integer = 0 To acctView.Rows.Count - 1
            If FormatValue(acctView.Rows(i)(0)).ToString.Trim = "" Then
                Continue For
            End If

            ' sysView keeps the full names for the existence test below.
            sysView.Add(FormatValue(acctView.Rows(i)(0)).ToString.Trim)

            If FormatValue(acctView.Rows(i)(0)).ToString.Trim = "LSCONF" Then
                Continue For
            End If
            ' The suffix is what remains after removing LSCONF, converted to Integer by Add; for
            ' example, LSCONF2018 adds 2018. The remainder must therefore be numeric.
            suffix.Add(FormatValue(acctView.Rows(i)(0)).ToString.Trim.Replace("LSCONF", "").Trim)
        Next

        ' After sorting in ascending order, suffix(0) is the earliest year.
        suffix.Sort()

        '获取启用年月-总账
        sql = "select F_VAL  from " & owner & ".LSCONF where F_VKEY = 'ZW_CSNDQJ'"
        db.CommandText = sql
        ' The value is read as year then period: "201904" gives year 2019 and period 4. It needs
        ' at least six characters for the Substring calls.
        FStartDate = FormatValue(db.GetValue())
        If CheckEmpty(FStartDate.Trim) = True _
            Or FStartDate.Trim = "" Then
            Exit Function
        End If

        '----------------------------------------------------------
        FStartYear = FormatValue(FStartDate.Substring(0, 4), iDataFormat.Num)
        FStartPeriod = FormatValue(FStartDate.Substring(4, 2), iDataFormat.Num)

        ' Example: tables LSCONF, LSCONF2018 and LSCONF2019 with ZW_CSNDQJ "202001". No LSCONF2020
        ' exists, so the earliest suffix 2018 is tried and the start date is re-read from
        ' owner.LSCONF2018, or False is returned if that table is missing. With a lone LSCONF
        ' table this block is skipped.
        If acctView.Rows.Count > 1 And sysView.Contains("LSCONF" & FStartYear.ToString) = False Then
            '如果库后缀存在
            If suffix.Count > 0 Then
                FStartYear = suffix(0)
                If SQLOperator.CheckTable(db, owner & ".LSCONF" & FStartYear.ToString) _
                    = True Then
                    sql = "select F_VAL  from " & owner & ".LSCONF" & FStartYear.ToString & " where F_VKEY = 'ZW_CSNDQJ'"
                    db.CommandText = sql
                    FStartDate = ""
                    FStartDate = FormatValue(db.GetValue())
                    If CheckEmpty(FStartDate.Trim) = True _
                                            Or FStartDate.Trim = "" Then
                        Exit Function
                    End If

                    '----------------------------------------------------------
                    FStartYear = FormatValue(FStartDate.Substring(0, 4), iDataFormat.Num)
                    FStartPeriod = FormatValue(FStartDate.Substring(4, 2), iDataFormat.Num)
                Else
                    Exit Function
                End If

            End If

        End If


        '获取当前使用时间-总账
        sql = "select Max(ZWPZFL_YWRQ)  from " & owner & ".ZWPZFL"
        db.CommandText = sql
        ' The latest business date of any voucher line gives the current year and period by the
        ' same rule: "20200315" gives 2020 and 3.
        FCurrDate = FormatValue(db.GetValue())
        If CheckEmpty(FCurrDate.Trim) = False _
            And FCurrDate <> "" Then
            FCurrYear = FormatValue(FCurrDate.Substring(0, 4), iDataFormat.Num)
            FCurrPeriod = FormatValue(FCurrDate.Substring(4, 2), iDataFormat.Num)
        Else
            ' SQLServer 表名中包含年度信息
            sql = " SELECT max( SUBSTRING(name,7,4))  FROM SysObjects Where XType='U' and name like 'ZWPZFL%'"
            ' Fallback when no date was found: characters 7 to 10 of the ZWPZFL table names hold a
            ' year, so ZWPZFL2019 yields "2019". The largest is taken, and the current position
            ' becomes period 1 of the next year, 2020. If none exists, False is returned with the
            ' start values already set.
            db.CommandText = sql
            tmp = FormatValue(db.GetValue())
            If CheckEmpty(tmp.Trim) Then
                Exit Function
            Else
                FCurrYear = FormatValue(tmp, iDataFormat.Num) + 1
                FCurrPeriod = 1
            End If
        End If


        result = True
        Return result
    End Function
    ''' <summary>
    ''' Qualifies a table with the owner schema. When Year differs from EndYear, it prefers a
    ''' year-suffixed copy: owner "dbo", table "ZWKMJE" and Year 2018 give "dbo.ZWKMJE2018" if that
    ''' table exists on ItemConn, else "dbo.ZWKMJE". When the two years are equal, the plain name is
    ''' used without any check.
    ''' </summary>
    Private Function fn_TBName(ByVal m_sOwner As String, ByVal sTableName As String) As String
        Dim result As String

        ' Trimming covers names passed with stray spaces, such as "LSWBZD " in TransferBalance.
        sTableName = Trim(sTableName)
        ' 分区解决
        If CurrentRowItem.Year <> CurrentRowItem.EndYear Then
            result = m_sOwner & "." & sTableName & Format(CurrentRowItem.Year, "0000")
            If SQLOperator.CheckTable(CurrentRowItem.ItemConn, result) = False Then
                result = m_sOwner & "." & sTableName
            End If
        Else
            result = m_sOwner & "." & sTableName
        End If

        Return result
    End Function

    Protected Overrides Function GetCompanyName() As String

        ' Always returns an empty string; the company name is already stored in CompanyName by
        ' GetAccounts.
        Return ""

    End Function

    '获取有效期间
    Protected Overrides Function GetYears() As List(Of Integer)
        ' Gives every year from the start year to the current year inclusive: 2018 to 2020 gives
        ' 2018, 2019 and 2020. A current year below the start year yields an empty list.
        Dim result As List(Of Integer) = Nothing
        Dim years As New List(Of Integer)
        Dim begyear, endyear As Integer

        begyear = CurrentRowItem.AcctInfo_UseYear
        endyear = CurrentRowItem.AcctInfo_CurrentYear

        For i As Integer = begyear To endyear
            years.Add(i)
        Next

        result = years

        Return result
    End Function

    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim result As List(Of Integer) = Nothing
        Dim Periods As New List(Of Integer)
        Dim freeViewTable As DataTable = Nothing

        Dim begper As Integer
        Dim endper As Integer

        ' Only the year equal to BegYear starts at the account's start month; for example, month 4
        ' gives periods 4 to 12. Every other year starts at 1, and the end is always 12 whatever
        ' the current period is.
        If CurrentRowItem.Year = CurrentRowItem.BegYear Then
            begper = CurrentRowItem.AcctInfo_UseMonth
        Else
            begper = 1
        End If

        endper = 12

        For i As Integer = begper To endper
            Periods.Add(i)
        Next

        result = Periods

        Return result

    End Function


    Protected Overrides Function TransferDefine() As Boolean

        ' Forwards the base GetDefineData result unchanged to TranData.
        Return CurrentTransfer.TranData(GetDefineData())

    End Function
    '期间定义
    Protected Overrides Function TransferPeriod() As Boolean
        Dim result As Boolean = False
        ' The period list comes from the base GetPeriodSQL with ePeriodType.Month and 0.
        result = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Month, 0))
        Return result
    End Function
    '核算维度列表
    Protected Overrides Function TransferProject() As Boolean

        ' Builds one UNION ALL query that tags each row with a type code: G for ZWZGZD, D for
        ' ZWWLDW, B for LSBMZD, and Z plus the category number for ZWHSXM. These codes match the
        ' types from TransferProjectType and the AcctProjTypeCode values from TransferAccount.
        ' Every row is flat, with no parent, level 'l' and IsDetail '0'.
        Dim sql As String = ""

        ' Column aliases are taken from the first branch. Later branches line up by position, so
        ' all four must keep the same column count and order.
        sql = "select 'G' " & AppendColName("ProjTypeCode")
        sql = sql & vbCrLf & ",g.ZWZGZD_ZGBH" & AppendColName("ProjCode")
        sql = sql & vbCrLf & ",g.ZWZGZD_ZGXM" & AppendColName("ProjName")
        sql = sql & vbCrLf & ",null" & AppendColName("ProjParentCode")
        sql = sql & vbCrLf & ",'l'" & AppendColName("ProjLevel")
        sql = sql & vbCrLf & ",'0'" & AppendColName("ProjIsDetail")
        sql = sql & vbCrLf & " from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWZGZD") & " g"

        sql = sql & vbCrLf & " union all "

        sql = sql & vbCrLf & "select 'D' " & AppendColName("ProjTypeCode")
        sql = sql & vbCrLf & ",d.ZWWLDW_DWBH" & AppendColName("ProjCode")
        sql = sql & vbCrLf & ",d.ZWWLDW_DWMC" & AppendColName("ProjName")
        sql = sql & vbCrLf & ",null" & AppendColName("ProjParentCode")
        sql = sql & vbCrLf & ",'l'" & AppendColName("ProjLevel")
        sql = sql & vbCrLf & ",'0'" & AppendColName("ProjIsDetail")
        sql = sql & vbCrLf & " from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWWLDW") & " d"

        sql = sql & vbCrLf & " union all "

        sql = sql & vbCrLf & "select 'B' " & AppendColName("ProjTypeCode")
        sql = sql & vbCrLf & ",b.LSBMZD_BMBH" & AppendColName("ProjCode")
        sql = sql & vbCrLf & ",b.LSBMZD_BMMC" & AppendColName("ProjName")
        sql = sql & vbCrLf & ",null" & AppendColName("ProjParentCode")
        sql = sql & vbCrLf & ",'l'" & AppendColName("ProjLevel")
        sql = sql & vbCrLf & ",'0'" & AppendColName("ProjIsDetail")
        sql = sql & vbCrLf & " from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "LSBMZD") & " b"

        sql = sql & vbCrLf & " union all"
        ' Example: an item in category "01" gets type code "Z01", the same code
        ' TransferProjectType produces for ZWXMLB category "01".
        sql = sql & vbCrLf & "select 'Z'+ z.ZWHSXM_LBBH" & AppendColName("ProjTypeCode")
        sql = sql & vbCrLf & ",z.ZWHSXM_XMBH" & AppendColName("ProjCode")
        sql = sql & vbCrLf & ",z.ZWHSXM_XMMC" & AppendColName("ProjName")
        sql = sql & vbCrLf & ",null" & AppendColName("ProjParentCode")
        sql = sql & vbCrLf & ",'l'" & AppendColName("ProjLevel")
        sql = sql & vbCrLf & ",'0'" & AppendColName("ProjIsDetail")
        sql = sql & vbCrLf & " from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWHSXM") & " z"


        Return CurrentTransfer.TranData(sql)

    End Function
    '辅助核算项目
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sql As String = ""

        ' The G, D and B types come from constant selects; the rest come from ZWXMLB rows with Z
        ' in front of the category number. Only this first select is aliased, and the union takes
        ' its column names from it.
        sql = "select 'G' " & AppendColName("ProjTypeCode")
        sql = sql & vbCrLf & ",'个人往来'  " & AppendColName("ProjTypeName")
        sql = sql & vbCrLf & " union ALL "
        sql = sql & vbCrLf & "select  'D' "
        sql = sql & vbCrLf & ",'单位往来'"
        sql = sql & vbCrLf & " union ALL "
        sql = sql & vbCrLf & "select  'B' "
        sql = sql & vbCrLf & ",'部门核算'"
        sql = sql & vbCrLf & " union ALL "
        sql = sql & vbCrLf & " SELECT 'Z'+ ZWXMLB_LBBH ,ZWXMLB_LBMC"

        sql = sql & vbCrLf & " FROM  " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWXMLB")

        Return CurrentTransfer.TranData(sql)

    End Function
    '普通科目
    Protected Overrides Function TransferAccount() As Boolean
        Dim sql As String = ""

        ' Sends one row per ZWKMZD account, ordered by code. AcctDC is '1' when YEFX is '1' and
        ' '-1' for any other value.
        sql = "SELECT a.ZWKMZD_KMBH" & AppendColName("AcctCode")
        sql = sql & vbCrLf & ",a.ZWKMZD_KMMC" & AppendColName("AcctName")
        ' ZWKMZD_SX is remapped: 1 stays 1, 2 stays 2, 3 becomes 6, 4 becomes 3, 5 becomes 4, 6
        ' becomes 5, and anything else becomes 0.
        sql = sql & vbCrLf & ",case when a.ZWKMZD_SX=1 then 1 " & _
            " when a.ZWKMZD_SX=2 then 2 when a.ZWKMZD_SX=3 then 6 " & _
            "when a.ZWKMZD_SX=4 then 3 when a.ZWKMZD_SX=5 then 4 " & _
            "when a.ZWKMZD_SX=6 then 5 else 0 end " & AppendColName("AcctCate")
        sql = sql & vbCrLf & ",case when a.ZWKMZD_YEFX = '1' then '1' else '-1' end" & AppendColName("AcctDC")
        ' AcctProjCount counts the set flags. Example: GRWL and BMHS both '1' give 2, with
        ' AcctProjTypeCode1 'G', AcctProjTypeCode3 'B' and the other two null. Each code keeps its
        ' fixed slot rather than being packed.
        sql = sql & vbCrLf & ",case when a.ZWKMZD_GRWL ='1' then 1 else 0 end " & _
            "+ case when a.ZWKMZD_DWWL ='1' then 1 else 0 end " & _
            "+ case when a.ZWKMZD_BMHS ='1' then 1  else 0 end " & _
            "+ case when a.ZWKMZD_ZXHS ='1' then 1 else 0 end " & AppendColName("AcctProjCount")
        sql = sql & vbCrLf & ",case when a.ZWKMZD_GRWL ='1' then 'G' else null end " & AppendColName("AcctProjTypeCode1")
        sql = sql & vbCrLf & ",case when a.ZWKMZD_DWWL ='1' then 'D' else null end " & AppendColName("AcctProjTypeCode2")
        sql = sql & vbCrLf & ",case when a.ZWKMZD_BMHS ='1' then 'B' else null end " & AppendColName("AcctProjTypeCode3")
        sql = sql & vbCrLf & ",case when a.ZWKMZD_ZXHS ='1' then 'Z' else null end " & AppendColName("AcctProjTypeCode4")
        ' The quantity and foreign-currency flags are 1 only for a non-empty unit or currency
        ' code. A NULL code compares as unknown and also gives 0.
        sql = sql & vbCrLf & ", case when a.ZWKMZD_XX01 <> '' then 1 else 0 end" & AppendColName("FX_SFSLHS")
        sql = sql & vbCrLf & ",a.ZWKMZD_XX01" & AppendColName("FX_SLHSUnit")
        sql = sql & vbCrLf & ", case when a.ZWKMZD_WBBH <> '' then 1 else 0 end" & AppendColName("FX_SFQMTH")
        sql = sql & vbCrLf & ",a.ZWKMZD_WBBH" & AppendColName("FX_WBBZ")
        sql = sql & vbCrLf & " FROM " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMZD") & " a"

        sql = sql & vbCrLf & " Order By a.ZWKMZD_KMBH"

        Return CurrentTransfer.TranData(sql)

    End Function
    '科目余额 
    Protected Overrides Function TransferBalance() As Boolean
        Dim sql As String = ""

        ' Sends opening balances for the first selected period in two UNION parts: account rows
        ' from ZWKMJE with NULL project codes, then project rows from ZWFZJE with up to six codes.
        ' Amounts are signed by the account's YEFX: '1' keeps the sign and anything else negates
        ' it, so 500 on a YEFX '2' account becomes -500.
        sql = "Select a.ZWKMJE_KMBH " & AppendColName("AcctCode")
        sql = sql & vbCrLf & ", NULL" & AppendColName("ProjCode1")
        sql = sql & vbCrLf & ", NULL" & AppendColName("ProjCode2")
        sql = sql & vbCrLf & ", NULL" & AppendColName("ProjCode3")
        sql = sql & vbCrLf & ", NULL" & AppendColName("ProjCode4")
        sql = sql & vbCrLf & ", NULL" & AppendColName("ProjCode5")
        sql = sql & vbCrLf & ", NULL" & AppendColName("ProjCode6")
        'LSWBZD_WBBH,LSWBZD_BM
        sql = sql & vbCrLf & ",w.LSWBZD_WBBH" & AppendColName("FX_CurNO")
        sql = sql & vbCrLf & ",w.LSWBZD_BM" & AppendColName("FX_CurName")


        ' From period 1, the year-opening balances (NCYE) are used and cumulative totals are zero.
        ' Otherwise, the previous period's closing balance (DQYE) and year-to-date debit and
        ' credit totals serve as the opening.
        If CurrentRowItem.BegPeriod = 1 Then

            sql = sql & vbCrLf & ",a.ZWKMJE_NCYE*(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end)" & AppendColName("BegBal")
            sql = sql & vbCrLf & ",s.ZWKMSL_NCYE" & AppendColName("BegQty")
            sql = sql & vbCrLf & ",c.ZWKMWB_WBNCYE" & AppendColName("FX_BAmount_s")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_JF")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_DF")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_JF_WB")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_DF_WB")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
        Else
            sql = sql & vbCrLf & ",a.ZWKMJE_DQYE*(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end)" & AppendColName("BegBal")
            sql = sql & vbCrLf & ",s.ZWKMSL_DQYE" & AppendColName("BegQty")
            sql = sql & vbCrLf & ",c.ZWKMWB_WBDQYE" & AppendColName("FX_BAmount_s")
            sql = sql & vbCrLf & ",a.ZWKMJE_JFLJ" & AppendColName("FX_LJ_JF")
            sql = sql & vbCrLf & ",a.ZWKMJE_DFLJ" & AppendColName("FX_LJ_DF")
            sql = sql & vbCrLf & ",c.ZWKMWB_WBJFLJ" & AppendColName("FX_LJ_JF_WB")
            sql = sql & vbCrLf & ",c.ZWKMWB_WBDFLJ" & AppendColName("FX_LJ_DF_WB")
            sql = sql & vbCrLf & ",s.ZWKMSL_JFLJ" & AppendColName("FX_LJ_JF_SL")
            sql = sql & vbCrLf & ",s.ZWKMSL_DFLJ" & AppendColName("FX_LJ_DF_SL")
        End If


        sql = sql & vbCrLf & " from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMJE") & " a"

        sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMZD") & " b"
        sql = sql & vbCrLf & "on a.ZWKMJE_KMBH =b.ZWKMZD_KMBH "

        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "LSWBZD ") & " w"
        sql = sql & vbCrLf & " on b.ZWKMZD_WBBH = w.LSWBZD_WBBH"

        sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMWB") & " c"
        sql = sql & vbCrLf & "on a.ZWKMJE_KMBH =c.ZWKMWB_KMBH and a.ZWKMJE_KJND=c.ZWKMWB_KJND and a.ZWKMJE_KJQJ=c.ZWKMWB_KJQJ "

        sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMSL") & " s"
        sql = sql & vbCrLf & "on a.ZWKMJE_KMBH =s.ZWKMSL_KMBH and a.ZWKMJE_KJND=s.ZWKMSL_KJND and a.ZWKMJE_KJQJ=s.ZWKMSL_KJQJ "

        ' ZWFZJE is joined here without any of its columns being selected, so an account row can
        ' repeat once per matching project-balance row. The plain UNION removes such identical
        ' rows.
        sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWFZJE") & " f"
        sql = sql & vbCrLf & "on a.ZWKMJE_KMBH =f.ZWFZJE_KMBH and a.ZWKMJE_KJND=f.ZWFZJE_KJND and a.ZWKMJE_KJQJ=f.ZWFZJE_KJQJ "


        ' Example: Year 2019 with BegPeriod 4 filters KJND '2019' and KJQJ '03', so March's
        ' closing balance becomes April's opening. BegPeriod 1 filters period '01'.
        If CurrentRowItem.BegPeriod = 1 Then
            sql = sql & vbCrLf & " where a.ZWKMJE_KJND ='" & Format(CurrentRowItem.Year, "0000") & "'  and a.ZWKMJE_KJQJ= '" & Format(CurrentRowItem.BegPeriod, "00") & "'"

        Else
            sql = sql & vbCrLf & " where a.ZWKMJE_KJND ='" & Format(CurrentRowItem.Year, "0000") & "' and a.ZWKMJE_KJQJ='" & Format(CurrentRowItem.BegPeriod - 1, "00") & "'"
        End If


        'UNION 去重
        sql = sql & vbCrLf & "UNION"
        ' Project rows carry empty currency fields and a zero foreign opening amount. In the
        ' later-period case, their foreign cumulative totals come from the account-level ZWKMWB
        ' row.
        sql = sql & vbCrLf & "Select f.ZWFZJE_KMBH " & AppendColName("AcctCode")
        sql = sql & vbCrLf & ", f.ZWFZJE_ZGBH" & AppendColName("ProjCode1")
        sql = sql & vbCrLf & ", f.ZWFZJE_DWBH" & AppendColName("ProjCode2")
        sql = sql & vbCrLf & ", f.ZWFZJE_BMBH" & AppendColName("ProjCode3")
        sql = sql & vbCrLf & ", f.ZWFZJE_XM01" & AppendColName("ProjCode4")
        sql = sql & vbCrLf & ", f.ZWFZJE_XM02" & AppendColName("ProjCode5")
        sql = sql & vbCrLf & ", f.ZWFZJE_XM03" & AppendColName("ProjCode6")
        sql = sql & vbCrLf & ",''" & AppendColName("FX_CurNO")
        sql = sql & vbCrLf & ",''" & AppendColName("FX_CurName")


        If CurrentRowItem.BegPeriod = 1 Then

            sql = sql & vbCrLf & ",f.ZWFZJE_NCYE*(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end)" & AppendColName("BegBal")
            ' Unlike the account part, the project quantity is also multiplied by the direction
            ' sign.
            sql = sql & vbCrLf & ",s.ZWFZSL_NCYE*(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end)" & AppendColName("BegQty")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_BAmount_s")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_JF")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_DF")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_JF_WB")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_DF_WB")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
        Else
            sql = sql & vbCrLf & ",f.ZWFZJE_DQYE*(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end)" & AppendColName("BegBal")
            sql = sql & vbCrLf & ",s.ZWFZSL_DQYE *(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end)" & AppendColName("BegQty")
            sql = sql & vbCrLf & ",0" & AppendColName("FX_BAmount_s")
            sql = sql & vbCrLf & ",f.ZWFZJE_JFLJ" & AppendColName("FX_LJ_JF")
            sql = sql & vbCrLf & ",f.ZWFZJE_DFLJ" & AppendColName("FX_LJ_DF")
            sql = sql & vbCrLf & ",c.ZWKMWB_WBJFLJ" & AppendColName("FX_LJ_JF_WB")
            sql = sql & vbCrLf & ",c.ZWKMWB_WBDFLJ" & AppendColName("FX_LJ_DF_WB")
            sql = sql & vbCrLf & ",s.ZWFZSL_JFLJ" & AppendColName("FX_LJ_JF_SL")
            sql = sql & vbCrLf & ",s.ZWFZSL_DFLJ" & AppendColName("FX_LJ_DF_SL")
        End If


        sql = sql & vbCrLf & " from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWFZJE") & " f"

        sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMZD") & " b"
        sql = sql & vbCrLf & "on f.ZWFZJE_KMBH =b.ZWKMZD_KMBH "

        sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMWB") & " c"
        sql = sql & vbCrLf & "on f.ZWFZJE_KMBH =c.ZWKMWB_KMBH and f.ZWFZJE_KJND=c.ZWKMWB_KJND and f.ZWFZJE_KJQJ=c.ZWKMWB_KJQJ "

        sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWFZSL") & " s"
        sql = sql & vbCrLf & "on f.ZWFZJE_KMBH =s.ZWFZSL_KMBH and f.ZWFZJE_KJND=s.ZWFZSL_KJND and f.ZWFZJE_KJQJ=s.ZWFZSL_KJQJ "
        ' Quantity rows must match all six project codes. ISNULL maps NULL to '' on both sides, so
        ' codes that are NULL on both rows still pair up.
        sql = sql & vbCrLf & " and isnull(f.ZWFZJE_ZGBH,'')=isnull(s.ZWFZSL_ZGBH,'') and isnull(f.ZWFZJE_DWBH,'')=isnull(s.ZWFZSL_DWBH,'') and isnull(f.ZWFZJE_BMBH,'')=isnull(s.ZWFZSL_BMBH,'')"
        sql = sql & vbCrLf & " and isnull(f.ZWFZJE_XM01,'')=isnull(s.ZWFZSL_XM01,'') and isnull(f.ZWFZJE_XM02,'')=isnull(s.ZWFZSL_XM02,'') and isnull(f.ZWFZJE_XM03,'')=isnull(s.ZWFZSL_XM03,'')"

        '期间
        If CurrentRowItem.BegPeriod = 1 Then
            sql = sql & vbCrLf & " where f.ZWFZJE_KJND ='" & Format(CurrentRowItem.Year, "0000") & "'  and f.ZWFZJE_KJQJ= '" & Format(CurrentRowItem.BegPeriod, "00") & "'"

        Else
            sql = sql & vbCrLf & " where f.ZWFZJE_KJND ='" & Format(CurrentRowItem.Year, "0000") & "' and f.ZWFZJE_KJQJ='" & Format(CurrentRowItem.BegPeriod - 1, "00") & "'"
        End If
        ' Order By 1 sorts the combined result by account code.
        sql = sql & vbCrLf & " Order By 1"

        Return CurrentTransfer.TranData(sql)

    End Function
    '科目余额 
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sql As String = ""

        '期间
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sql = "select a.ZWKMJE_KMBH" & AppendColName("Code")
            sql = sql & vbCrLf & ",a.ZWKMJE_KJQJ" & AppendColName("IntPeriod")
            ' The opening is rebuilt from the period-end balance and then signed by YEFX. Example:
            ' DQYE 1000, debits 300 and credits 100 give 1000 + 100 - 300 = 800. Quantity follows
            ' the same rule.
            sql = sql & vbCrLf & ",(a.ZWKMJE_DQYE + (a.ZWKMJE_DFFS-a.ZWKMJE_JFFS))*(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end) " & AppendColName("BegBal")
            sql = sql & vbCrLf & ",(s.ZWKMSL_DQYE - s.ZWKMSL_JFFS + s.ZWKMSL_DFFS)*(case  when b.ZWKMZD_YEFX = '1' then 1 else -1 end) " & AppendColName("BegQty")
            sql = sql & vbCrLf & ",a.ZWKMJE_JFFS" & AppendColName("DebitBal")
            sql = sql & vbCrLf & ",a.ZWKMJE_DFFS" & AppendColName("CreditBal")
            sql = sql & vbCrLf & ",s.ZWKMSL_JFFS" & AppendColName("DebitQty")
            sql = sql & vbCrLf & ",s.ZWKMSL_DFFS" & AppendColName("CreditQty")
            sql = sql & vbCrLf & " from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMJE") & " a"

            sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMZD") & " b"
            sql = sql & vbCrLf & "on a.ZWKMJE_KMBH =b.ZWKMZD_KMBH "

            sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMWB") & " c"
            sql = sql & vbCrLf & "on a.ZWKMJE_KMBH =c.ZWKMWB_KMBH and a.ZWKMJE_KJND=c.ZWKMWB_KJND and a.ZWKMJE_KJQJ=c.ZWKMWB_KJQJ "

            '数量账
            sql = sql & vbCrLf & " left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMSL") & " s"
            sql = sql & vbCrLf & "on a.ZWKMJE_KMBH =s.ZWKMSL_KMBH and a.ZWKMJE_KJND=s.ZWKMSL_KJND and a.ZWKMJE_KJQJ=s.ZWKMSL_KJQJ "

            ' The period is padded to two digits (4 becomes '04') to match the text form of KJQJ.
            sql = sql & vbCrLf & " where a.ZWKMJE_KJND ='" & Format(CurrentRowItem.Year, "0000") & "' and ZWKMJE_KJQJ='" & Format(i, "00") & "'"
            sql = sql & vbCrLf & " Order By a.ZWKMJE_KJQJ, a.ZWKMJE_KMBH"
            If Not CurrentTransfer.TranData(sql, Not (i = CurrentRowItem.BegPeriod)) Then
                Return False
            End If
        Next

        ' The method returns False as soon as a period fails to transfer, and True once every
        ' period has been sent.
        Return True

    End Function
    '凭证
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sql As String = ""

        ' Sends one row per ZWPZFL voucher line in the selected year and period range. Header data
        ' comes from ZWPZK, the type name from ZWPZLX, and project codes from ZWFZYS matched on
        ' line number FLNM. Currency, rate and unit come from the account and LSWBZD.
        sql = "SELECT null" & AppendColName("Flag")
        sql = sql & vbCrLf & ",k.ZWPZK_PZRQ" & AppendColName("MakeDate")
        sql = sql & vbCrLf & ",k.ZWPZK_KJQJ" & AppendColName("IntPeriod")
        sql = sql & vbCrLf & ",x.ZWPZLX_LXMC" & AppendColName("VchGroup")
        sql = sql & vbCrLf & ",k.ZWPZK_PZBH" & AppendColName("GroupNum")
        sql = sql & vbCrLf & ",k.ZWPZK_FJZS" & AppendColName("AttachmentCount")
        sql = sql & vbCrLf & ",p.ZWPZFL_KMBH" & AppendColName("AcctCode")

        sql = sql & vbCrLf & ",f.ZWFZYS_ZGBH " & AppendColName("ProjCode1")
        sql = sql & vbCrLf & ", f.ZWFZYS_DWBH " & AppendColName("ProjCode2")
        sql = sql & vbCrLf & ",f.ZWFZYS_BMBH " & AppendColName("ProjCode3")
        sql = sql & vbCrLf & ",f.ZWFZYS_XM01 " & AppendColName("ProjCode4")
        sql = sql & vbCrLf & ",f.ZWFZYS_XM02 " & AppendColName("ProjCode5")
        sql = sql & vbCrLf & ",f.ZWFZYS_XM03 " & AppendColName("ProjCode6")

        sql = sql & vbCrLf & ",p.ZWPZFL_ZY " & AppendColName("Summary")
        ' Each line's single amount is split by direction: JZFX '1' puts it in debit and anything
        ' else in credit. Example: 250 with JZFX '2' gives DebitBal 0 and CreditBal 250. Quantity
        ' is split the same way.
        sql = sql & vbCrLf & ",case when p.ZWPZFL_JZFX = '1' then p.ZWPZFL_JE else 0  end " & AppendColName("DebitBal")
        sql = sql & vbCrLf & ",case when p.ZWPZFL_JZFX = '1' then 0 else p.ZWPZFL_JE  end " & AppendColName("CreditBal")
        sql = sql & vbCrLf & ",case when p.ZWPZFL_JZFX = '1' then p.ZWPZFL_SL else 0  end " & AppendColName("DebitQty")
        sql = sql & vbCrLf & ",case when p.ZWPZFL_JZFX = '1' then 0 else p.ZWPZFL_SL  end " & AppendColName("CreditQty")

        sql = sql & vbCrLf & ",k.ZWPZK_ZDR" & AppendColName("MakeUser")

        '判断是否包含结转损益凭证
        sql = sql & vbCrLf & " ,case when p.ZWPZFL_PZNM in ( select distinct pp.ZWPZFL_PZNM from"
        ' FX_VchState is 1 for every line of any voucher that has a line on an account with
        ' ZWKMZD_SX = 6 whose summary contains either keyword. The subquery scans the whole ZWPZFL
        ' table, not only the selected periods.
        sql = sql & vbCrLf & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWPZFL") & " pp"
        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWPZK") & " kk"
        sql = sql & vbCrLf & " on pp.ZWPZFL_PZNM = kk.ZWPZK_PZNM"
        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMZD") & " dd"
        sql = sql & vbCrLf & " on pp.ZWPZFL_KMBH = dd.ZWKMZD_KMBH"
        sql = sql & vbCrLf & " where dd.ZWKMZD_SX = 6 and ( pp.ZWPZFL_ZY like '%损益%' or pp.ZWPZFL_ZY like '%结转%')) then 1 else 0 end " & AppendColName("FX_VchState")

        sql = sql & vbCrLf & ",d.ZWKMZD_WBBH" & AppendColName("FX_CurNO")
        sql = sql & vbCrLf & ",w.LSWBZD_BM" & AppendColName("FX_CurName")
        sql = sql & vbCrLf & ",p.ZWPZFL_HL" & AppendColName("FX_Rate")
        sql = sql & vbCrLf & ",p.ZWPZFL_DJ" & AppendColName("FX_Price")
        sql = sql & vbCrLf & ",d.ZWKMZD_XX01" & AppendColName("FX_UnitID")
        sql = sql & vbCrLf & ",p.ZWPZFL_WB" & AppendColName("FX_Amount_s")

        sql = sql & vbCrLf & " FROM " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWPZFL") & " p"

        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWPZK") & " k"
        sql = sql & vbCrLf & " on p.ZWPZFL_PZNM = k.ZWPZK_PZNM"

        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWFZYS") & " f"
        sql = sql & vbCrLf & " on p.ZWPZFL_FLNM = f.ZWFZYS_FLNM"

        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWPZLX") & " x"
        sql = sql & vbCrLf & " on k.ZWPZK_LXBH = x.ZWPZLX_LXBH"

        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "ZWKMZD") & " d"
        sql = sql & vbCrLf & " on p.ZWPZFL_KMBH = d.ZWKMZD_KMBH"

        sql = sql & vbCrLf & " Left join " & fn_TBName(CurrentRowItem.ExpPara("owner"), "LSWBZD") & " w"
        sql = sql & vbCrLf & " on d.ZWKMZD_WBBH = w.LSWBZD_WBBH"

        '0 过滤作废凭证
        sql = sql & vbCrLf & "where k.ZWPZK_ZFF = 0 and "
        ' Periods are compared as zero-padded two-digit strings, which keeps the BETWEEN order
        ' right. These conditions on ZWPZK also drop any line without a matching header, despite
        ' the left join.
        sql = sql & vbCrLf & "k.ZWPZK_KJQJ Between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
        sql = sql & vbCrLf & "and k.ZWPZK_KJND= '" & Format(CurrentRowItem.Year, "0000") & "'"

        ' The sort keeps lines grouped by period, then voucher type name, then voucher number.
        sql = sql & vbCrLf & " order by k.ZWPZK_KJQJ,x.ZWPZLX_LXMC,k.ZWPZK_PZBH"

        Return CurrentTransfer.TranData(sql)

    End Function

    ''' <summary>
    ''' This method and the other inventory, wage and asset-card transfers below pass an empty SQL
    ''' string to TranData, so their outcome rests on how CurrentTransfer treats an empty statement.
    ''' </summary>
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

    '库存项目余额
    Protected Overrides Function TransferICBal() As Boolean

        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)

    End Function

    '库存明细账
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

    ''' <summary>
    ''' Like the inventory transfers, this sends an empty statement.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean

        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)
    End Function

    '固定资产
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sql As String = ""

        ' Sends category rows from GDZCLB with an empty parent. Level and detail flag are copied
        ' as stored in GDZCLB_JS and GDZCLB_MX.
        sql = "select GDZCLB_LBBH " & AppendColName("FACode")
        sql = sql & vbCrLf & ",GDZCLB_LBMC" & AppendColName("FAName")
        sql = sql & vbCrLf & ",''" & AppendColName("FAParent")
        sql = sql & vbCrLf & ",GDZCLB_JS" & AppendColName("FALevel")
        sql = sql & vbCrLf & ",GDZCLB_MX" & AppendColName("FAIsDetail")
        sql = sql & vbCrLf & "from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "GDZCLB")

        Return CurrentTransfer.TranData(sql)

    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        ' The card transfer also sends an empty statement.
        Dim sql As String = ""

        Return CurrentTransfer.TranData(sql)

    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sql As String = ""

        ' Sends every GDZCMX row, with the card number taken from ZCNM, the opening original
        ' value, the monthly rate and the depreciation amount. Rows are ordered by period and then
        ' by card. No year or period filter is applied beyond the year-suffixed table fn_TBName
        ' may choose.
        sql = "select a.GDZCMX_KJQJ" & AppendColName("FAPeriod")
        sql = sql & vbCrLf & ",''" & AppendColName("FADate")
        sql = sql & vbCrLf & ",a.GDZCMX_ZCNM" & AppendColName("FACardNo")
        sql = sql & vbCrLf & ",a.GDZCMX_QCYZ" & AppendColName("FABegOrgValue")
        sql = sql & vbCrLf & ",a.GDZCMX_YZJL" & AppendColName("FACurRate")
        sql = sql & vbCrLf & ",a.GDZCMX_YZJE" & AppendColName("FACurDepr")
        sql = sql & vbCrLf & ",''" & AppendColName("FAGroup")
        sql = sql & vbCrLf & ",''" & AppendColName("FAGroupNum")
        sql = sql & vbCrLf & "from " & fn_TBName(CurrentRowItem.ExpPara("owner"), "GDZCMX") & " a"
        sql = sql & vbCrLf & "order by a.GDZCMX_KJQJ , a.GDZCMX_ZCNM"

        Return CurrentTransfer.TranData(sql)
    End Function

End Class
