' Reads one accounting package's SQL Server databases and turns their contents into queries for
' the shared transfer pipeline of Std.LibFinCollect. InstallResults and SearchRegedit look through
' the local-machine registry for installed versions. GetAccounts finds the account-set databases
' through the master database and builds one FinRowItem per reachable set, each with its own
' connection and with start and current year and month from OnGetKingDeeOption. The remaining
' methods read everything through CurrentRowItem: GetYears and GetPeriods bound the range, and
' each Transfer* override builds a SELECT whose columns are aliased by AppendColName and hands it
' to CurrentTransfer.TranData. TransferDefine stores the kjzd option that TransferAccount branches
' on, and GetVersion picks between two schema variants for the inventory queries.
Imports Core
Imports Core.Common
Imports Core.Collect
Imports Core.Enums
Imports Core.SQLOperator

Imports Std
Imports Std.StdEnum


''' <summary>
''' Adapter for one source package. Most overrides either answer a discovery question (versions,
''' account sets, years, periods) or return the success flag of a single TranData call.
''' </summary>
Public Class SD3000StdSQL813
    Inherits Std.LibFinCollect


#Region "获取所有账目数据"

    ''' <summary>
    ''' Fixes the database type and fills CheckService's checker lists for the general ledger,
    ''' inventory, fixed-asset and wage areas.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' The queries below use SQL Server syntax (top 1, isnull, convert with style 23, dbo.
        ' prefixes), which matches this setting.
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MsSql

        With CurrentMainConfig.CheckService
            ' Codes 104, 105, 106 and 110 are added more than once, each time with a different
            ' table name; every pair is its own list entry. The table names are the ones the GL
            ' queries below read (subject, currency, balance, credence, creditem, credtype).
            .GLChecker.Add(New Checker(104, "subject"))
            .GLChecker.Add(New Checker(104, "currency"))
            .GLChecker.Add(New Checker(105, "subject"))
            .GLChecker.Add(New Checker(105, "balance"))
            .GLChecker.Add(New Checker(110, "subject"))
            .GLChecker.Add(New Checker(110, "balance"))
            ' These entries carry a code only, with no table name.
            .GLChecker.Add(New Checker(101))
            .GLChecker.Add(New Checker(108))
            .GLChecker.Add(New Checker(109))
            .GLChecker.Add(New Checker(106, "subject"))
            .GLChecker.Add(New Checker(106, "credence"))
            .GLChecker.Add(New Checker(106, "creditem"))
            .GLChecker.Add(New Checker(106, "currency"))
            .GLChecker.Add(New Checker(106, "credtype"))

            ' Inventory checkers. The table-name arguments goodstype, goods and STORE are the
            ' tables read by TransferICCate, TransferICItem and TransferICStock.
            .ICChecker.Add(New Checker(206))
            .ICChecker.Add(New Checker(204))
            .ICChecker.Add(New Checker(209))
            .ICChecker.Add(New Checker(201, "goodstype"))
            .ICChecker.Add(New Checker(203, "goods"))
            .ICChecker.Add(New Checker(207))
            .ICChecker.Add(New Checker(210))
            .ICChecker.Add(New Checker(205, "STORE"))
            .ICChecker.Add(New Checker(202))

            ' Fixed-asset and wage checkers take codes only. The matching Transfer methods in this
            ' class build no query.
            .FAChecker.Add(New Checker(404))
            .FAChecker.Add(New Checker(401))
            .FAChecker.Add(New Checker(406))

            .WageChecker.Add(New Checker(301))
        End With

    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    '显示安装版本
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        ' results stays Nothing only until it is set from ParaList at the end, so callers always
        ' receive a list, possibly an empty one.
        Dim results As List(Of Std.SearchParameter) = Nothing

        Dim ParaList As New List(Of Std.SearchParameter)
        Dim ModuleName As String = ""
        Dim ModuleVersion As String = ""
        Dim TruelyVersion As String = ""

        ' Each subkey name under the vendor key in HKLM SOFTWARE is a candidate installation. Only
        ' names containing the fixed product string are kept.
        Dim regs() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData")
        If regs.Length > 0 Then
            For reggindex As Integer = 0 To regs.Length - 1
                If regs(reggindex).ToString.Contains("速达3000XP") = False Then Continue For
                ' Contains is case-sensitive. A name with an upper-case V is taken to carry its
                ' version already and is added as it is. Otherwise the first subkey name beneath
                ' it is appended as the version: key "X" with subkey "8.13" gives "X V8.13". A key
                ' with no subkeys is added bare.
                If regs(reggindex).Contains("V") = True Then
                    ParaList.Add(New Std.SearchParameter(regs(reggindex)))
                Else
                    Dim subregs() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\SuperData\" & regs(reggindex))

                    If subregs.Length > 0 Then
                        ParaList.Add(New Std.SearchParameter(regs(reggindex) & " V" & subregs(0)))
                    Else
                        ParaList.Add(New Std.SearchParameter(regs(reggindex)))
                    End If
                End If
            Next
        End If

        ' This is a fallback that runs only when the vendor key yielded nothing. It scans the
        ' native Uninstall entries first and the Wow6432Node ones only if the first scan matched
        ' nothing, so a 32-bit installation on 64-bit Windows is still found.
        If ParaList.Count = 0 Then
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*速达3000XP*", ModuleName, TruelyVersion)
            If ModuleName <> "" Then
                ' IIf evaluates both branches, which costs nothing here because both are plain
                ' concatenations. Without a version only the display name is added.
                ParaList.Add(New Std.SearchParameter(IIf(TruelyVersion = "", ModuleName, ModuleName & " V" & TruelyVersion)))
            Else
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*速达3000XP*", ModuleName, TruelyVersion)
                If ModuleName <> "" Then
                    ParaList.Add(New Std.SearchParameter(IIf(TruelyVersion = "", ModuleName, ModuleName & " V" & TruelyVersion)))
                End If
            End If
        End If

        results = ParaList

        Return results
    End Function

    ''' <summary>
    ''' Walks the subkeys of HKLM\strzcb and stops at the first entry whose DisplayName matches the
    ''' Like pattern (binary compare, so case-sensitive) and whose DisplayVersion is not empty. It
    ''' returns that name with the version text removed, and the version without a leading V. For
    ''' example, DisplayName "Pkg V8.13" with DisplayVersion "V8.13" gives "Pkg" and "8.13". A match
    ''' with an empty version is still written to the ByRef outputs, but the scan goes on, so a
    ''' later match overwrites it. With no match the outputs keep the caller's values.
    ''' </summary>
    Private Shared Sub SearchRegedit(ByVal strzcb As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim CurrSoftKey As Microsoft.Win32.RegistryKey = Nothing
        ' A base key that does not exist, such as Wow6432Node on a 32-bit system, returns before
        ' the Try and leaves the outputs untouched.
        Dim baseRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strzcb)
        Dim SubKeyName As String
        Dim CurrSoftName As String
        Dim i As Integer
        Dim arrSubKey() As String

        If baseRegKey Is Nothing Then
            Return
        End If
        Try
            arrSubKey = baseRegKey.GetSubKeyNames()
            For i = 0 To arrSubKey.Length - 1
                SubKeyName = arrSubKey(i)
                ' Only one subkey handle is open at a time. The previous handle is closed before
                ' the next one is opened, and the Finally block closes the last one.
                If CurrSoftKey IsNot Nothing Then CurrSoftKey.Close()
                CurrSoftKey = baseRegKey.OpenSubKey(SubKeyName)
                If CurrSoftKey Is Nothing Then Continue For
                CurrSoftName = ""
                CurrSoftName = CurrSoftKey.GetValue("DisplayName")

                ' LikeName is a Like pattern such as "*text*". Entries whose DisplayName does not
                ' match it are skipped without touching the outputs.
                If LikeOperator.LikeString(CurrSoftName, LikeName, CompareMethod.Binary) = False Then Continue For
                DisplayName = CurrSoftName
                ' Convert.ToString returns an empty string for a missing value, so Trim never
                ' receives Nothing.
                DisplayVersion = Convert.ToString(CurrSoftKey.GetValue("DisplayVersion")).Trim
                If DisplayVersion <> "" Then
                    ' The version is removed from the name so the caller can re-append it exactly
                    ' once as " V" & version.
                    If DisplayName.Contains(DisplayVersion) = True Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    End If
                    ' A leading V or v is dropped so the caller's " V" prefix is not doubled. For
                    ' example, "V8.13" becomes "8.13".
                    If DisplayVersion.ToUpper.StartsWith("V") = True Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If
                    ' Exit For ends the scan only for a match that carries a version.
                    Exit For
                End If
            Next
        Catch
        Finally
            ' Closes whatever handles are still open, including after an exception that the empty
            ' Catch swallowed.
            If CurrSoftKey IsNot Nothing Then CurrSoftKey.Close()
            If Not baseRegKey Is Nothing Then
                baseRegKey.Close()
            End If

        End Try
    End Sub

    '获取要处理的文件，注意文件可以重复，可以不同项指明公司相同文件。
    '以账类为单位才能获取准确参数。
    '要处理需实现多个账套
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        ' Returns Nothing, not an empty list, when no candidate database is found. It returns an
        ' empty list when candidates exist but none passes the existence and accinfo checks.
        Dim resultlists As List(Of Std.FinRowItem) = Nothing

        Dim DataBaseTable As System.Data.DataTable
        Dim i As Integer

        Dim ParaList As New List(Of Std.FinRowItem)

        '实现方法一，复制账类作为单位。如果文件存在时，
        '账类作为账目，则要约定好账目名称、以便日后更新时能找到账目。
        '账类=文件，则账目=文件，这种情况下读取账目亦很方便。
        '不足是必须要求账类一致，也就是日后还是要用户手工操作。

        '实现方法二，账类=用数据库ACCINFO中的公司选择，以公司为标准更新数据
        '当前账目名称复制文件名

        Dim strSQL As String = ""
        Dim dbase As Core.DataProvider

        '取库，如果Dbo_ACCINFO存在且CorpName唯一，则每一个单位在所在库添加唯一账类
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SQL, "master")

        ' By this point MainConn has been repointed to master, and CurrentMainConfig keeps that
        ' provider after the method returns. In Load mode the account sets come from the ACCSET
        ' table of a fixed catalogue database located through sysdatabases. Otherwise GetDataBases
        ' lists the databases that hold ACCINFO, and those names are filtered by prefix.
        If AccountLoadCate = LoadCate.Load Then
            strSQL = "select name "
            strSQL += vbCrLf & " from sysdatabases"
            ' upper() makes the name comparison case-insensitive whatever the server collation is.
            strSQL += vbCrLf & " where  upper(name) = 'SD301N_SDACCSET' "
            strSQL += vbCrLf & " order by name"

            CurrentMainConfig.MainConn.CommandText = strSQL
            DataBaseTable = CurrentMainConfig.MainConn.GetDataTable


            ' Without the catalogue database there is nothing to enumerate, so the method stops
            ' here.
            If CheckEmpty(DataBaseTable) = True Then Return Nothing

            strSQL = ""
            ' Builds one SELECT per found database, joined with Union All. By position, column 0
            ' is a running number formatted 000 ("001" for the first), column 1 is ACCSETNAME,
            ' column 2 is CORPNAME, and column 3 is the database name cut before "SDAccset". The
            ' loop further down reads these columns by index, so their order must not change.
            For i = 0 To DataBaseTable.Rows.Count - 1
                If i <> 0 Then strSQL += vbCrLf + vbCrLf & " Union All " & vbCrLf

                strSQL += vbCrLf & " select "
                strSQL += vbCrLf & Format(i + 1, "000")
                strSQL += vbCrLf & ", ACCSETNAME "
                strSQL += vbCrLf & ", CORPNAME"
                ' Split is case-sensitive here. A name such as "SD301N_SDAccset" yields "SD301N_",
                ' while a name without that exact casing comes back whole.
                strSQL += vbCrLf & ",'" & Split(FormatValue(DataBaseTable.Rows(i)(0)).ToString(), "SDAccset")(0) & "'"
                strSQL += vbCrLf & " from " & FormatValue(DataBaseTable.Rows(i)(0)) & ".dbo.ACCSET "
            Next
            ' order by 1 sorts by the running number, which becomes each item's Code.
            strSQL += vbCrLf & " order by 1"
            CurrentMainConfig.MainConn.CommandText = strSQL

            ' The result replaces the catalogue list, so from here on each row describes one
            ' account set.
            DataBaseTable = CurrentMainConfig.MainConn.GetDataTable
        Else
            DataBaseTable = GetDataBases(CurrentMainConfig.MainConn, "ACCINFO")

            If CheckEmpty(DataBaseTable) = False Then
                ' Keeps only the rows whose COL1 starts with SD301N_. If nothing matches, the
                ' table is empty and the check below returns Nothing.
                DataBaseTable = New System.Data.DataView(DataBaseTable, "COL1 like 'SD301N_%' ", "", DataViewRowState.CurrentRows).ToTable
            End If
            '再局部筛选符合条件的账类
        End If

        ' Both branches meet here. The loop below reads columns 0 to 3 by position from whichever
        ' table was produced.
        If CheckEmpty(DataBaseTable) = True Then Return Nothing


        '构成一个不重复的账目，需要账类号code,账类库name，账类名称，公司唯一标识
        '以公司名称作为账目名称，现不支持不同账类下有相同公司的情形
        Dim DBName As String

        ' Each row yields at most one account item. Rows whose database is not on the server, or
        ' whose accinfo is empty, are skipped without any report.
        For i = 0 To DataBaseTable.Rows.Count - 1
            DBName = DataBaseTable.Rows(i)(1).ToString()

            ' The prefix from column 3 is prepended only when the name lacks it. Prefix "SD301N_"
            ' with ACCSETNAME "0001" gives "SD301N_0001", while "SD301N_0001" stays as it is.
            If DBName.Contains(DataBaseTable.Rows(i)(3)) = False Then
                DBName = DataBaseTable.Rows(i)(3) + DBName
            End If

            ' The existence check uses a separate provider on master and leaves MainConn
            ' unchanged. Only when the check passes is a provider for the account database itself
            ' created.
            If CheckDataBase(ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SQL, "master"), DBName) = True Then
                dbase = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SQL, DBName)
            Else
                Continue For
            End If

            Dim rowitem As Std.FinRowItem
            rowitem = New Std.FinRowItem
            ' Code is the running number, and both Name and CompanyName are the company name, so
            ' two sets belonging to one company share a display name.
            rowitem.Code = DataBaseTable.Rows(i)(0)
            rowitem.Name = DataBaseTable.Rows(i)(2)
            rowitem.CompanyName = DataBaseTable.Rows(i)(2)
            ' DBName and kjzd are read back later by key. kjzd starts empty, and TransferDefine
            ' overwrites it with the accoptions value that TransferAccount branches on.
            rowitem.ExpPara.Add("DBName", DBName)
            rowitem.ExpPara.Add("kjzd", "") '默认成科目编码
            ' ItemConn is the connection that every Transfer* method, GetYears, GetPeriods and
            ' GetVersion use through CurrentRowItem.
            rowitem.ItemConn = dbase

            ' The four AcctInfo values are passed ByRef and written back to the item on return. An
            ' empty accinfo table drops this account set.
            If OnGetKingDeeOption(rowitem, dbase, rowitem.AcctInfo_UseYear, rowitem.AcctInfo_UseMonth, rowitem.AcctInfo_CurrentYear, rowitem.AcctInfo_CurrentMonth) = False Then
                Continue For
            End If
            '对账目操作

            ParaList.Add(rowitem)
        Next

        resultlists = ParaList

        Return resultlists

    End Function

    '获取速达3000XP通用数据
    Private Function OnGetKingDeeOption(ByRef r As Std.FinRowItem, ByVal db As Core.DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer) As Boolean

        ' All four outputs are zeroed before the query, so a failed lookup leaves 0 in each rather
        ' than earlier values.
        FStartYear = 0
        FStartPeriod = 0

        FCurrYear = 0
        FCurrPeriod = 0

        Dim result As Boolean = False

        ' Only the first row of accinfo is used. startdate supplies the start year and month, and
        ' curryear and currmon supply the current ones; for example, a start date in month 4 gives
        ' FStartPeriod 4.
        db.CommandText = "Select curryear,currmon,startdate from accinfo"
        Dim dt As System.Data.DataTable = db.GetDataTable

        ' With no row the outputs stay 0 and the method returns False, which makes GetAccounts
        ' skip the set.
        If CheckEmpty(dt) = True Then Return result

        FStartYear = FormatValue(Year(dt.Rows(0)("startdate")), iDataFormat.Int)
        FStartPeriod = FormatValue(Month(dt.Rows(0)("startdate")), iDataFormat.Int)

        FCurrYear = FormatValue(dt.Rows(0)("curryear"), iDataFormat.Int)
        FCurrPeriod = FormatValue(dt.Rows(0)("currmon"), iDataFormat.Int)

        result = True

        Return result

    End Function

    Protected Overrides Function GetCompanyName() As String
        Dim result As String = ""
        Return result
    End Function

    ''' <summary>
    ''' Lists every year from the year of ACCINFO's first startdate up to its curryear; EndYear
    ''' holds the start-date year and StartYear the current year. A start year Y with curryear Y+2
    ''' gives Y, Y+1 and Y+2. Returns Nothing when ACCINFO is empty or the start year is not
    ''' positive, and an empty list when curryear lies before the start year.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim result As List(Of Integer) = Nothing

        Dim resultlists As New List(Of Integer)

        Dim StartYear As Integer
        Dim EndYear As Integer
        Dim i As Integer

        ' distinct together with order by 1 makes row 0 the earliest startdate when ACCINFO has
        ' several rows. Version is selected but not read here.
        Dim strSQL As String = "select distinct startdate,curryear,Version "
        strSQL += vbCrLf & " from ACCINFO order by 1"

        CurrentRowItem.ItemConn.CommandText = strSQL
        Dim DataBaseTable As System.Data.DataTable = CurrentRowItem.ItemConn.GetDataTable


        If CheckEmpty(DataBaseTable) = True Then Return result

        ' startdate goes through FormatValue as a date and then CDate before its year is taken.
        EndYear = Year(CDate(FormatValue(DataBaseTable.Rows(0)(0), iDataFormat.Date)))
        StartYear = FormatValue(DataBaseTable.Rows(0)(1), iDataFormat.Int)

        If EndYear <= 0 Then Return result
        ' The loop counts upward, so it runs zero times when the start-date year exceeds curryear.
        For i = EndYear To StartYear
            resultlists.Add(i)
        Next

        result = resultlists

        Return result

    End Function

    ''' <summary>
    ''' Lists the months offered for CurrentRowItem.Year. It returns Nothing when that year lies
    ''' outside the range from the start-date year to curryear. In the start year it lists months
    ''' from AcctInfo_UseMonth to 12, and in any later year it lists 1 to 12. With a start month of
    ''' 4, the start year gives 4 to 12 (nine periods) and the next year gives 1 to 12, including
    ''' the current year.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim result As List(Of Integer) = Nothing

        Dim resultlists As New List(Of Integer)
        Dim StartPeriod As Integer
        Dim EndPeriod As Integer
        Dim i As Integer
        Dim itemrow As Object
        Dim ti As New ArrayList

        Dim curYear As Integer

        ' CurrentRowItem.Year must be set before this call, because it decides the branch below.
        curYear = CurrentRowItem.Year

        Dim strSQL As String = "select distinct startdate,curryear,Version "
        strSQL += vbCrLf & " from ACCINFO order by 1"

        CurrentRowItem.ItemConn.CommandText = strSQL
        ' itemrow is declared Object, so Rows and Item are late-bound calls resolved at run time.
        itemrow = CurrentRowItem.ItemConn.GetDataTable

        If CheckEmpty(itemrow) = True Then Return result

        ' StartPeriod receives the year of the start date, not a month. It is compared with
        ' curYear below.
        StartPeriod = FormatValue(Year(itemrow.Rows(0).Item(0)), iDataFormat.Int)

        '未写结束日期，在版本1.15.12中，只显示起始期间到当前期间，或者到结束日期的期间
        EndPeriod = FormatValue(itemrow.Rows(0).Item(1), iDataFormat.Int)

        If curYear < StartPeriod OrElse curYear > EndPeriod Then Return result
        If StartPeriod = curYear Then
            ' AcctInfo_UseMonth was filled from the start date's month by OnGetKingDeeOption when
            ' GetAccounts built the item.
            For i = CurrentRowItem.AcctInfo_UseMonth To 12
                resultlists.Add(i)
            Next i

        Else '如果起始期间不是第一期间，则添加第一期间的
            For i = 1 To 12
                resultlists.Add(i)
            Next i
        End If

        result = resultlists

        Return result
    End Function

    ''' <summary>
    ''' Reads the CROPID option first and then transfers the query from GetDefineData.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Dim strSQL As String = "SELECT optionvalue FROM accoptions  where optionname='CROPID'"
        CurrentRowItem.ItemConn.CommandText = strSQL

        ' Replaces the empty kjzd placeholder from GetAccounts. TransferAccount's category branch
        ' reads this value.
        CurrentRowItem.ExpPara.Item("kjzd") = FormatValue(CurrentRowItem.ItemConn.GetValue())

        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim result As Boolean = False

        ' The period query comes unchanged from the base class's GetPeriodSQL.
        result = CurrentTransfer.TranData(GetPeriodSQL)

        Return result
    End Function
    ''' <summary>
    ''' No project data is read from this source. TranData receives an empty statement and its
    ''' result is returned as it is; the same holds for TransferProjectType.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function


    ''' <summary>
    ''' Builds one row per subject with code, name, category, direction and currency. The code
    ''' column is subcode when the subject table has that column and subid otherwise.
    ''' TransferBalance, TransferBalanceFull and TransferVoucher make the same choice, so the codes
    ''' line up across all four transfers.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim strSQL As String = ""

        strSQL = " SELECT  " & _
        IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & _
        AppendColName("AcctCode")

        strSQL += vbCrLf & " ,a.name" & AppendColName("AcctName")

        ' The category depends on kjzd. For 0 or 1 it is the first character of the code. For 2
        ' the first digit is remapped: 1 to 1, 2 to 2, 3 to 6, 4 to 3, 5 to 4, 6 to 5, anything
        ' else to 0. Any other kjzd value gives 0. For example, code 4101 gives 4 under kjzd 0 and
        ' 3 under kjzd 2.
        Select Case CurrentRowItem.ExpPara.Item("kjzd")
            Case Is = 0
                strSQL += vbCrLf & ",left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) "
            Case Is = 1
                strSQL += vbCrLf & ",left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1) "
            Case Is = 2
                strSQL += vbCrLf & ",case when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=1 then 1 "
                strSQL += vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=2 then 2 "
                strSQL += vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=3 then 6 "
                strSQL += vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=4 then 3 "
                strSQL += vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=5 then 4 "
                strSQL += vbCrLf & " when left(" & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "a.subcode", "a.subid") & ",1)=6 then 5 "
                strSQL += vbCrLf & "else 0 end"
            Case Else
                strSQL += vbCrLf & ",0 "
        End Select

        ' The AcctCate alias closes whichever category expression the Select Case produced.
        strSQL += AppendColName("AcctCate")

        ' Direction is 1 when dcflag is 'T' and -1 otherwise, including NULL. The same sign
        ' multiplies the balances in TransferBalance and TransferBalanceFull.
        strSQL += vbCrLf & ",case when a.dcflag = 'T' then 1 else -1 end" & AppendColName("AcctDC")

        strSQL += vbCrLf & ",0 " & AppendColName("AcctProjCount")

        ' When hswbflag is 2, the subject's own currency is ignored and both name and rate come
        ' from the first currency row whose moneyid is neither 0 nor 99. With no ORDER BY, the
        ' server decides which row that is.
        strSQL += vbCrLf & " ,case when a.hswbflag<>2 then c.name else (select top 1 name from currency where moneyid<>0 and moneyid<>99) end" & AppendColName("FX_WBBZ")
        strSQL += vbCrLf & " ,case when a.hswbflag<>2 then c.rate else (select top 1 rate from currency where moneyid<>0 and moneyid<>99) end"

        ' Quantity accounting and period-end flags are sent as constants because this source query
        ' reads no such columns.
        strSQL += vbCrLf & " ,0" & AppendColName("FX_SFSLHS")
        strSQL += vbCrLf & " ,''" & AppendColName("FX_SLHSUnit")
        strSQL += vbCrLf & " ,0" & AppendColName("FX_SFQMTH")


        strSQL += vbCrLf & " FROM subject a"
        ' The left join keeps subjects that have no currency row. Their currency name and rate
        ' come out NULL unless hswbflag is 2.
        strSQL += vbCrLf & " left join currency c on a.moneyid=c.moneyid "
        strSQL += vbCrLf & " Order By 1 "

        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Opening balances for month BegPeriod of CurrentRowItem.Year, leaving out rows with moneyid
    ''' 99. The two branches differ only in whether the code column is subid or subcode and in the
    ''' join order.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim strSQL As String = ""

        If CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = False Then
            strSQL = "SELECT b.subid" & AppendColName("AcctCode")
            ' The balance is signed by direction. bdebit 500 and bcredit 200 give 300 for a 'T'
            ' subject and -300 otherwise, and ISNULL turns a missing side into 0.
            strSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            strSQL += vbCrLf & ",0" & AppendColName("BegQty")
            strSQL += vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            strSQL += vbCrLf & ",c.name" & AppendColName("FX_CurName")


            strSQL += vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")

            ' The accumulated columns subtract the row's period amount from its y-column: ydebit
            ' 1000 and debit 300 give 700. The _WB pair does the same on the raw columns.
            strSQL += vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            strSQL += vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")
            strSQL += vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            strSQL += vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")

            strSQL += vbCrLf & " FROM  subject s  inner join balance b on b.subid = s.subid "
            strSQL += vbCrLf & " left  join currency c on b.moneyid=c.moneyid"
            strSQL += vbCrLf & " where b.moneyid<>99 "
            ' yearmon is compared as text. Year 2023 and BegPeriod 3 give '202303', and the
            ' padding from Format makes single-digit months match.
            strSQL += vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            strSQL += vbCrLf & " ORDER BY 1,2"

        Else
            ' Same columns as the subid branch, but the code comes from s.subcode so it matches
            ' TransferAccount.
            strSQL = "SELECT s.subcode" & AppendColName("AcctCode")
            strSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("BegBal")
            strSQL += vbCrLf & ",0" & AppendColName("BegQty")
            strSQL += vbCrLf & ",b.moneyid" & AppendColName("FX_CurNO")
            strSQL += vbCrLf & ",c.name" & AppendColName("FX_CurName")

            strSQL += vbCrLf & ",(ISNULL(b.brawdebit,0) - ISNULL(b.brawcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end)" & AppendColName("FX_BAmount_s")

            strSQL += vbCrLf & ",ISNULL(b.ydebit,0) - ISNULL(b.debit,0) " & AppendColName("FX_LJ_JF")
            strSQL += vbCrLf & ",ISNULL(b.ycredit,0)- ISNULL(b.credit,0) " & AppendColName("FX_LJ_DF")
            strSQL += vbCrLf & ",ISNULL(b.yrawdebit,0) - ISNULL(b.rawdebit,0) " & AppendColName("FX_LJ_JF_WB")
            strSQL += vbCrLf & ",ISNULL(b.yrawcredit,0)- ISNULL(b.rawcredit,0) " & AppendColName("FX_LJ_DF_WB")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            strSQL += vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")


            strSQL += vbCrLf & " FROM balance b   inner join subject s  on b.subid = s.subid "
            strSQL += vbCrLf & " left join currency c on b.moneyid=c.moneyid"

            strSQL += vbCrLf & " where b.moneyid<>99 "

            strSQL += vbCrLf & " and  b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "'"
            strSQL += vbCrLf & " ORDER BY 1,2"
        End If
        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Sends one batch per month from BegPeriod to EndPeriod. Each row holds the month number as a
    ''' literal, the signed opening balance, and the period debit and credit. Unlike
    ''' TransferBalance, it keeps only rows with moneyid 99.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSQL As String = ""
        Dim imonth As Integer
        For imonth = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            strSQL = "SELECT s." & IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode"), "subcode", "subid") & "" & AppendColName("Code")

            ' imonth is written into the SQL as a number, so each batch labels its own rows with
            ' the period.
            strSQL += vbCrLf & ", " & imonth & AppendColName("IntPeriod")

            strSQL += vbCrLf & ",(ISNULL(b.bdebit,0) - ISNULL(b.bcredit,0)) * (case when s.dcflag = 'T' then 1 else -1 end) " & AppendColName("BegBal")
            strSQL += vbCrLf & ",0" & AppendColName("BegQty")

            strSQL += vbCrLf & " ,debit" & AppendColName("DebitBal")
            strSQL += vbCrLf & " ,credit" & AppendColName("CreditBal")
            strSQL += vbCrLf & " ,0" & AppendColName("DebitQty")
            strSQL += vbCrLf & " ,0" & AppendColName("CreditQty")

            strSQL += vbCrLf & " FROM balance b   inner join subject s  on b.subid = s.subid "
            strSQL += vbCrLf & " where b.yearmon = '" & Format(CurrentRowItem.Year, "0000") & Format(imonth, "00") & "'"
            strSQL += vbCrLf & " and b.moneyid=99"
            strSQL += vbCrLf & " order by 1,2"

            ' The second argument is False for the first month and True for every later one. A
            ' failed month stops the loop, so later months are not sent. BegPeriod 3 to EndPeriod
            ' 5 makes three calls, and a BegPeriod above EndPeriod makes none and returns True.
            If Not CurrentTransfer.TranData(strSQL, (imonth <> CurrentRowItem.BegPeriod)) Then Return False
        Next

        ' Returns False as soon as TranData reports a failure for a period, otherwise True.
        Return True
    End Function

    ''' <summary>
    ''' Selects one row per voucher line (creditem) from the start of BegPeriod to the end of
    ''' EndPeriod of CurrentRowItem.Year.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSQL As String = ""

        strSQL = "SELECT ''" & AppendColName("Flag")
        strSQL += vbCrLf & ",m.creddate" & AppendColName("MakeDate")
        ' IntPeriod is the calendar month of the voucher date, so a voucher dated in month 7 lands
        ' in period 7.
        strSQL += vbCrLf & ",Month(m.creddate)" & AppendColName("IntPeriod")
        strSQL += vbCrLf & ",t.name" & AppendColName("VchGroup")
        strSQL += vbCrLf & ",m.credcode" & AppendColName("GroupNum")
        strSQL += vbCrLf & ",m.billnumber" & AppendColName("AttachmentCount")

        strSQL += vbCrLf & ","
        ' When subject has subcode, a subquery translates the line's subid so the code matches the
        ' one TransferAccount sends.
        strSQL += IIf(CheckTable(CurrentRowItem.ItemConn, "subject", "subcode") = True, "(select subcode from subject where subid=b.subid)", "b.subid")
        strSQL += AppendColName("AcctCode")

        strSQL += vbCrLf & ",b.brief" & AppendColName("Summary")
        strSQL += vbCrLf & ",b.debit" & AppendColName("DebitBal")
        strSQL += vbCrLf & ",b.credit" & AppendColName("CreditBal")
        strSQL += vbCrLf & ",0" & AppendColName("DebitQty")
        strSQL += vbCrLf & ",0" & AppendColName("CreditQty")


        strSQL += vbCrLf & ",m.billmaker" & AppendColName("MakeUser")

        ' FX_VchState is 1 only when the line summary equals that fixed phrase exactly; every
        ' other line gets 0.
        strSQL += vbCrLf & ",case when b.brief ='结转本期损益' then 1 else 0 end " & AppendColName("FX_VchState")

        strSQL += vbCrLf & " ,b.rate" & AppendColName("FX_Rate")
        strSQL += vbCrLf & " ,''" & AppendColName("FX_UnitID")
        strSQL += vbCrLf & " ,''" & AppendColName("FX_Price")
        ' The foreign amount comes from the raw column on the side that carries the local amount.
        ' Debit 0 with credit 50 takes rawcredit.
        strSQL += vbCrLf & " ,case when debit<>0 then rawdebit else rawcredit end " & AppendColName("FX_Amount_s")
        strSQL += vbCrLf & " ,c.moneyid" & AppendColName("FX_CurNO")
        strSQL += vbCrLf & " ,c.name" & AppendColName("FX_CurName")

        strSQL += vbCrLf & " From credence m inner join creditem b on m.credid = b.credid"
        ' The left joins keep lines whose voucher type or currency is missing; those columns come
        ' out NULL.
        strSQL += vbCrLf & " left join credtype t on m.credtypeid = t.id"
        strSQL += vbCrLf & " left join currency c on b.moneyid=c.moneyid"
        ' GetBegDate and GetEndDate bound the range, and BETWEEN includes both ends.
        strSQL += vbCrLf & " where (m.creddate between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "'"
        strSQL += vbCrLf & " and '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "')"
        ' Ordering by voucher id and then line number keeps each voucher's lines together and in
        ' entry order.
        strSQL += vbCrLf & " order by m.credid,b.fenluno"

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim strSQL As String = ""

        ' Goods categories with id and name, sorted by lcode rather than by id.
        strSQL = "SELECT goodstypeid" & AppendColName("ICCode")
        strSQL += vbCrLf & ",Name" & AppendColName("ICName")
        strSQL += vbCrLf & " FROM goodstype"
        strSQL += vbCrLf & " Order by lcode"

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim strSQL As String = ""

        ' Goods master rows. ICCateCode and ICItemModel are sent empty, and the category id goes
        ' into ICTypeCode.
        strSQL = "SELECT g.code" & AppendColName("ICItemCode")
        strSQL += vbCrLf & ",g.name" & AppendColName("ICItemName")
        strSQL += vbCrLf & ",''" & AppendColName("ICCateCode")
        strSQL += vbCrLf & ",g.goodstypeid" & AppendColName("ICTypeCode")
        strSQL += vbCrLf & ",''" & AppendColName("ICItemModel")
        strSQL += vbCrLf & ",g.unit" & AppendColName("ICItemUnit")
        strSQL += vbCrLf & ",g.aprice" & AppendColName("PlanPrice")
        strSQL += vbCrLf & ",0" & AppendColName("SalePrice")
        strSQL += vbCrLf & ",0" & AppendColName("BuyPrice")
        ' INF_COSTINGTYPEID 1 maps to 3 and 2 maps to 2. Every other value, including NULL, maps
        ' to 6.
        strSQL += vbCrLf & ",case when INF_COSTINGTYPEID=1 then 3 when INF_COSTINGTYPEID=2 then 2 else 6 end " & AppendColName("PriceFlag")

        strSQL += vbCrLf & " FROM goods g "

        strSQL += vbCrLf & " Order by 1 "

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim strSQL As String = ""

        ' Stores keyed by STOREID, the same column TransferICList sends as ICStockCode or
        ' ICSendStockCode.
        strSQL = "SELECT STOREID" & AppendColName("ICStockCode")
        strSQL += vbCrLf & ",name " & AppendColName("ICStockName")
        strSQL += vbCrLf & "FROM STORE   Order by 1 "

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim strSQL As String = ""

        ' A fixed list of eight business types, 001 to 008, each with a name and a flag. The flag
        ' is 0 for 001, 002 and 008 and 1 for the rest. TransferICList casts these same codes into
        ' ICTypeCode, so the two lists must change together.
        strSQL = "Select '001'" & AppendColName("ICBussCode")
        strSQL += vbCrLf & ",'采购收货单'" & AppendColName("ICBussName")
        strSQL += vbCrLf & ",0" & AppendColName("ICBussTypeFlag")

        strSQL += vbCrLf & " union all  Select '002','现款采购单',0  union all  Select '003','采购退货单',1"
        strSQL += vbCrLf & " union all  Select '004','往来销售单',1  union all  Select '005','现款销售单',1  "
        strSQL += vbCrLf & " union all  Select '006','代销结算单',1  union all  Select '007','POS销售单',1  union all  Select '008','销售退货单',0  Order by 1"

        Return CurrentTransfer.TranData(strSQL)
    End Function


    ''' <summary>
    ''' Monthly inventory balances per goods item for CurrentRowItem.Year, from BegPeriod to
    ''' EndPeriod. GetVersion chooses the schema variant, and a missing table leaves the statement
    ''' empty.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim strSQL As String = ""

        Dim version As String = GetVersion()

        ' The version is compared as a string, character by character: "8.5" takes this branch,
        ' while "8.6" and "9.0" take the other.
        If version < "8.6" Then
            If CheckTable(CurrentRowItem.ItemConn, "GOODSINIT") = True Then
                ' In the older schema, GOODSINIT already holds opening and closing quantity and
                ' amount per month. Only receipts and issues are summed here, from the purchase
                ' and sale details for the same goods, year and month.
                strSQL = "SELECT  G.MONTHNUM" & AppendColName("ICBalPeriod")
                strSQL += vbCrLf & " , D.CODE " & AppendColName("ICItemCode")
                strSQL += vbCrLf & " ,G.BQTY" & AppendColName("ICBegQty")
                strSQL += vbCrLf & " ,G.BAMOUNT" & AppendColName("ICBegBal")
                strSQL += vbCrLf & " ,0" & AppendColName("ICSumRecQty")
                strSQL += vbCrLf & " ,0" & AppendColName("ICSumRecBal")
                strSQL += vbCrLf & " ,0" & AppendColName("ICSumSendQty")
                strSQL += vbCrLf & " ,0" & AppendColName("ICSumSendBal")

                ' SUM over no rows yields NULL, so a month without purchases or sales sends NULL
                ' rather than 0 in these four columns.
                strSQL += vbCrLf & " ,(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM) " & AppendColName("ICRecQty")
                strSQL += vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=G.GOODSID and YEAR(PU_PURCHASEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICRecBal")
                strSQL += vbCrLf & " ,(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendQty")
                strSQL += vbCrLf & " ,(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL where SA_SALEDETAIL.GOODSID=G.GOODSID and YEAR(SA_SALEDETAIL.BILLDATE)=G.YEARNUM and  MONTH(SA_SALEDETAIL.BILLDATE)=G.MONTHNUM)" & AppendColName("ICSendBal")

                strSQL += vbCrLf & ",G.EQTY" & AppendColName("ICEndQty")
                strSQL += vbCrLf & " ,G.EAMOUNT " & AppendColName("ICEndBal")
                strSQL += vbCrLf & " ,0" & AppendColName("ICBegDiff")
                strSQL += vbCrLf & " ,0" & AppendColName("ICSumRecDiff")
                strSQL += vbCrLf & " ,0" & AppendColName("ICSumSendDiff")
                strSQL += vbCrLf & " ,0" & AppendColName("ICRecDiff")
                strSQL += vbCrLf & " ,0" & AppendColName("ICSendDiff")
                strSQL += vbCrLf & " ,0  " & AppendColName("ICEndDiff")
                strSQL += vbCrLf & " FROM GOODSINIT G "
                ' The left join keeps GOODSINIT rows whose goods record is missing; their item
                ' code comes out NULL.
                strSQL += vbCrLf & " LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID" & _
                    " WHERE G.YEARNUM = " & CurrentRowItem.Year & " and G.MONTHNUM Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & _
                    " ORDER BY 1,2 "
            Else
                strSQL = ""
            End If
        Else
            ' The newer schema has no stored monthly balances, so opening and closing values are
            ' rebuilt backwards from each goods item's current onhand through the detailbillflow
            ' movements.
            If CheckTable(CurrentRowItem.ItemConn, "detailbillflow") And CheckTable(CurrentRowItem.ItemConn, "GOODS") Then
                strSQL = "select monthnum" & AppendColName("ICBalPeriod")
                strSQL += vbCrLf & ",GOODS_CODE" & AppendColName("ICItemCode")

                ' Opening quantity is onhand minus inflows plus outflows from this month on (month
                ' >= t.monthnum); closing uses only the later months (month > t.monthnum).
                ' Example: onhand 50, this month in 20 and out 5, later months in 10 and out 5.
                ' Opening is 50-30+10 = 30, closing is 50-10+5 = 45, and 30+20-5 = 45 ties the two
                ' together.
                strSQL += vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                strSQL += vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                strSQL += vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)) " & AppendColName("ICBegQty")
                ' Amounts follow the same pattern, with onhand*aprice as the current value and
                ' inamt and outamt as the movements.
                strSQL += vbCrLf & ",(select onhand*aprice From goods where goodsid=T.goodsid)"
                strSQL += vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0)"
                strSQL += vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>=t.monthnum),0) " & AppendColName("ICBegBal")

                strSQL += vbCrLf & ",0" & AppendColName("ICSumRecQty")
                strSQL += vbCrLf & ",0" & AppendColName("ICSumRecBal")
                strSQL += vbCrLf & ",0" & AppendColName("ICSumSendQty")
                strSQL += vbCrLf & ",0" & AppendColName("ICSumSendBal")

                strSQL += vbCrLf & ",(select sum(Bill_Qty) from PU_PURCHASEDETAIL where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecQty")
                strSQL += vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from PU_PURCHASEDETAIL  where PU_PURCHASEDETAIL.GOODSID=t.GOODS_CODE and YEAR(PU_PURCHASEDETAIL.BILLDATE)=t.yearnum and  MONTH(PU_PURCHASEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICRecBal")
                strSQL += vbCrLf & ",(select sum(Bill_Qty) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendQty")
                strSQL += vbCrLf & ",(select sum(Bill_Qty*Bill_Price) from SA_SALEDETAIL  where SA_SALEDETAIL.GOODSID=t.GOODS_CODE and YEAR(SA_SALEDETAIL.BILLDATE)=t.yearnum and  MONTH(SA_SALEDETAIL.BILLDATE)=t.monthnum)" & AppendColName("ICSendBal")

                strSQL += vbCrLf & ",((select onhand From goods where goodsid=T.goodsid)"
                strSQL += vbCrLf & "-isnull((select sum(inqty) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                strSQL += vbCrLf & "+isnull((select sum(outqty) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndQty")
                strSQL += vbCrLf & ",((select onhand*aprice From goods where goodsid=T.goodsid)"
                strSQL += vbCrLf & "-isnull((select sum(inamt) from detailbillflow where goodsid=T.goodsid and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)"
                strSQL += vbCrLf & "+isnull((select sum(outamt) from detailbillflow where goodsid=T.goodsid  and year(billdate)>=" & CurrentRowItem.Year & " and  month(billdate)>t.monthnum),0)) " & AppendColName("ICEndBal")

                strSQL += vbCrLf & ",0" & AppendColName("ICBegDiff")
                strSQL += vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                strSQL += vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                strSQL += vbCrLf & ",0" & AppendColName("ICRecDiff")
                strSQL += vbCrLf & ",0" & AppendColName("ICSendDiff")
                strSQL += vbCrLf & ",0" & AppendColName("ICEndDiff")

                ' t holds one row per goods item per month that has any detailbillflow movement in
                ' the range. A goods item with no movement in a month therefore gets no balance
                ' row for that month.
                strSQL += vbCrLf & " from (SELECT  year(g.billdate) as yearnum,month(g.billdate) as monthnum,g.goodsid,D.CODE AS GOODS_CODE " & _
                    " FROM detailbillflow G  LEFT OUTER JOIN  GOODS D ON G.GOODSID = D.GOODSID "
                strSQL += vbCrLf & " WHERE year(g.billdate)= " & CurrentRowItem.Year & " and month(g.billdate) Between " & CurrentRowItem.BegPeriod & "  And  " & CurrentRowItem.EndPeriod & _
                    "  group by year(g.billdate),month(g.billdate),g.goodsid,D.CODE) as t ORDER BY 1,2  "
            Else
                strSQL = ""
            End If
        End If

        Return CurrentTransfer.TranData(strSQL)
    End Function
    ''' <summary>
    ''' Returns the first Version value from ACCINFO, ordered by Version, or "" when the table is
    ''' empty. It queries CurrentRowItem.ItemConn afresh on every call.
    ''' </summary>
    Private Function GetVersion() As String
        Dim strSQL As String

        strSQL = "select Version "
        strSQL += vbCrLf & " from ACCINFO order by 1"

        CurrentRowItem.ItemConn.CommandText = strSQL
        Dim DataBaseTable As System.Data.DataTable = CurrentRowItem.ItemConn.GetDataTable

        If CheckEmpty(DataBaseTable) = True Then Return ""

        ' The Object cell is converted to String implicitly on return, and TransferICBal and
        ' TransferICList compare it as text.
        Return DataBaseTable.Rows(0)(0)

    End Function

    ''' <summary>
    ''' Selects bill lines for the eight business types of TransferICBussType, joined with Union
    ''' All. Each part reads one header/detail table pair, except the POS part, which reads
    ''' DetailBillFlow alone. Every part lists the same fifteen columns in the same order, and only
    ''' the first part's AppendColName aliases name the result columns.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim strSQL As String = ""

        Dim version As String = GetVersion()

        If version < "8.6" Then
            ' Only these four tables are checked before the whole union is built. In this schema
            ' the partner name comes from Vendor for types 001 to 003 and from Client for the
            ' others (except POS), and the maker comes from R.OPERATOR.
            If CheckTable(CurrentRowItem.ItemConn, "Recieved") And CheckTable(CurrentRowItem.ItemConn, "Goods") And CheckTable(CurrentRowItem.ItemConn, "Vendor") And CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") = True Then
                strSQL = "SELECT null" & AppendColName("ICListID")
                strSQL += vbCrLf & ",Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                strSQL += vbCrLf & ", R.Code " & AppendColName("ICListNo")
                strSQL += vbCrLf & ",Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                ' Inbound types 001 to 003 put STOREID in ICStockCode and leave ICSendStockCode
                ' empty. Outbound types 004 to 008 do the reverse.
                strSQL += vbCrLf & ",R.STOREID" & AppendColName("ICStockCode")
                strSQL += vbCrLf & ", ''" & AppendColName("ICSendStockCode")
                strSQL += vbCrLf & ",V.SHORTNAME " & AppendColName("ICCustomName")
                strSQL += vbCrLf & ", G.Code " & AppendColName("ICItemCode")
                strSQL += vbCrLf & ",S.UnitPrice " & AppendColName("ICPrice")
                strSQL += vbCrLf & ",S.UnitQty " & AppendColName("ICQty")
                ' The amount is recomputed as unit price times quantity and is not read from a
                ' stored total.
                strSQL += vbCrLf & ",S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                strSQL += vbCrLf & ",0" & AppendColName("ICPlanPrice")
                strSQL += vbCrLf & ",0" & AppendColName("ICPlanAmount")
                strSQL += vbCrLf & ",R.MEMO" & AppendColName("ICSummary")
                strSQL += vbCrLf & ",R.OPERATOR " & AppendColName("ICMaker")
                ' Convert style 23 renders billdate as yyyy-mm-dd text, so the BETWEEN compares
                ' strings against the values from GetBegDate and GetEndDate.
                strSQL += vbCrLf & " FROM Recieved R" & _
                    " INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                    " LEFT JOIN  Vendor V ON R.VendorID = V.VendorID" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " & _
                    " FROM CRecieved R" & _
                    " INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                    " LEFT JOIN  Vendor V ON R.VendorID = V.VendorID" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " & _
                    " FROM PReturn R" & _
                    " INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                    " LEFT JOIN  Vendor V ON R.VendorID = V.VendorID" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " & _
                    " FROM Invoice R" & _
                    " INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " & _
                    " FROM CSale R" & _
                    " INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " & _
                    " FROM Deputesettlement R" & _
                    " INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                ' POS retail lines come from DetailBillFlow rows with BillType 14. A fixed text
                ' serves as both customer and summary, and the maker is empty.
                strSQL += vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS Vendor_ShortName, G.Code AS Goods_Code," & _
                    " R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR " & _
                    " FROM DetailBillFlow R" & _
                    " INNER JOIN Goods G ON R.GoodsID = G.GoodsID " & _
                    " WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                ' The final part carries Order by 2,3,4, which sorts the whole union by type code,
                ' bill number and date.
                strSQL += vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS Vendor_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, R.OPERATOR " & _
                    " FROM SReturn  R" & _
                    " INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "' Order by 2,3,4"
            Else
                strSQL = ""
            End If
        Else '8.6及以上版本
            ' In the newer schema every part takes the partner from client and the maker from
            ' operator.OPNAME through opid. Only the five tables listed are checked.
            If CheckTable(CurrentRowItem.ItemConn, "Recieved") And CheckTable(CurrentRowItem.ItemConn, "RcvdDetail") And CheckTable(CurrentRowItem.ItemConn, "Goods") And CheckTable(CurrentRowItem.ItemConn, "client") And CheckTable(CurrentRowItem.ItemConn, "operator") = True Then
                strSQL = "SELECT null" & AppendColName("ICListID")
                strSQL += vbCrLf & " ,Cast('001' AS Varchar(20)) " & AppendColName("ICTypeCode")
                strSQL += vbCrLf & " , R.Code " & AppendColName("ICListNo")
                strSQL += vbCrLf & " ,Cast(R.BillDate AS DateTime)" & AppendColName("ICListDate")
                strSQL += vbCrLf & " ,R.STOREID" & AppendColName("ICStockCode")
                strSQL += vbCrLf & " , ''" & AppendColName("ICSendStockCode")
                strSQL += vbCrLf & " ,V.SHORTNAME " & AppendColName("ICCustomName")
                strSQL += vbCrLf & " , G.Code " & AppendColName("ICItemCode")
                strSQL += vbCrLf & " ,S.UnitPrice " & AppendColName("ICPrice")
                strSQL += vbCrLf & " ,S.UnitQty " & AppendColName("ICQty")
                strSQL += vbCrLf & " ,S.UnitPrice * S.UnitQty" & AppendColName("ICAmount")
                strSQL += vbCrLf & " ,0" & AppendColName("ICPlanPrice")
                strSQL += vbCrLf & " ,0" & AppendColName("ICPlanAmount")
                strSQL += vbCrLf & " ,R.MEMO" & AppendColName("ICSummary")
                ' The left join on operator keeps bills without a matching opid; their maker comes
                ' out NULL.
                strSQL += vbCrLf & " ,O.OPNAME " & AppendColName("ICMaker")
                strSQL += vbCrLf & "  FROM Recieved R" & _
                    " INNER JOIN RcvdDetail S ON S.RecievedID = R.RecievedID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                    " LEFT JOIN  client V ON R.clientID = V.clientID " & _
                    " LEFT JOIN operator o on o.opid=R.opid" & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('002' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " & _
                    " FROM CRecieved R" & _
                    " INNER JOIN CRcvdDetail S ON S.CRecievedID = R.CRecievedID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                    " LEFT JOIN  client V ON R.clientID = V.clientID " & _
                    " LEFT JOIN operator o on o.opid=R.opid " & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('003' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), R.STOREID, '', V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " & _
                    " FROM PReturn R" & _
                    " INNER JOIN PRDetail S ON S.PReturnID = R.PReturnID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID" & _
                    " LEFT JOIN  client V ON R.clientID = V.clientID " & _
                    " LEFT JOIN operator o on o.opid=R.opid " & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('004' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " & _
                    " FROM Invoice R" & _
                    " INNER JOIN SaleDetail S ON S.InvoiceID  = R.InvoiceID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId " & _
                    " LEFT JOIN operator o on o.opid=R.opid " & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('005' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " & _
                    " FROM CSale R" & _
                    " INNER JOIN CSaleDetail S ON S.CSALEID  = R.CSALEID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId " & _
                    " LEFT JOIN operator o on o.opid=R.opid " & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('006' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " & _
                    " FROM Deputesettlement R" & _
                    " INNER JOIN DeputesettlementDetail S ON S.DeputesettlementID  = R.DeputesettlementID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId " & _
                    " LEFT JOIN operator o on o.opid=R.opid " & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                ' The POS part has no operator join and keeps an empty maker, the same as in the
                ' older schema.
                strSQL += vbCrLf & " Union All SELECT null, Cast('007' AS Varchar(20)) AS BillTYPE, R.BillCode AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, 'pos零售' AS client_ShortName, G.Code AS Goods_Code," & _
                    " R.OutPrice AS Bill_Price, R.Unitqty AS Bill_Qty, R.OutPrice * R.Unitqty, 0, 0, 'pos零售', '' as OPERATOR " & _
                    " FROM DetailBillFlow R" & _
                    " INNER JOIN Goods G ON R.GoodsID = G.GoodsID " & _
                    " WHERE R.BillType = 14 and convert(varchar(10),billdate,23) between '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "'"

                strSQL += vbCrLf & " Union All SELECT null, Cast('008' AS Varchar(20)) AS BillTYPE, R.Code AS BillNo, " & _
                    " Cast(R.BillDate AS DateTime), '', R.STOREID, V.SHORTNAME AS client_ShortName, G.Code AS Goods_Code," & _
                    " S.UnitPrice AS Bill_Price, S.UnitQty AS Bill_Qty, S.UnitPrice * S.UnitQty, 0, 0, R.MEMO, O.OPNAME " & _
                    " FROM SReturn  R" & _
                    " INNER JOIN ReturnDetail S ON S.ReturnID  = R.ReturnID" & _
                    " INNER JOIN Goods G ON S.GoodsID = G.GoodsID " & _
                    " LEFT JOIN Client V ON R.ClientId = V.ClientId  " & _
                    " LEFT JOIN operator o on o.opid=R.opid " & _
                    " where convert(varchar(10),billdate,23) BETWEEN '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "' AND '" & GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod) & "' Order by 2,3,4"
            Else
                strSQL = ""
            End If
        End If
        ' Both schema branches end here. A missing table gives an empty statement, which is passed
        ' on like any other.
        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' The purchase, sale, wage and fixed-asset transfers in this class all pass an empty statement
    ''' to TranData and return its result unchanged.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strSQL As String = ""


        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim strSQL As String = ""

        Return CurrentTransfer.TranData(strSQL)
    End Function
#End Region

End Class
