' Reads ledger, inventory, wage and fixed-asset data from a dBase folder or from SQL Server,
' Sybase or Oracle databases. Each data set goes to CurrentTransfer.TranData as one SELECT
' statement whose columns are named through AppendColName. InstallResults offers "server|type"
' parameters, AutoGet reads the chosen one back, and GetAccounts builds one FinRowItem per account
' set, storing DBType and mDBName in its ExpPara. Later queries read those two entries through
' CurrentRowItem to pick the SQL dialect and table prefix. The fields vCase and sLen carry state
' between calls, so NG_GZ runs before TransferWage builds its query, and TransferFA_Card relies on
' TransferFA_Cate having run.
Imports Core
Imports Core.Common
Imports Core.DataProvider
Imports Core.Enums
Imports System.Data.OleDb
Imports Extend
Imports Std
Imports Std.StdEnum

''' <summary>
''' Fills in the Protected Overrides of LibFinCollect. Account discovery branches on
''' CurrentMainConfig.DataBaseType, while the transfer methods branch on
''' CurrentRowItem.ExpPara("DBType"), which GetAccounts copies from the same DbCate value for each
''' account row.
''' </summary>
Public Class GrandNGDBaseIII
    Inherits LibFinCollect

    '记录借方余额或者准备金放置于哪一列数据的case语句
    Dim vCase() As String
    ''' <summary>
    ''' Sum of the lenN values read by TransferFA_Cate; for level lengths 2, 2 and 3 it becomes 7.
    ''' </summary>
    Dim iMaxLen As Integer
    ''' <summary>
    ''' Number of non-zero lenN levels found by TransferFA_Cate; it starts at 1, so it stays 1 even
    ''' when len1 is zero.
    ''' </summary>
    Dim iMaxLevel As Integer
    ''' <summary>
    ''' Level lengths concatenated as digits, e.g. "223" for lengths 2, 2, 3, and handed to
    ''' SQLOperator.GetParentCode and GetCodeLevel by TransferFA_Cate and TransferFA_Card. It keeps
    ''' its previous value when gd_jzbz returns no row, and is empty if TransferFA_Cate has not run.
    ''' </summary>
    Dim sLen As String = ""
    '读取年度信息时使用的帐套数据库
    Dim sOptionSchema As String = ""


    ''' <summary>
    ''' Sets dBase as the starting database type; AutoGet replaces it with the type taken from the
    ''' chosen search parameter.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DbCate.dBase

        ' Registers table names under the numeric check codes 104, 105, 110 and 108. A table can
        ' appear under several codes, such as km under 104, 105 and 110 and z_gr under 105 and
        ' 108. Each name registered here is a table that a transfer method below queries.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "z_projkm"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "hz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "slhz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_dwwl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_gr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "bmhz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_proj"))


        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "hz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "slhz"))

        '110/108/107 手工录入

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dwtx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_bmry"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_gr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_items"))


        '109/103/130/120 手工录入


        '付现流量表	所有依据自动出报表

    End Sub

    '自动获取帐套
    Protected Overrides Function AutoGet() As Boolean
        ' Returns False without touching the configuration when no search parameter was chosen.
        AutoGet = False


        If CurrentSearchResult.Parameter = "" Then Exit Function

        Dim oParameter
        ' The parameter has the form "first|type", as built by InstallResults: index 0 is the
        ' server or database text and index 1 a DbCate value.
        oParameter = Split(CurrentSearchResult.Parameter, "|")
        ' DataBaseType receives the second field as it stands; the test below converts the same
        ' text with CLng for the comparison.
        CurrentMainConfig.DataBaseType = oParameter(1)

        '网络版
        Dim oConnection As System.Data.OleDb.OleDbConnection
        Dim sCommandText As String
        ' Only for NetGroup is the first field copied into ConnectParamter.DataBase; GetAccounts
        ' separately reads the same field for NetGroup and dBase sources.
        If CLng(oParameter(1)) = DbCate.NetGroup Then
            CurrentMainConfig.ConnectParamter.DataBase = oParameter(0)
        End If

        AutoGet = True
    End Function

    '安装
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        InstallResults = Nothing
        Dim sNewParameterCollection As New List(Of SearchParameter)

        Dim sServerName As String
        Dim sDBName As String
        Dim sFlags As String
        Dim iDBTypeName As String

        Dim sTmp As String
        Dim oTmp As New ArrayList
        Dim sDBParameter As String

        '需要提供安装路径
        Dim sFAPath As String
        Dim sVenDor As String
        Dim sServerName1 As String

        sFlags = ""

        '安装路径
        sDBName = ""
        ' The next steps drop a trailing backslash and then the last path segment, so "C:\A\B\"
        ' becomes "C:\A\B" and then "C:\A".
        sFAPath = GetUninstallPath("NGPower_ENV", "-f")
        If Right(sFAPath, 1) = "\" Then sFAPath = Left(sFAPath, (Len(sFAPath) - 1))
        ' A path that has no backslash left is cleared instead of being cut.
        If InStr(1, sFAPath, "\") = 0 Then

            sFAPath = ""
        Else
            ' StrReverse puts the last backslash first: for "C:\A\B" (length 6) the reversed text
            ' "B\A\:C" has it at position 2, so Left keeps 6 - 2 = 4 characters, "C:\A".
            sFAPath = Left(sFAPath, (Len(sFAPath) - InStr(1, StrReverse(sFAPath), "\")))
        End If
        ' No entry is offered unless the INI file exists under the parent folder; in that case the
        ' result is an empty list, not Nothing.
        If System.IO.File.Exists(sFAPath & "\HSDW\NG.INI") Then

            sDBParameter = ""
            ' The vendor text is upper-cased so the substring tests below ignore case. They run in
            ' order, so a value containing both MSSQL and ORACLE maps to SqlServer.
            sVenDor = UCase(FileOperator.ReadProFile(sFAPath & "\HSDW\NG.INI", "Database", "VENDOR"))
            sServerName = FileOperator.ReadProFile(sFAPath & "\HSDW\NG.INI", "Database", "Servername")
            If InStr(1, sVenDor, "MSSQL") > 0 Then
                sDBParameter = sServerName & "|" & DbCate.SqlServer
                sDBName = "SQL Server"
            ElseIf InStr(1, sVenDor, "ORACLE") > 0 Then
                sDBParameter = sServerName & "|" & DbCate.Oracle
                sDBName = "Oracle"
            ElseIf InStr(1, sVenDor, "SYC") > 0 Then
                sDBParameter = sServerName & "|" & DbCate.Sybase
                sDBName = "Sybase"
            ElseIf (RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Software\ODBC\ODBC.INI\PUBDATA", "DatabaseName") <> "") Then
                sDBParameter = "PUBDATA|" & DbCate.NetGroup
                sDBName = "AnyWhere"
            End If

            ' Only a recognised type adds an entry; its parameter is "server|type" for AutoGet and
            ' GetAccounts to split on "|".
            If sDBName <> "" Then
                sDBName = "新中大 NG/SE@(" & sDBName & ")"
                sNewParameterCollection.Add(New SearchParameter(sDBName, sDBParameter))
            End If
        End If

        InstallResults = sNewParameterCollection
    End Function

    '获取帐套信息
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        GetAccounts = Nothing

        Dim oNewRowCollection As New List(Of FinRowItem)
        Dim oAcctData As System.Data.DataTable = Nothing
        Dim oNewRowItem As FinRowItem
        '扫描DBF数据文件
        If CurrentMainConfig.DataBaseType = DbCate.NetGroup Or CurrentMainConfig.DataBaseType = DbCate.dBase Then
            ' NetGroup and dBase accounts come from the file or folder named in the first
            ' parameter field.
            oAcctData = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
        Else
            '只能加载帐套
            '加载帐套加载年度
            If AccountLoadCate = LoadCate.LoadAcct Then
                ' Server types query the server, either the account list (OnLoadAcct) or the
                ' matching databases directly (OnLoadAcctMore), depending on AccountLoadCate.
                oAcctData = OnLoadAcct()
            Else
                oAcctData = OnLoadAcctMore()
            End If
        End If

        ' Returns Nothing when discovery produced no table or no rows.
        If CheckEmpty(oAcctData) Then Exit Function

        For X As Integer = 0 To oAcctData.Rows.Count - 1
            oNewRowItem = New FinRowItem
            '建立连接提供程序
            Dim sConn1 As DataProvider
            ' Each row gets its own provider built from that row's DBType, Database, ServerName,
            ' UID and PWD columns, which the three OnLoad methods fill under the same column
            ' names.
            sConn1 = ConnectService.Instance.CreateProvider(oAcctData.Rows(X)("DBType"), oAcctData.Rows(X)("Database"), oAcctData.Rows(X)("ServerName"), oAcctData.Rows(X)("UID"), oAcctData.Rows(X)("PWD"))

            oNewRowItem.Code = oAcctData.Rows(X)("ZtBh")
            oNewRowItem.Name = oAcctData.Rows(X)("ZtName")

            oNewRowItem.CompanyName = oAcctData.Rows(X)("DispName")

            ' These two entries are what N2Z, fn_TBName, NG_DC and the Transfer methods read back
            ' through CurrentRowItem to pick the dialect and, for Oracle, the table owner prefix.
            oNewRowItem.ExpPara.Add("DBType", oAcctData.Rows(X)("DBType"))
            oNewRowItem.ExpPara.Add("mDBName", oAcctData.Rows(X)("Database"))
            oNewRowItem.ItemConn = sConn1

            oNewRowCollection.Add(oNewRowItem)
            ' Must be set before the call below, because OnGetKingDeeOption reads the schema from
            ' this field rather than from a parameter. The ByRef arguments then write the detected
            ' start and current year and period, and the year-end flag, straight into the new
            ' row's AcctInfo properties.
            sOptionSchema = FormatValue(oAcctData.Rows(X)("Database"), iDataFormat.StringType)
            '获取年度信息
            OnGetKingDeeOption(sConn1, oNewRowItem.AcctInfo_UseYear, oNewRowItem.AcctInfo_UseMonth, oNewRowItem.AcctInfo_CurrentYear, oNewRowItem.AcctInfo_CurrentMonth, oNewRowItem.YearEnd)
        Next

        GetAccounts = oNewRowCollection
    End Function

    ''' <summary>
    ''' Derives year and period settings from z_jzbz, whose yj01 to yj12 columns are read as dates.
    ''' Two 12-branch UNION queries collect the distinct years and the distinct months found in any
    ''' non-null column. All five outputs start at 0; they all stay 0 when the year query is empty,
    ''' and the period outputs stay 0 when the month query is empty.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As Core.DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, _
                                        ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, ByRef FYearEnd As Integer)


        Dim oDt As New System.Data.DataTable
        Dim sTmp As String
        Dim sJzbz As String = "z_jzbz"
        ' On Oracle the table is qualified with the account's schema from sOptionSchema; other
        ' types use the bare name resolved through the provider's database.
        If CurrentMainConfig.DataBaseType = DbCate.Oracle Then sJzbz = sOptionSchema & ".z_jzbz"

        '起始年度	FStartYear
        '起始期间	FStartPeriod
        '当前年度	FCurrYear
        '当前期间	FCurrPeriod
        '是否已结帐  FYearEnd

        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        FYearEnd = 0

        sTmp = ""
        For X As Integer = 1 To 12
            If X = 1 Then
                sTmp = "select distinct "
            Else
                sTmp &= ControlChars.NewLine & " UNION "
                sTmp &= ControlChars.NewLine & " select distinct "
            End If
            ' Date style 102 renders yyyy.mm.dd, so characters 1 to 4 are the year: a yj03 value
            ' of 2019-03-31 becomes "2019.03.31" and yields "2019".
            sTmp &= ControlChars.NewLine & SQLOperator.GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(X, "00") & ",102)", 1, 4)
            sTmp &= ControlChars.NewLine & " from " & sJzbz & " where yj" & Format(X, "00") & " is not null"
        Next
        ' UNION removes duplicates across the twelve branches, and order by 1 sorts the text
        ' ascending, so row 0 holds the earliest year.
        sTmp &= ControlChars.NewLine & " order by 1"
        db.CommandText = sTmp
        oDt = db.GetDataTable

        If CheckEmpty(oDt) Then
            Exit Sub
        End If

        FStartYear = FormatValue(oDt.Rows(0)(0), iDataFormat.IntegerType)
        ' The current year is also set to the earliest year found, not the latest.
        FCurrYear = FormatValue(oDt.Rows(0)(0), iDataFormat.IntegerType)

        sTmp = ""
        For X As Integer = 1 To 12
            If X = 1 Then
                sTmp = "select distinct "
            Else
                sTmp &= ControlChars.NewLine & " UNION "
                sTmp &= ControlChars.NewLine & " select distinct "
            End If
            ' Characters 6 and 7 of "yyyy.mm.dd" give the two-digit month, so "2019.03.31" yields
            ' "03"; the zero padding makes text sorting follow month order.
            sTmp &= ControlChars.NewLine & SQLOperator.GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(X, "00") & ",102)", 6, 2)
            sTmp &= ControlChars.NewLine & " from " & sJzbz & " where yj" & Format(X, "00") & " is not null"
        Next
        sTmp &= ControlChars.NewLine & " order by 1"

        oDt = New DataTable
        db.CommandText = sTmp
        oDt = db.GetDataTable

        If CheckEmpty(oDt) Then
            Exit Sub
        End If

        ' The first sorted month becomes the start period; months from every year in the table are
        ' pooled, since the query has no year filter.
        FStartPeriod = FormatValue(oDt.Rows(0)(0), iDataFormat.IntegerType)

        '判断当年是否已结转，如果没有结转，则默认为本月为结转期间否则以下一期间为结转期间
        If FormatValue(oDt.Rows(oDt.Rows.Count - 1)(0), iDataFormat.IntegerType) = 12 Then
            ' The last sorted month decides the current period: when it is 12 the year counts as
            ' closed, FYearEnd becomes 1 and the period wraps to 1.
            FYearEnd = 1
            FCurrPeriod = 1
        Else
            ' Otherwise the period after the last one found is current: a last month of 7 gives
            ' FCurrPeriod 8 with FYearEnd left at 0.
            FCurrPeriod = FormatValue(oDt.Rows(oDt.Rows.Count - 1)(0), iDataFormat.IntegerType) + 1
        End If


    End Sub

    '加载DBF文件
    Private Function OnLoadDataFile(ByVal sFile As String) As System.Data.DataTable

        ' Builds a one-row account table for a NetGroup or dBase source from a path; for any other
        ' type it returns the table with its columns and no rows.
        Dim oAcctData As New System.Data.DataTable
        Dim oTmpAcctData As System.Data.DataTable = Nothing
        '加载DBF数据文件
        Dim oChildAcctData As System.Data.DataTable

        oChildAcctData = New System.Data.DataTable
        oChildAcctData.TableName = "AcctData"
        oChildAcctData.Columns.Add("ZtBh")
        oChildAcctData.Columns.Add("ZtName")
        oChildAcctData.Columns.Add("Database")
        oChildAcctData.Columns.Add("ServerName")
        oChildAcctData.Columns.Add("DBType")
        ' The same eight columns are built by OnLoadAcct and OnLoadAcctMore, and GetAccounts reads
        ' them by name.
        oChildAcctData.Columns("DBType").DataType = GetType(System.Data.DbType)
        oChildAcctData.Columns.Add("UID")
        oChildAcctData.Columns.Add("PWD")
        oChildAcctData.Columns.Add("DispName")

        ' An empty path falls back to the configured database name.
        If sFile = "" Then sFile = CurrentMainConfig.ConnectParamter.DataBase

        ' For NetGroup both branches add a row; they differ only in ZtName, which is the file name
        ' without extension when the file exists and the raw path text otherwise.
        If CurrentMainConfig.DataBaseType = DbCate.NetGroup Then
            Dim oRow As System.Data.DataRow
            oRow = oChildAcctData.NewRow

            oRow("ZtBh") = "0001"
            If System.IO.File.Exists(sFile) Then
                oRow("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                oRow("ServerName") = sFile
                oRow("Database") = sFile
                oRow("DBType") = CurrentMainConfig.DataBaseType
                oRow("UID") = CurrentMainConfig.ConnectParamter.User
                oRow("PWD") = CurrentMainConfig.ConnectParamter.Password
                ' DispName keeps the last four characters of the file name without extension;
                ' Right returns a shorter name whole.
                oRow("DispName") = Microsoft.VisualBasic.Right(FileOperator.GetFileNameWOExt(sFile), 4)
                oChildAcctData.Rows.Add(oRow)
            Else
                oRow("ZtName") = sFile
                oRow("ServerName") = sFile
                oRow("Database") = sFile
                oRow("DBType") = CurrentMainConfig.DataBaseType
                oRow("UID") = CurrentMainConfig.ConnectParamter.User
                oRow("PWD") = CurrentMainConfig.ConnectParamter.Password
                oRow("DispName") = Microsoft.VisualBasic.Right(FileOperator.GetFileNameWOExt(sFile), 4)
                oChildAcctData.Rows.Add(oRow)
            End If

        Else
            If CurrentMainConfig.DataBaseType = DbCate.dBase Then
                ' A dBase folder counts only if it holds KM.DBF; otherwise the function exits with
                ' its return value unset, so GetAccounts receives Nothing.
                If System.IO.File.Exists(sFile & "\KM.DBF") Then
                    Dim oRow As System.Data.DataRow
                    oRow = oChildAcctData.NewRow

                    oRow("ZtBh") = "0001"
                    oRow("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                    oRow("ServerName") = FileOperator.GetFileNameWOExt(sFile)
                    oRow("Database") = sFile
                    oRow("DBType") = CurrentMainConfig.DataBaseType
                    oRow("UID") = CurrentMainConfig.ConnectParamter.User
                    oRow("PWD") = CurrentMainConfig.ConnectParamter.Password
                    oRow("DispName") = Microsoft.VisualBasic.Right(FileOperator.GetFileNameWOExt(sFile), 4)
                    oChildAcctData.Rows.Add(oRow)
                Else
                    Exit Function
                End If
            End If
        End If
        oTmpAcctData = oChildAcctData
        Return oTmpAcctData
    End Function

    '只支持NG6 Power
    Private Function OnLoadAcctMore() As System.Data.DataTable

        Dim sTmp As String = "", sTmp1 As String

        Dim oAU As ArrayList
        Dim oAcctData As New System.Data.DataTable
        Dim oChildAcctData As New System.Data.DataTable
        Dim oTmp As DataTable

        oAU = New ArrayList
        oChildAcctData.TableName = "AcctData"
        oChildAcctData.Columns.Add("ZtBh")
        oChildAcctData.Columns.Add("ZtName")
        oChildAcctData.Columns.Add("Database")
        oChildAcctData.Columns.Add("ServerName")
        oChildAcctData.Columns.Add("DBType")
        oChildAcctData.Columns("DBType").DataType = GetType(System.Data.DbType)
        oChildAcctData.Columns.Add("UID")
        oChildAcctData.Columns.Add("PWD")
        oChildAcctData.Columns.Add("DispName")

        sTmp = ""
        ' Assigned here so that each Exit Function below returns this empty, column-ready table
        ' instead of Nothing.
        OnLoadAcctMore = oChildAcctData
        '加载账套
        '加载所有的数据库
        If CurrentMainConfig.DataBaseType = DbCate.SqlServer Or CurrentMainConfig.DataBaseType = DbCate.Sybase Then
            ' SQL Server and Sybase connect to master and list the databases whose upper-cased
            ' name starts with USER.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            'SQL Server
            sTmp = " Select name "
            sTmp &= " from sysdatabases "
            sTmp &= " Where upper(name)  like 'USER%'"
            sTmp &= " Order by name "
            CurrentMainConfig.MainConn.CommandText = sTmp
            oTmp = CurrentMainConfig.MainConn.GetDataTable

            sTmp = ""
            ' Each listed database adds one branch that returns its own name only when it holds a
            ' user table named Z_PZ01. The UNION ALL therefore leaves only databases with that
            ' table; two listed databases give two branches joined by one union all.
            For X As Integer = 0 To oTmp.Rows.Count - 1

                If sTmp <> "" Then sTmp &= ControlChars.NewLine & " union all "
                sTmp &= " select '" & FormatValue(oTmp.Rows(X)(0), iDataFormat.StringType) & "' n1"
                sTmp &= " from [" & FormatValue(oTmp.Rows(X)(0), iDataFormat.StringType) & "].dbo.sysobjects "
                sTmp &= " where upper(name) ='Z_PZ01' and type ='U'"
            Next
            If sTmp <> "" Then sTmp &= " order by 1"
            ' With no USER databases there is no query to run, and the empty table is returned.
            If sTmp = "" Then Exit Function
        ElseIf CurrentMainConfig.DataBaseType = DbCate.Oracle Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DbCate.Oracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

            sTmp = " select distinct OWNER "
            ' Oracle lists the owners starting with USER that own a Z_PZ01 table; each owner name
            ' then serves as the database.
            sTmp &= " from SYS.ALL_TABLES"
            sTmp &= " where upper(TABLE_NAME) ='Z_PZ01'"
            sTmp &= " and OWNER like 'USER%'"
            sTmp &= " order by OWNER "
        End If


        CurrentMainConfig.MainConn.CommandText = sTmp
        oTmp = CurrentMainConfig.MainConn.GetDataTable

        If CheckEmpty(oTmp) Then
            Exit Function
        End If
        Dim oRow As System.Data.DataRow
        '模糊匹配
        For X As Integer = 0 To oTmp.Rows.Count - 1
            oRow = oChildAcctData.NewRow
            ' ZtBh takes characters 5 and 6, the two characters after the four-letter USER prefix:
            ' "USER012019" gives "01".
            oRow("ZtBh") = Mid(FormatValue(oTmp.Rows(X)(0), iDataFormat.StringType), 5, 2)
            ' ZtName, Database and DispName all hold the database or owner name itself.
            oRow("ZtName") = oTmp.Rows(X)(0)
            oRow("ServerName") = CurrentMainConfig.ConnectParamter.Server
            oRow("Database") = oTmp.Rows(X)(0)
            oRow("DBType") = CurrentMainConfig.DataBaseType
            oRow("UID") = CurrentMainConfig.ConnectParamter.User
            oRow("PWD") = CurrentMainConfig.ConnectParamter.Password
            oRow("DispName") = oTmp.Rows(X)(0)
            oChildAcctData.Rows.Add(oRow)
        Next
        OnLoadAcctMore = oChildAcctData

    End Function

    ''' <summary>
    ''' Lists account sets by joining the unit and year tables, one row per unit and year, each
    ''' pointing at a per-year database name.
    ''' </summary>
    Public Function OnLoadAcct() As System.Data.DataTable
        Dim oTmp As System.Data.DataTable
        Dim oRow As System.Data.DataRow
        Dim oAcctData As System.Data.DataTable
        Dim sTmp As String
        Dim sDatabase As String
        Dim oChildAcctData As System.Data.DataTable = Nothing
        Dim oTmp1 As System.Data.DataTable = Nothing
        ' Set to Nothing first, so every early exit (empty server setting, empty query result)
        ' returns Nothing rather than an empty table.
        OnLoadAcct = oChildAcctData


        If CurrentMainConfig.DataBaseType = DbCate.NetGroup Then
            ' For NetGroup the server setting may hold a comma-separated list; only the part
            ' before the first comma becomes the database, so "PUBDATA,x" gives "PUBDATA".
            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sDatabase = CurrentMainConfig.ConnectParamter.Server
            If InStr(1, sDatabase, ",") <> 0 Then _
                sDatabase = Left(sDatabase, InStr(1, sDatabase, ",") - 1)
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sDatabase, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        ElseIf CurrentMainConfig.DataBaseType = DbCate.dBase Then
            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sDatabase = CurrentMainConfig.ConnectParamter.Server
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sDatabase, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        Else
            ' Oracle and the remaining server types read the account list from the PUBDATA
            ' database; Oracle skips the empty-server check that the other types make.
            If CurrentMainConfig.DataBaseType = DbCate.Oracle Then
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            Else
                If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
                sDatabase = "PUBDATA"
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            End If
        End If

        '加载账套
        sTmp = "SELECT u.dwdm"
        ' Column positions matter because the loop below reads them by index: 0 the unit code, 1 a
        ' label "code|name(year)", 2 the name, 3 the year, 4 the per-year database name
        ' 'USER'+code+year.
        If CurrentMainConfig.DataBaseType = DbCate.Oracle Then
            sTmp &= ",u.dwdm || '|' || u.dwmc || '(' || y.year || ')'"
        Else
            sTmp &= ",u.dwdm + '|' + u.dwmc + '(' + y.year + ')'"
        End If

        sTmp &= ",u.dwmc"
        sTmp &= ",y.year"
        If CurrentMainConfig.DataBaseType = DbCate.Oracle Then
            ' Oracle concatenates with || and names the PUBDATA owner directly; fn_TBName is used
            ' only on the other branch, where it returns the bare table name and never reads
            ' CurrentRowItem.
            sTmp &= ",'USER'||u.dwdm||y.year"
            sTmp &= " FROM PUBDATA.unit u"
            sTmp &= ",PUBDATA.year y"
        Else
            sTmp &= ",'USER'+u.dwdm+y.year"
            sTmp &= " FROM " & fn_TBName("unit", "u")
            sTmp &= "," & fn_TBName("year", "y")
        End If
        sTmp &= " where u.dwdm=y.dwdm"


        ' Rows come out sorted by unit code and then ascending year, so each unit's years are
        ' adjacent.
        sTmp &= " ORDER BY u.dwdm,y.dwdm,y.year"

        CurrentMainConfig.MainConn.CommandText = sTmp
        oTmp1 = CurrentMainConfig.MainConn.GetDataTable

        oChildAcctData = New System.Data.DataTable
        oChildAcctData.TableName = "AcctData"
        oChildAcctData.Columns.Add("ZtBh")
        oChildAcctData.Columns.Add("ZtName")
        oChildAcctData.Columns.Add("Database")
        oChildAcctData.Columns.Add("ServerName")
        oChildAcctData.Columns.Add("DBType")
        oChildAcctData.Columns("DBType").DataType = GetType(System.Data.DbType)
        oChildAcctData.Columns.Add("UID")
        oChildAcctData.Columns.Add("PWD")
        oChildAcctData.Columns.Add("DispName")

        '检查符合条件的数目
        If CheckEmpty(oTmp1) Then Exit Function
        '模糊匹配
        For X As Integer = 0 To oTmp1.Rows.Count - 1
            ' Rows with an empty unit code are skipped. Worked row: unit code 01, name N, year
            ' 2020 gives ZtBh "01", ZtName "01|N(2020)", Database "USER012020" and DispName "N".
            If FormatValue(oTmp1.Rows(X)(0), iDataFormat.StringType) <> "" Then
                oRow = oChildAcctData.NewRow
                '帐套编码
                oRow("ZtBh") = FormatValue(oTmp1.Rows(X)(0), iDataFormat.StringType)
                '帐套名称
                oRow("ZtName") = FormatValue(oTmp1.Rows(X)(1), iDataFormat.StringType)
                oRow("ServerName") = CurrentMainConfig.ConnectParamter.Server
                oRow("Database") = FormatValue(oTmp1.Rows(X)(4), iDataFormat.StringType)
                oRow("DBType") = CurrentMainConfig.DataBaseType
                oRow("UID") = CurrentMainConfig.ConnectParamter.User
                oRow("PWD") = CurrentMainConfig.ConnectParamter.Password
                oRow("DispName") = FormatValue(oTmp1.Rows(X)(2), iDataFormat.StringType)
                oChildAcctData.Rows.Add(oRow)
            End If
        Next

        OnLoadAcct = oChildAcctData
    End Function

    ''' <summary>
    ''' For Oracle the table is prefixed with the current row's mDBName as owner; other types get
    ''' the bare name. An alias, when given, follows after one space, so ("km", "k") gives "km k"
    ''' outside Oracle.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If CurrentMainConfig.DataBaseType = DbCate.Oracle Then
            fn_TBName = CurrentRowItem.ExpPara("mDBName") & "." & sTableName
        Else
            fn_TBName = sTableName
        End If

        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' Always returns an empty string; GetAccounts fills CompanyName from each row's DispName
    ''' instead.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        GetCompanyName = ""
    End Function


    ''' <summary>
    ''' Lists the years available for the current account set as a continuous range.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of System.Int32)
        GetYears = Nothing

        Dim oNewYears As New List(Of System.Int32)

        Dim sTmp As String = ""
        Dim oRs As System.Data.DataTable
        Dim xBegYear, xEndYear As Integer

        '检查年度是否合理
        For X As Integer = 1 To 12
            If X > 1 Then sTmp &= ControlChars.NewLine & " union "
            ' First choice: the distinct years of pzrq across the twelve period tables z_pz01 to
            ' z_pz12, sorted ascending.
            sTmp &= ControlChars.NewLine & " select distinct year(pzrq) from " & fn_TBName("z_pz" & Format(X, "00"))
        Next
        sTmp &= ControlChars.NewLine & " order by 1"

        CurrentRowItem.ItemConn.CommandText = sTmp
        oRs = CurrentRowItem.ItemConn.GetDataTable

        ' Only when no voucher dates exist does it fall back to the years found in z_jzbz's yj01
        ' to yj12, using the same year extraction as OnGetKingDeeOption.
        If CheckEmpty(oRs) Then

            sTmp = ""
            For X As Integer = 1 To 12
                If X = 1 Then
                    sTmp = "select distinct "
                Else
                    sTmp &= ControlChars.NewLine & " UNION "
                    sTmp &= ControlChars.NewLine & " select distinct "
                End If
                sTmp &= ControlChars.NewLine & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "convert(varchar(10),yj" & Format(X, "00") & ",102)", 1, 4)
                sTmp &= ControlChars.NewLine & " from " & fn_TBName("z_jzbz") & " where yj" & Format(X, "00") & " is not null"
            Next
            sTmp &= ControlChars.NewLine & " order by 1"

            CurrentRowItem.ItemConn.CommandText = sTmp
            oRs = CurrentRowItem.ItemConn.GetDataTable

            If CheckEmpty(oRs) Then Exit Function

            xBegYear = FormatValue(oRs.Rows(0)(0), iDataFormat.IntegerType)
            xEndYear = FormatValue(oRs.Rows(oRs.Rows.Count - 1)(0), iDataFormat.IntegerType)


        Else
            xBegYear = FormatValue(oRs.Rows(0)(0), iDataFormat.IntegerType)
            xEndYear = FormatValue(oRs.Rows(oRs.Rows.Count - 1)(0), iDataFormat.IntegerType)

        End If

        ' The list covers every year from the first to the last found, filling gaps: years 2018
        ' and 2020 give 2018, 2019 and 2020. When both queries return nothing the function returns
        ' Nothing.
        If xBegYear <= xEndYear Then
            For X As Integer = xBegYear To xEndYear
                oNewYears.Add(X)
            Next
        End If

        GetYears = oNewYears
    End Function

    ''' <summary>
    ''' Lists the distinct months that occur among the z_jzbz dates.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of System.Int32)
        GetPeriods = Nothing

        Dim oNewPeriods As New List(Of System.Int32)


        Dim sTmp As String
        Dim oRs As New System.Data.DataTable

        '加载期间

        sTmp = ""
        For X As Integer = 1 To 12
            If X = 1 Then
                sTmp = "select distinct "
            Else
                sTmp &= ControlChars.NewLine & " UNION "
                sTmp &= ControlChars.NewLine & " select distinct "
            End If
            ' Same month extraction as OnGetKingDeeOption: characters 6 and 7 of the yyyy.mm.dd
            ' text of each non-null yj column.
            sTmp &= ControlChars.NewLine & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "convert(varchar(10),yj" & Format(X, "00") & ",102)", 6, 2)
            sTmp &= ControlChars.NewLine & " from " & fn_TBName("z_jzbz") & " where yj" & Format(X, "00") & " is not null"
        Next
        sTmp &= ControlChars.NewLine & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sTmp
        oRs = CurrentRowItem.ItemConn.GetDataTable

        ' Returns Nothing when no month is found; otherwise the months in ascending order, such as
        ' 1, 2, 3 when the stored dates fall in those months.
        If CheckEmpty(oRs) Then
            Exit Function
        End If

        For X As Integer = 0 To oRs.Rows.Count - 1
            oNewPeriods.Add(FormatValue(oRs.Rows(X)(0), iDataFormat.IntegerType))
        Next

        GetPeriods = oNewPeriods
    End Function

    '传送科目定义文件
    '需要根据系统型号确保科目定义是否写成了文件
    Protected Overrides Function TransferDefine() As Boolean
        ' GetDefineData supplies the statement; this method only forwards the TranData result.
        TransferDefine = CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean

        TransferPeriod = False
        ' The statement comes from GetPeriodSQL with the Access type and 0; the False assigned
        ' just before is always overwritten by this result.
        TransferPeriod = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Access, 0))
    End Function

    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        ' Four UNION ALL branches share one layout and only the first names its columns, so every
        ' branch keeps the same six columns in the same order: type code, code, name, parent,
        ' level and detail flag.
        sSQL &= ControlChars.NewLine & " SELECT " & "'C'" & AppendColName("ProjTypeCode")
        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            ' Type C codes join dqh and dwdm into one string, the same joined value
            ' TransferVoucher sends as ProjCode1 and TransferBalance puts in its second column.
            sSQL &= ControlChars.NewLine & ",dqh || dwdm" & AppendColName("ProjCode")
        Else
            sSQL &= ControlChars.NewLine & ",dqh + dwdm" & AppendColName("ProjCode")
        End If

        sSQL &= ControlChars.NewLine & ",dwmc" & AppendColName("ProjName")
        sSQL &= ControlChars.NewLine & ",''" & AppendColName("ProjParentCode")
        ' Every item is level 1 with detail flag 1 and an empty parent, so the projects form a
        ' flat list.
        sSQL &= ControlChars.NewLine & ",1" & AppendColName("ProjLevel")
        sSQL &= ControlChars.NewLine & ",1" & AppendColName("ProjIsDetail")

        sSQL &= ControlChars.NewLine & " from " & fn_TBName("dwtx")

        sSQL &= ControlChars.NewLine & " union all"
        sSQL &= ControlChars.NewLine & " SELECT " & "'D'"
        sSQL &= ControlChars.NewLine & ",dm"
        sSQL &= ControlChars.NewLine & ",xm"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",1"
        sSQL &= ControlChars.NewLine & ",1"

        sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_bmry")

        sSQL &= ControlChars.NewLine & " union all"
        sSQL &= ControlChars.NewLine & " SELECT " & "'E'"
        sSQL &= ControlChars.NewLine & ",dm"
        sSQL &= ControlChars.NewLine & ",xm"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",1"
        sSQL &= ControlChars.NewLine & ",1"

        sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_gr")

        sSQL &= ControlChars.NewLine & " union all"
        sSQL &= ControlChars.NewLine & " SELECT " & "'P'"
        sSQL &= ControlChars.NewLine & ",dm"
        sSQL &= ControlChars.NewLine & ",mc"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",1"
        sSQL &= ControlChars.NewLine & ",1"

        sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_items")
        ' Sorted by type code, then by code.
        sSQL &= ControlChars.NewLine & " order  by 1,2"

        ' For dBase the whole statement is upper-cased, quoted literals included; the literals
        ' here are already upper case, so they pass unchanged.
        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL = UCase(sSQL)
        End If
        TransferProject = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        sSQL = ""

        ' Each branch selects a constant with DISTINCT from one table, so a type row appears only
        ' when that table has at least one row: an empty z_items gives no P row. NetGroup receives
        ' English type names, every other type the Chinese ones.
        If CurrentRowItem.ExpPara("DBType") = DbCate.NetGroup Then
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'C'" & AppendColName("ProjTypeCode")
            sSQL &= ControlChars.NewLine & " ,'Customer'" & AppendColName("ProjTypeName")
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("dwtx")
            sSQL &= ControlChars.NewLine & " union all"
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'D'" & ",'Department'"
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_bmry")
            sSQL &= ControlChars.NewLine & " union all"
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'E'" & ",'Employee'"
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_gr")
            sSQL &= ControlChars.NewLine & " union all"
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'P'" & ",'Project'"
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_items")
        Else
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'C'" & AppendColName("ProjTypeCode")
            sSQL &= ControlChars.NewLine & " ,'往来核算'" & AppendColName("ProjTypeName")

            sSQL &= ControlChars.NewLine & " from " & fn_TBName("dwtx")

            sSQL &= ControlChars.NewLine & " union all"
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'D'" & ",'部门核算'"
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_bmry")
            sSQL &= ControlChars.NewLine & " union all"
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'E'" & ",'人员核算'"
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_gr")

            sSQL &= ControlChars.NewLine & " union all"
            sSQL &= ControlChars.NewLine & " SELECT distinct " & "'P'" & ",'项目核算'"
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_items")
        End If

        sSQL &= ControlChars.NewLine & " order by 1"

        TransferProjectType = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")
        sSQL &= ControlChars.NewLine & ",k.kmmc" & AppendColName("AcctName")
        ' AcctCate is the first character of the account code, so "1001" gives "1".
        sSQL &= ControlChars.NewLine & "," & Core.SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "k.kmdm", 1, 1) & AppendColName("AcctCate")
        ' AcctDC comes from NG_DC, which gives 1 or -1 for each account.
        sSQL &= ControlChars.NewLine & "," & NG_DC("k") & AppendColName("AcctDC")

        ' AcctProjCount adds one flag per project type, and AcctProjTypeCode1 to 4 name the types
        ' as C, E, D and P. On Oracle an account with kmxz '3', bm 0 and at least one z_projkm row
        ' counts 1 + 0 + 1 = 2, with codes C, empty, empty and P.
        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            sSQL &= ControlChars.NewLine & ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
            sSQL &= ControlChars.NewLine & "+decode(k.bm,null,0,0,0,1)"

            ' max(p.dm) relies on the left join to z_projkm and the GROUP BY below; it is null
            ' when the account has no z_projkm row.
            sSQL &= ControlChars.NewLine & "+decode(max(p.dm),null,0,1)" & AppendColName("AcctProjCount")

            sSQL &= ControlChars.NewLine & ",decode(k.kmxz,'3','C','5','C','')" & AppendColName("AcctProjTypeCode1")
            sSQL &= ControlChars.NewLine & ",decode(k.kmxz,'6','E','')" & AppendColName("AcctProjTypeCode2")
            sSQL &= ControlChars.NewLine & ",decode(k.bm,null,'',0,'','D')" & AppendColName("AcctProjTypeCode3")
            sSQL &= ControlChars.NewLine & ",decode(max(p.dm),null,'','P')" & AppendColName("AcctProjTypeCode4")
        Else
            '开放成必选项为方便他们使用该模块
            sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "1", "0"})

            ' Outside Oracle the first flag is also set when z_proj holds a row for the account,
            ' and kmxz '6' is counted by its own flag. Each GetSQLCase array lists a condition,
            ' its value and a default, in the same way the Oracle decode lists its pairs.
            sSQL &= ControlChars.NewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"k.kmxz='6'", "1", "0"})
            sSQL &= ControlChars.NewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"k.bm<>0", "1", "0"})

            ' dBase counts the z_projkm rows with iif inside a correlated subquery; other types
            ' test max(p.dm) for null. Either way this term is 0 or 1.
            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL &= ControlChars.NewLine & "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm", "p")
                sSQL &= ControlChars.NewLine & " where p.kmdm=k.kmdm)" & AppendColName("AcctProjCount")
            Else
                sSQL &= ControlChars.NewLine & " +(case when (select max(p.dm) from " & fn_TBName("z_projkm", "p") & " where p.kmdm=k.kmdm) is null then 0 else 1 end)" & AppendColName("AcctProjCount")
            End If

            sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "'C'"}) & AppendColName("AcctProjTypeCode1")
            sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"k.kmxz='6'", "'E'"}) & AppendColName("AcctProjTypeCode2")
            sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"k.bm<>0", "'D'"}) & AppendColName("AcctProjTypeCode3")

            ' The P code comes from a correlated DISTINCT subquery over z_projkm, giving 'P' when
            ' any row matches the account.
            sSQL &= ControlChars.NewLine & ",(select distinct 'P' from " & fn_TBName("z_projkm", "p") & " where k.kmdm=p.kmdm)" & AppendColName("AcctProjTypeCode4")
        End If


        ' The left join can yield several rows per account, one per z_projkm row; grouping by the
        ' km columns folds them back into one, and yefx is in the list because NG_DC reads it.
        sSQL &= ControlChars.NewLine & " From " & fn_TBName("km", "k")
        sSQL &= ControlChars.NewLine & " left join "
        sSQL &= ControlChars.NewLine & fn_TBName("z_projkm", "p")
        sSQL &= ControlChars.NewLine & " on k.kmdm=p.kmdm "
        sSQL &= ControlChars.NewLine & " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"

        sSQL &= ControlChars.NewLine & " Order by k.kmdm"

        ' Upper-cased for dBase; the literals C, D, E and P are already upper case.
        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL = UCase(sSQL)
        End If

        TransferAccount = CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns an SQL expression giving 1 or -1 for an account. yefx '1' gives 1 and '2' gives -1;
    ''' any other yefx falls back to the first character of kmdm, where '1' or '4' gives 1 and
    ''' anything else -1. So a null yefx with kmdm "4101" gives 1, with "2202" gives -1. A given
    ''' alias is prefixed with a dot.
    ''' </summary>
    Private Function NG_DC(Optional ByVal sAlias As String = "") As String
        If sAlias <> "" Then sAlias &= "."
        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else
            Return SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {sAlias & "yefx='1'", "1", sAlias & "yefx='2'", "-1", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), sAlias & "kmdm", 1, 1) & "= '1'", "1", SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), sAlias & "kmdm", 1, 1) & "= '4'", "1", "-1"})})
        End If
    End Function
    ''' <summary>
    ''' Reads the type value from pzlx where selected is 1 through GetValue; any exception, such as
    ''' an unreadable table, yields 1. TransferVoucher compares the result with 5 and otherwise
    ''' passes it to NG_PZType.
    ''' </summary>
    Private Function NG_PZTypeID() As Integer
        Try
            Dim oTmp As System.Data.DataTable
            oTmp = New System.Data.DataTable
            Dim objRecordSet As Object = CreateObject("ADODB.Recordset")
            objRecordSet.CursorLocation = 3
            Dim sTmp As String

            sTmp = "Select type "
            sTmp &= " From " & fn_TBName("pzlx")
            sTmp &= " Where selected = 1"

            CurrentRowItem.ItemConn.CommandText = sTmp
            NG_PZTypeID = CurrentRowItem.ItemConn.GetValue
        Catch ex As Exception
            NG_PZTypeID = 1
        End Try
    End Function

    ''' <summary>
    ''' Builds vCase from the distinct seq values in gz_kx with id below 81 and a non-empty mc,
    ''' returning True once built. An empty result returns False with vCase unchanged; any runtime
    ''' error jumps to L0 and also returns False.
    ''' </summary>
    Private Function NG_GZ() As Boolean
        On Error GoTo L0
        Dim oRs As System.Data.DataTable
        Dim iVal As Integer
        NG_GZ = False

        Dim sTmp As String = "select distinct seq "
        sTmp &= " from " & fn_TBName("gz_kx")
        sTmp &= " where id < 81"
        sTmp &= " and not mc is null"
        sTmp &= " and mc <> ''"
        sTmp &= " order by seq"

        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sTmp = UCase(sTmp)
        End If
        CurrentRowItem.ItemConn.CommandText = sTmp
        oRs = CurrentRowItem.ItemConn.GetDataTable

        If CheckEmpty(oRs) Then Exit Function
        ' Layout after the loop: condition, column, condition, column, and finally "0" as the
        ' default. For seq 3 and 7 it holds k.seq=3, d.item03, k.seq=7, d.item07, 0, so UBound is
        ' 4.
        ReDim vCase(0)
        iVal = 0
        For X As Integer = 0 To oRs.Rows.Count - 1
            iVal = iVal + 1
            ' Each pass grows the array by two slots and keeps the earlier pairs: pass 1 fills
            ' indexes 0 and 1, pass 2 fills 2 and 3; the last slot, at iVal*2, is filled after the
            ' loop.
            ReDim Preserve vCase(iVal * 2)
            vCase((iVal - 1) * 2) = "k.seq=" & FormatValue(oRs.Rows(X)(0), iDataFormat.IntegerType)
            ' Format pads the seq to two digits, so seq 3 reads the column d.item03.
            vCase((iVal * 2) - 1) = "d.item" & Format(oRs.Rows(X)(0), "00")
        Next
        vCase(iVal * 2) = "0"

        NG_GZ = True
        Exit Function
L0:
        Exit Function
    End Function

    ''' <summary>
    ''' Turns a type id into an SQL expression for the voucher group: a constant for jiezhang,
    ''' otherwise a mapping from pzlx values to labels with a fallback. NetGroup and dBase produce
    ''' two-letter Latin codes, while Oracle and the other types produce Chinese labels; an id
    ''' matching no case yields an empty string.
    ''' </summary>
    Private Function NG_PZType(ByVal iPZTypeID As Long) As String
        NG_PZType = ""
        If CurrentRowItem.ExpPara("DBType") = DbCate.NetGroup Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then 'SK'"
                    NG_PZType &= " when p.pzlx='2' then 'FK'"
                    NG_PZType &= " else 'ZZ'"
                    NG_PZType &= " end "
                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then 'XS' "
                    NG_PZType &= " when p.pzlx='2' then 'XF' "
                    NG_PZType &= " when p.pzlx='3' then 'YS' "
                    NG_PZType &= " when p.pzlx='4' then 'YF' "
                    NG_PZType &= " else 'ZZ' "
                    NG_PZType &= " end"
                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then 'XJ' "
                    NG_PZType &= " when p.pzlx='2' then 'YH' "
                    NG_PZType &= " else 'ZZ' "
                    NG_PZType &= " end "
            End Select
        ElseIf CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    ' The dBase forms use nested iif on the bare pzlx column without the p. alias;
                    ' pzlx '2' gives 'FK', and anything other than '1' or '2' gives 'ZZ'.
                    NG_PZType &= " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                Case eNGPzType.xianshou
                    NG_PZType &= " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                Case eNGPzType.xianyin
                    NG_PZType &= " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
            End Select
        ElseIf CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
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
                    NG_PZType &= " when p.pzlx='1' then '收款'"
                    NG_PZType &= " when p.pzlx='2' then '付款'"
                    NG_PZType &= " else '转帐'"
                    NG_PZType &= " end "

                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then '现收' "
                    NG_PZType &= " when p.pzlx='2' then '现付' "
                    NG_PZType &= " when p.pzlx='3' then '银收' "
                    NG_PZType &= " when p.pzlx='4' then '银付' "
                    NG_PZType &= " else '转帐' "
                    NG_PZType &= " end"
                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType &= " when p.pzlx='1' then '现金' "
                    NG_PZType &= " when p.pzlx='2' then '银行' "
                    NG_PZType &= " else '转帐' "
                    NG_PZType &= " end "
            End Select
        End If
    End Function

    Protected Overrides Function TransferBalance() As Boolean

        ' Builds one UNION ALL of five blocks that give the opening balance and quantity per
        ' account and project before BegPeriod: ledger totals from hz and slhz, then z_dwwl,
        ' z_grwl, bmhz and z_proj. Only the first block names its eight columns, so every block
        ' keeps the order code, four project columns, balance, quantity.
        Dim sSQL As String = ""

        '1.获取期初
        Dim sBebitSum As String = ""
        Dim sBebitQty As String = ""
        ' Collects the movements of months 1 to BegPeriod - 1: for BegPeriod 3 the text is " +
        ' jfe01 - dfe01 + jfe02 - dfe02", each column wrapped by N2Z; for BegPeriod 1 it stays
        ' empty.
        For X As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sBebitSum &= " + " & N2Z("h.jfe" & Format(X, "00"), "0") & " - " & N2Z("h.dfe" & Format(X, "00"), "0")
            sBebitQty &= " + " & N2Z("s.ssl" & Format(X, "00"), "0") & " - " & N2Z("s.fsl" & Format(X, "00"), "0")
        Next

        sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")
        '主体对象
        For X As Integer = 1 To 4
            sSQL &= ControlChars.NewLine & ",''"
            Select Case X
                Case 1
                    sSQL &= ControlChars.NewLine & AppendColName("AcctProjTypeCode1")
                Case 2
                    sSQL &= ControlChars.NewLine & AppendColName("AcctProjTypeCode2")
                Case 3
                    sSQL &= ControlChars.NewLine & AppendColName("AcctProjTypeCode3")
                Case 4
                    sSQL &= ControlChars.NewLine & AppendColName("AcctProjTypeCode4")
            End Select
        Next

        '年初余额
        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            ' Opening balance = (ncye signed by jhd + jlje - dlje + earlier month movements) times
            ' NG_DC. With ncye 100, jhd '1', jlje 0, dlje 0, jfe01 50, dfe01 20, dfe02 10 and
            ' BegPeriod 3: 100 + 50 - 20 - 10 = 120, then 120 or -120 by the account's sign.
            sSQL &= ControlChars.NewLine & ",(" & N2Z("h.ncye", "0") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sBebitSum & ") *" & NG_DC("k") & AppendColName("BegBal")
            '数量
            sSQL &= ControlChars.NewLine & ",(" & N2Z("s.ncjcsl", "0") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sBebitQty & ")" & AppendColName("BegQty")
        Else
            ' The non-Oracle form builds the same sums, using GetSQLCase for the jhd and sf signs.
            sSQL &= ControlChars.NewLine & ",(" & N2Z("h.ncye", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"h.jhd='1'", "1", "-1"}) & " + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sBebitSum & ") *" & NG_DC("k") & AppendColName("BegBal")
            sSQL &= ControlChars.NewLine & ",(" & N2Z("s.ncjcsl", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"s.sf=1", "1", "-1"}) & " + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sBebitQty & ")" & AppendColName("BegQty")
        End If
        sSQL &= ControlChars.NewLine & " from "
        sSQL &= ControlChars.NewLine & " (" & fn_TBName("km", "k")
        sSQL &= ControlChars.NewLine & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
        ' slhz is left-joined, so accounts without quantity rows still appear, with a quantity of
        ' 0 through N2Z; hz is inner-joined, so an account needs an hz row to appear.
        sSQL &= ControlChars.NewLine & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

        ''由于此处与结构一致不再处理和添加标识列。

        '部门项目选择
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " union all"
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " SELECT k.kmdm"
        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            sSQL &= ControlChars.NewLine & ",d.dqh||d.dwdm"
        Else
            sSQL &= ControlChars.NewLine & ",d.dqh+d.dwdm"
        End If
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",d.bmry"
        sSQL &= ControlChars.NewLine & ",''"
        ' Sums debit minus credit per project from z_dwwl rows of months before BegPeriod, signed
        ' by NG_DC; only accounts with kmxz '3' or '5' are taken.
        sSQL &= ControlChars.NewLine & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"

        ' dBase sends a zero quantity here; the other types add sl when j is null and subtract it
        ' otherwise.
        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL &= ControlChars.NewLine & ",0"
        ElseIf CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            sSQL &= ControlChars.NewLine & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            sSQL &= ControlChars.NewLine & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"d.j is null", "1", " -1"}) & " * d.sl)"
        End If

        sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_dwwl", "d")
        sSQL &= ControlChars.NewLine & "," & fn_TBName("km", "k")
        sSQL &= ControlChars.NewLine & " where (k.kmxz='3' or k.kmxz='5')"
        sSQL &= ControlChars.NewLine & " and d.mon < " & CurrentRowItem.BegPeriod
        sSQL &= ControlChars.NewLine & " and k.kmdm=d.kmdm"

        ' Grouping by dqh, dwdm and bmry gives one row per account, joined code and bmry value.
        sSQL &= ControlChars.NewLine & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"

        '客户银行账
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " union all"
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " SELECT k.kmdm"
        sSQL &= ControlChars.NewLine & ",''"
        ' This block puts d.xm in the third column and the matching z_gr row's bmry in the fourth,
        ' for accounts with kmxz '6'.
        sSQL &= ControlChars.NewLine & ",d.xm"
        sSQL &= ControlChars.NewLine & ",e.bmry"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL &= ControlChars.NewLine & ",0"
        ElseIf CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            sSQL &= ControlChars.NewLine & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            sSQL &= ControlChars.NewLine & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"d.j is null", "1", " -1"}) & " * d.sl)"
        End If

        sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_grwl", "d")
        sSQL &= ControlChars.NewLine & "," & fn_TBName("km", "k")
        sSQL &= ControlChars.NewLine & "," & fn_TBName("z_gr", "e")
        sSQL &= ControlChars.NewLine & " where k.kmxz='6'"
        sSQL &= ControlChars.NewLine & " and d.mon < " & CurrentRowItem.BegPeriod
        sSQL &= ControlChars.NewLine & " and k.kmdm=d.kmdm"
        sSQL &= ControlChars.NewLine & " and d.xm=e.dm"

        sSQL &= ControlChars.NewLine & " group by k.kmdm,d.xm,e.bmry"

        '部门
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " union all"
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " SELECT d.kmdm"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",d.dm"
        sSQL &= ControlChars.NewLine & ",''"


        '1.获取期初
        sBebitSum = ""
        sBebitQty = ""
        ' The month sums are rebuilt for bmhz under alias d, which carries the same per-month
        ' jfeNN, dfeNN, sslNN and fslNN columns as hz and slhz.
        For X As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sBebitSum &= " + " & N2Z("d.jfe" & Format(X, "00"), "0") & " - " & N2Z("d.dfe" & Format(X, "00"), "0")
            sBebitQty &= " + " & N2Z("d.ssl" & Format(X, "00"), "0") & " - " & N2Z("d.fsl" & Format(X, "00"), "0")
        Next
        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            sSQL &= ControlChars.NewLine & ",(" & N2Z("d.ncye", "0") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje", "0") & " - " & N2Z("d.dlje", "0") & sBebitSum & ") *" & NG_DC("k")
            ' The quantity sign here comes from k.sf on km rather than from the data table.
            sSQL &= ControlChars.NewLine & ",(" & N2Z("d.ncjcsl", "0") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl", "0") & " - " & N2Z("d.fljsl", "0") & sBebitQty & ")"
        Else
            sSQL &= ControlChars.NewLine & ",(" & N2Z("d.ncye", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"d.jhd='1'", "1", "-1"}) & " + " & N2Z("d.jlje", "0") & " - " & N2Z("d.dlje", "0") & sBebitSum & ") *" & NG_DC("k")
            sSQL &= ControlChars.NewLine & ",(" & N2Z("d.ncjcsl", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"k.sf=1", "1", "-1"}) & " + " & N2Z("d.sljsl", "0") & " - " & N2Z("d.fljsl", "0") & sBebitQty & ")"
        End If


        sSQL &= ControlChars.NewLine & " from " & fn_TBName("bmhz", "d")
        sSQL &= ControlChars.NewLine & "," & fn_TBName("km", "k")

        ' bmhz rows are used for accounts whose kmxz is not 3, 5 or 6 and whose bm is 1; this
        ' block has no grouping, so each bmhz row stays one row.
        sSQL &= ControlChars.NewLine & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSQL &= ControlChars.NewLine & " and k.bm=1"
        sSQL &= ControlChars.NewLine & " and k.kmdm=d.kmdm"
        '其他项目项目全部选择
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " union all"
        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " SELECT k.kmdm"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",''"
        sSQL &= ControlChars.NewLine & ",d.dm"
        sSQL &= ControlChars.NewLine & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"

        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            sSQL &= ControlChars.NewLine & ",sum(decode(d.j,null,1,-1) * d.sl)"
        Else
            sSQL &= ControlChars.NewLine & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"d.j is null", "1", " -1"}) & " * d.sl)"
        End If

        sSQL &= ControlChars.NewLine & " from " & fn_TBName("z_proj", "d")
        sSQL &= ControlChars.NewLine & "," & fn_TBName("km", "k")
        ' z_proj covers the remaining accounts of the same kinds whose bm is not 1 or is null,
        ' filtered by voucher date instead of month.
        sSQL &= ControlChars.NewLine & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSQL &= ControlChars.NewLine & " and (k.bm<>1 or k.bm is null)"
        If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
            ' The cut-off is the first day of BegPeriod in the row's year: year 2020 and BegPeriod
            ' 4 give 2020-04-01, and only earlier pzrq values count.
            sSQL &= ControlChars.NewLine & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
        ElseIf CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL &= ControlChars.NewLine & " and d.pzrq < CDate('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "')"
        Else
            sSQL &= ControlChars.NewLine & " and d.pzrq < '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1) & "'"
        End If
        sSQL &= ControlChars.NewLine & " and k.kmdm=d.kmdm"
        sSQL &= ControlChars.NewLine & " group by k.kmdm,d.dm"

        sSQL &= ControlChars.NewLine
        sSQL &= ControlChars.NewLine & " Order By 1"
        ' Appends ,2,3,4,5, so the result is ordered by all five key columns.
        For X As Integer = 1 To 4
            sSQL &= ControlChars.NewLine & "," & X + 1
        Next

        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL = UCase(sSQL)
        End If

        TransferBalance = CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Wraps a column in the provider's null-replacement expression for the current row's DBType,
    ''' so a missing month or total adds in as the default (0 unless given) instead of turning the
    ''' whole SQL sum null.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)
    End Function

    '全年余额表
    Protected Overrides Function TransferBalanceFull() As Boolean
        ' Builds one statement per period from BegPeriod to EndPeriod and sends each on its
        ' own. A failed send stops the loop and returns False.
        Dim sSQL As String = ""
        Dim sBebitBalField As String
        Dim sCreditBalField As String
        Dim sBebitQtyField As String
        Dim sCreditQtyField As String
        Dim sBebitSum As String
        Dim sBebitQty As String
        ' For period X the opening balance adds months 1 to X - 1, and the debit and credit
        ' columns are month X itself; for X = 1 the inner loop adds nothing, leaving the
        ' year-start figure plus jlje - dlje.
        For X As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            sSQL = "SELECT k.kmdm " & AppendColName("Code")
            sSQL &= ControlChars.NewLine & "," & X & AppendColName("IntPeriod")

            sBebitBalField = ""
            sCreditBalField = ""
            sBebitQtyField = ""
            sCreditQtyField = ""

            '1.获取期初
            sBebitSum = ""
            sBebitQty = ""
            For Y As Integer = 1 To X - 1
                sBebitSum &= " + " & N2Z("h.jfe" & Format(Y, "00"), "0") & " - " & N2Z("h.dfe" & Format(Y, "00"), "0")
                sBebitQty &= " + " & N2Z("s.ssl" & Format(Y, "00"), "0") & " - " & N2Z("s.fsl" & Format(Y, "00"), "0")
            Next

            sBebitBalField = N2Z("h.jfe" & Format(X, "00"), "0")
            sCreditBalField = N2Z("h.dfe" & Format(X, "00"), "0")
            sBebitQtyField = N2Z("s.ssl" & Format(X, "00"), "0")
            sCreditQtyField = N2Z("s.fsl" & Format(X, "00"), "0")

            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                sSQL &= ControlChars.NewLine & ",(" & N2Z("h.ncye", "0") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sBebitSum & ") *" & NG_DC("k") & AppendColName("BegBal")
                '数量
                sSQL &= ControlChars.NewLine & ",(" & N2Z("s.ncjcsl", "0") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sBebitQty & ")" & AppendColName("BegQty")
            Else
                sSQL &= ControlChars.NewLine & ",(" & N2Z("h.ncye", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"h.jhd='1'", "1", "-1"}) & " + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sBebitSum & ") *" & NG_DC("k") & AppendColName("BegBal")
                '数量
                sSQL &= ControlChars.NewLine & ",(" & N2Z("s.ncjcsl", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"s.sf=1", "1", "-1"}) & " + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sBebitQty & ")" & AppendColName("BegQty")
            End If

            ' Month X's movements follow the opening figures, and every row of the statement
            ' carries X in the IntPeriod column.
            sSQL &= ControlChars.NewLine & "," & sBebitBalField & AppendColName("DebitBal")
            sSQL &= ControlChars.NewLine & "," & sCreditBalField & AppendColName("CreditBal")
            sSQL &= ControlChars.NewLine & "," & sBebitQtyField & AppendColName("DebitQty")
            sSQL &= ControlChars.NewLine & "," & sCreditQtyField & AppendColName("CreditQty")

            sSQL &= ControlChars.NewLine & " from "
            sSQL &= ControlChars.NewLine & " (" & fn_TBName("km", "k")
            sSQL &= ControlChars.NewLine & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
            sSQL &= ControlChars.NewLine & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

            sSQL &= ControlChars.NewLine
            sSQL &= ControlChars.NewLine & " Order By 1"

            If Not CurrentTransfer.TranData(sSQL) Then Return False
        Next

        TransferBalanceFull = True

    End Function

    '传送凭证
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""

        Dim iPzTypeID As Integer

        ' Read once before the statement is built and used in every period branch.
        iPzTypeID = NG_PZTypeID()

        '按月读取
        sSQL = ""
        ' One SELECT per period table joined by UNION ALL: BegPeriod 2 to EndPeriod 4 gives three
        ' branches over z_pz02, z_pz03 and z_pz04, each tagged with its own period number.
        For X As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If X > CurrentRowItem.BegPeriod Then sSQL &= ControlChars.NewLine & ControlChars.NewLine & " UNION ALL " & ControlChars.NewLine

            sSQL &= ControlChars.NewLine & " Select NULL" & AppendColName("Flag")
            sSQL &= ControlChars.NewLine & ",p.pzrq" & AppendColName("MakeDate")

            sSQL &= ControlChars.NewLine & "," & X & AppendColName("IntPeriod")

            ' dBase gets an empty group; id 5 reads the label from pzlxzdy (joined as t on Oracle,
            ' a subquery elsewhere); any other id uses the expression from NG_PZType.
            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL &= ControlChars.NewLine & ",''"
            ElseIf iPzTypeID <> 5 Then
                sSQL &= ControlChars.NewLine & "," & NG_PZType(iPzTypeID)
            Else
                If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                    sSQL &= ControlChars.NewLine & ",t.mc"
                Else
                    sSQL &= ControlChars.NewLine & ",(select mc from " & fn_TBName("pzlxzdy") & " where dm=p.pzlx)"
                End If
            End If

            sSQL &= ControlChars.NewLine & AppendColName("VchGroup")

            sSQL &= ControlChars.NewLine & " ,p.pzh" & AppendColName("GroupNum")
            sSQL &= ControlChars.NewLine & " ,p.fj" & AppendColName("AttachmentCount")
            sSQL &= ControlChars.NewLine & " ,p.kmdm" & AppendColName("AcctCode")
            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                sSQL &= ControlChars.NewLine & " ,p.dqh || p.dwdm"
            Else
                sSQL &= ControlChars.NewLine & " ,p.dqh + p.dwdm"
            End If

            sSQL &= ControlChars.NewLine & AppendColName("ProjCode1")
            sSQL &= ControlChars.NewLine & " ,p.lxr" & AppendColName("ProjCode2")
            sSQL &= ControlChars.NewLine & " ,p.bmry" & AppendColName("ProjCode3")

            If CurrentRowItem.ExpPara("DBType") <> DbCate.dBase Then
                ' ProjCode4 prefers p.proj and falls back to x.proj when it is null; dBase reads
                ' only p.proj, as it has no z_pzxm join.
                sSQL &= ControlChars.NewLine & " ," & N2Z("p.proj", "x.proj")
            Else
                sSQL &= ControlChars.NewLine & " ,p.proj"
            End If

            sSQL &= ControlChars.NewLine & AppendColName("ProjCode4")
            sSQL &= ControlChars.NewLine & " ,p.zy" & AppendColName("Summary")

            If CurrentRowItem.ExpPara("DBType") <> DbCate.dBase Then
                ' Amounts prefer the z_pzxm split values x.j and x.d, falling back to the line's
                ' own p.j and p.d when no split row matched.
                sSQL &= ControlChars.NewLine & " ," & N2Z("x.j", "p.j") & AppendColName("DebitBal")
                sSQL &= ControlChars.NewLine & " ," & N2Z("x.d", "p.d") & AppendColName("CreditBal")

                If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                    ' Quantity goes to the debit side when p.j is not null and to the credit side
                    ' when p.d is not null; a line with both null gets 0 on both sides.
                    sSQL &= ControlChars.NewLine & " ,decode(p.j,null,0,p.sl)" & AppendColName("DebitQty")
                    sSQL &= ControlChars.NewLine & " ,decode(p.d,null,0,p.sl)" & AppendColName("CreditQty")
                Else
                    sSQL &= ControlChars.NewLine & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"p.j is null", "0", "p.sl"}) & AppendColName("DebitQty")
                    sSQL &= ControlChars.NewLine & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"p.d is null", "0", "p.sl"}) & AppendColName("CreditQty")
                End If
            Else
                sSQL &= ControlChars.NewLine & " ,p.j" & AppendColName("DebitBal")
                sSQL &= ControlChars.NewLine & " ,p.d" & AppendColName("CreditBal")
                sSQL &= ControlChars.NewLine & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"p.j is null", "0", "p.sl"}) & AppendColName("DebitQty")
                sSQL &= ControlChars.NewLine & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"p.d is null", "0", "p.sl"}) & AppendColName("CreditQty")
            End If

            sSQL &= ControlChars.NewLine & " ,p.zdy" & AppendColName("MakeUser")
            ' The unnamed p.id and x.id are columns 18 and 19, used by the final ORDER BY; dBase
            ' puts a constant 0 in column 19.
            sSQL &= ControlChars.NewLine & " ,p.id"

            If CurrentRowItem.ExpPara("DBType") <> DbCate.dBase Then
                sSQL &= ControlChars.NewLine & " ,x.id"
            Else
                sSQL &= ControlChars.NewLine & " ,0"
            End If

            sSQL &= ControlChars.NewLine & " From " & fn_TBName("z_pz" & Format(X, "00"), "p")

            If CurrentRowItem.ExpPara("DBType") <> DbCate.dBase Then
                If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then

                    sSQL &= ControlChars.NewLine & "," & fn_TBName("z_pzxm", "x")
                    sSQL &= ControlChars.NewLine & "," & fn_TBName("pzlxzdy", "t")
                    ' Oracle's (+) marks x and t as the optional sides, matching the left join
                    ' used by the other types; the mon test keeps only split rows of the same
                    ' period.
                    sSQL &= ControlChars.NewLine & " where p.pzh=x.pzh(+)"
                    sSQL &= ControlChars.NewLine & " and p.pzlx=x.pzlx(+)"
                    sSQL &= ControlChars.NewLine & " and p.id2=x.id2(+)"
                    sSQL &= ControlChars.NewLine & " and x.mon(+)=" & X
                    sSQL &= ControlChars.NewLine & " and p.pzlx=t.dm(+)"

                Else
                    sSQL &= ControlChars.NewLine & " left join " & fn_TBName("z_pzxm", "x")
                    sSQL &= ControlChars.NewLine & " on p.pzh=x.pzh"
                    sSQL &= ControlChars.NewLine & " and p.pzlx=x.pzlx"
                    sSQL &= ControlChars.NewLine & " and p.id2=x.id2"
                    sSQL &= ControlChars.NewLine & " and x.mon=" & X
                End If
            End If
        Next

        ' Positions: 2 MakeDate, 4 VchGroup, 5 GroupNum, then 18 p.id and 19 x.id, both
        ' descending.
        sSQL &= ControlChars.NewLine & " order by 2,4,5,18 desc,19 desc"

        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL = UCase(sSQL)
        End If

        TransferVoucher = CurrentTransfer.TranData(sSQL)

    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""

        ' fn_Check probes the table; when it cannot be read the statement stays empty and TranData
        ' receives an empty string.
        If fn_Check(fn_TBName("kc_chlb"), "*") Then
            sSQL = "SELECT dm" & AppendColName("ICCode")
            sSQL &= ControlChars.NewLine & ",mc" & AppendColName("ICName")
            ' Categories are flat: no parent, level 1 and detail flag 1.
            sSQL &= ControlChars.NewLine & ",''" & AppendColName("ICParent")
            sSQL &= ControlChars.NewLine & ",1" & AppendColName("ICLevel")
            sSQL &= ControlChars.NewLine & ",1" & AppendColName("ICIsDetail")

            sSQL &= ControlChars.NewLine & " From " & fn_TBName("kc_chlb")
            sSQL &= ControlChars.NewLine & " Order by dm"
        End If

        TransferICCate = CurrentTransfer.TranData(sSQL)

    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""

        ' Types reuse the same kc_chlb rows as the categories, with code and name only.
        If fn_Check(fn_TBName("kc_chlb"), "*") Then
            sSQL = "SELECT dm" & AppendColName("ICTypeCode")
            sSQL &= ControlChars.NewLine & ",mc" & AppendColName("ICTypeName")

            sSQL &= ControlChars.NewLine & " From " & fn_TBName("kc_chlb")
            sSQL &= ControlChars.NewLine & " Order by dm"
        End If

        TransferICType = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""

        If fn_Check(fn_TBName("kc_dm"), "*") Then
            sSQL = "SELECT dm" & AppendColName("ICItemCode")
            sSQL &= ControlChars.NewLine & ",mc" & AppendColName("ICItemName")
            ' chlb fills both ICCateCode and ICTypeCode, linking each item to the kc_chlb rows
            ' sent by TransferICCate and TransferICType.
            sSQL &= ControlChars.NewLine & ",chlb" & AppendColName("ICCateCode")
            sSQL &= ControlChars.NewLine & ",chlb" & AppendColName("ICTypeCode")
            sSQL &= ControlChars.NewLine & ",gg" & AppendColName("ICItemModel")
            sSQL &= ControlChars.NewLine & ",dw" & AppendColName("ICItemUnit")
            sSQL &= ControlChars.NewLine & ",dj_j" & AppendColName("PlanPrice")
            sSQL &= ControlChars.NewLine & ",0" & AppendColName("SalePrice")
            sSQL &= ControlChars.NewLine & ",0" & AppendColName("BuyPrice")
            ' Maps ffid to PriceFlag as 1 to 1, 2 to 3, 4 to 2, 5 to 4, 7 to 6, and any other
            ' value to 2; the GetSQLCase array for the other types lists the same pairs.
            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                sSQL &= ControlChars.NewLine & ",decode(ffid,1,1,2,3,4,2,5,4,7,6,2)"
            Else
                sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"ffid = 1", "1", "ffid = 2", "3", "ffid = 4", "2", "ffid = 5", "4", "ffid = 7", "6", "2"})
            End If
            sSQL &= ControlChars.NewLine & AppendColName("PriceFlag")

            sSQL &= ControlChars.NewLine & " FROM " & fn_TBName("kc_dm")
            ' Only kc_dm rows with ckdm '00' and islb 0 are sent as items; TransferICBal uses the
            ' same filter.
            sSQL &= ControlChars.NewLine & " where ckdm='00'"
            sSQL &= ControlChars.NewLine & " and islb=0 "
            sSQL &= ControlChars.NewLine & " Order by dm "

            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL = UCase(sSQL)
            End If
        End If

        TransferICItem = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""

        If fn_Check(fn_TBName("kc_ck"), "*") Then
            sSQL = "SELECT dm" & AppendColName("ICStockCode")
            sSQL &= ControlChars.NewLine & ",mc" & AppendColName("ICStockName")

            sSQL &= ControlChars.NewLine & " FROM " & fn_TBName("kc_ck")
            ' Stock code '00' is left out, the same code that selects item rows in kc_dm.
            sSQL &= ControlChars.NewLine & " Where dm<>'00' "
            sSQL &= ControlChars.NewLine & " Order by dm"

            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL = UCase(sSQL)
            End If
        End If

        TransferICStock = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""

        ' The presence of kc_yt gates a statement that reads both kc_ly and kc_yt.
        If fn_Check(fn_TBName("kc_yt"), "*") Then

            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                ' kc_ly codes get the prefix '01' and flag 0, kc_yt codes '02' and flag 1;
                ' TransferICList builds the same prefixes from m.lydm and m.ytdm, so its list rows
                ' match these types.
                sSQL = "Select '01' || dm"
            Else
                sSQL = "Select '01' + dm"
            End If
            sSQL &= ControlChars.NewLine & AppendColName("ICBussCode")
            sSQL &= ControlChars.NewLine & ",mc" & AppendColName("ICBussName")
            sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICBussTypeFlag")

            sSQL &= ControlChars.NewLine & " from " & fn_TBName("kc_ly")
            sSQL &= ControlChars.NewLine & " union all"
            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                sSQL &= ControlChars.NewLine & " Select '02' || dm"
            Else
                sSQL &= ControlChars.NewLine & " Select '02' + dm"
            End If
            sSQL &= ControlChars.NewLine & ",mc"
            sSQL &= ControlChars.NewLine & ",1"

            sSQL &= ControlChars.NewLine & " from " & fn_TBName("kc_yt")
            sSQL &= ControlChars.NewLine & " order by 1"

            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL = UCase(sSQL)
            End If
        End If

        TransferICBussType = CurrentTransfer.TranData(sSQL)
    End Function
    '库存余额表
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""

        If fn_Check(fn_TBName("kc_dm"), "*") Then

            '分月，数量金额一起传输，如果金额和数量为0时，也传输一行记录
            For X As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
                Dim sQCSL, sQCJE, sQCJH As String
                Dim sLJRKSL, sLJRKJE, sLJRKJH As String
                Dim sLJCKSL, sLJCKJE, sLJCKJH As String

                If X > CurrentRowItem.BegPeriod Then sSQL &= ControlChars.NewLine & ControlChars.NewLine & " union all " & ControlChars.NewLine

                ' Opening expressions for period X start from ncjcsl, ncye and ncye_j with their
                ' sljsl/fljsl, jje/dje and jje_j/dje_j adjustments, then add months 1 to X - 1.
                ' Month columns here are not zero-padded: month 3 reads ssl3, not ssl03.
                sQCSL = N2Z("ncjcsl") & "+" & N2Z("sljsl") & "-" & N2Z("fljsl")
                sQCJE = N2Z("ncye") & "+" & N2Z("jje") & "-" & N2Z("dje")
                sQCJH = N2Z("ncye_j") & "+" & N2Z("jje_j") & "-" & N2Z("dje_j")

                For Y As Integer = 1 To X - 1
                    sQCSL &= "+" & N2Z("ssl" & Y) & "-" & N2Z("fsl" & Y)
                    sQCJE &= "+" & N2Z("jje" & Y) & "-" & N2Z("dje" & Y)
                    sQCJH &= "+" & N2Z("jje_j" & Y) & "-" & N2Z("dje_j" & Y)

                Next

                sQCSL = "(" & sQCSL & ")"
                sQCJE = "(" & sQCJE & ")"
                sQCJH = "(" & sQCJH & ")"

                sLJRKSL = "0"
                sLJRKJE = "0"
                sLJRKJH = "0"
                sLJCKSL = "0"
                sLJCKJE = "0"
                sLJCKJH = "0"


                For Y As Integer = 1 To X
                    sLJRKSL &= "+" & N2Z("ssl" & Y)
                    sLJCKSL &= "+" & N2Z("fsl" & Y)

                    sLJRKJE &= "+" & N2Z("jje" & Y)
                    sLJCKJE &= "+" & N2Z("dje" & Y)

                    sLJRKJH &= "+" & N2Z("jje" & Y) & "-" & N2Z("jje_j" & Y)
                    sLJCKJH &= "+" & N2Z("dje" & Y) & "-" & N2Z("dje_j" & Y)

                Next

                sLJRKSL = "(" & sLJRKSL & ")"
                sLJRKJE = "(" & sLJRKJE & ")"
                sLJRKJH = "(" & sLJRKJH & ")"
                sLJCKSL = "(" & sLJCKSL & ")"
                sLJCKJE = "(" & sLJCKJE & ")"
                sLJCKJH = "(" & sLJCKJH & ")"

                sSQL &= ControlChars.NewLine & "SELECT " & X & AppendColName("ICBalPeriod")
                sSQL &= ControlChars.NewLine & ",dm" & AppendColName("ICItemCode")

                sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & sQCSL & AppendColName("ICBegQty")
                sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & sQCJE & AppendColName("ICBegBal")
                sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumRecQty")
                sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumRecBal")
                sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumSendQty")
                sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumSendBal")

                ' These month columns are not wrapped by N2Z, so a null stays null in the Rec and
                ' Send columns while the End columns treat it as 0.
                sSQL &= ControlChars.NewLine & ControlChars.NewLine & ",ssl" & X & AppendColName("ICRecQty")
                sSQL &= ControlChars.NewLine & ",jje" & X & AppendColName("ICRecBal")

                sSQL &= ControlChars.NewLine & ",fsl" & X & AppendColName("ICSendQty")
                sSQL &= ControlChars.NewLine & ",dje" & X & AppendColName("ICSendBal")

                ' Worked numbers for X = 3: ncjcsl 10, ssl1 5, fsl1 2 and fsl2 3 give an opening
                ' of 10 + 5 - 2 - 3 = 10; ssl3 4 and fsl3 1 then give a closing of 10 + 4 - 1 =
                ' 13.
                sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & sQCSL & "+" & N2Z("ssl" & X) & "-" & N2Z("fsl" & X) & AppendColName("ICEndQty")
                sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & sQCJE & "+" & N2Z("jje" & X) & "-" & N2Z("dje" & X) & AppendColName("ICEndBal")

                ' Difference columns are non-zero only for ffid 1, where each is an amount minus
                ' its _j counterpart: jje3 500 and jje_j3 480 give ICRecDiff 20. The closing
                ' difference is the opening difference plus the receipt difference minus the issue
                ' difference.
                If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & ",decode(ffid,1," & sQCJE & "-" & sQCJH & ",0)" & AppendColName("ICBegDiff")
                    sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumRecDiff")
                    sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumSendDiff")

                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & ",decode(ffid,1," & N2Z("jje" & X) & "-" & N2Z("jje_j" & X) & ",0)" & AppendColName("ICRecDiff")
                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & ",decode(ffid,1," & N2Z("dje" & X) & "-" & N2Z("dje_j" & X) & ",0)" & AppendColName("ICSendDiff")
                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & ",decode(ffid,1," & sQCJE & "-" & sQCJH & "+(" & N2Z("jje" & X) & "-" & N2Z("jje_j" & X) & ")-(" & N2Z("dje" & X) & "-" & N2Z("dje_j" & X) & "),0)" & AppendColName("ICEndDiff")
                Else
                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"ffid<>1", "0", sQCJE & "-" & sQCJH}) & AppendColName("ICBegDiff")
                    sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumRecDiff")
                    sSQL &= ControlChars.NewLine & ",0" & AppendColName("ICSumSendDiff")

                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"ffid<>1", "0", N2Z("jje" & X) & "-" & N2Z("jje_j" & X)}) & AppendColName("ICRecDiff")
                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"ffid<>1", "0", N2Z("dje" & X) & "-" & N2Z("dje_j" & X)}) & AppendColName("ICSendDiff")
                    sSQL &= ControlChars.NewLine & ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"ffid<>1", "0", sQCJE & "-" & sQCJH & "+(" & N2Z("jje" & X) & "-" & N2Z("jje_j" & X) & ")-(" & N2Z("dje" & X) & "-" & N2Z("dje_j" & X) & ")"}) & AppendColName("ICEndDiff")
                End If

                sSQL &= ControlChars.NewLine
                sSQL &= ControlChars.NewLine & " FROM " & fn_TBName("kc_dm")

                sSQL &= ControlChars.NewLine & " WHERE ckdm='00' "
                sSQL &= ControlChars.NewLine & " and islb=0"

            Next
            ' The combined periods are ordered by period, then item code.
            sSQL &= ControlChars.NewLine & " ORDER BY 1,2"
            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL = UCase(sSQL)
            End If
        End If
        TransferICBal = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""

        sSQL = ""

        For X As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If X > CurrentRowItem.BegPeriod Then sSQL &= ControlChars.NewLine & ControlChars.NewLine & " union all " & ControlChars.NewLine

            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                ' ICListID = X times 1000000 - id + 1, which stays distinct across periods for ids
                ' from 0 to 999999: period 2 and id 35 give 2000000 - 35 + 1 = 1999966.
                sSQL &= ControlChars.NewLine & "SELECT " & X & " * 1000000 - TO_NUMBER(b.id) + 1"
            ElseIf CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL &= ControlChars.NewLine & "SELECT " & X & " * 1000000 - CLng(b.id) + 1"
            Else
                sSQL &= ControlChars.NewLine & "SELECT " & X & " * 1000000 - Convert(int,b.id) + 1"
            End If
            sSQL &= ControlChars.NewLine & AppendColName("ICListID")

            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                ' pzlx '1' gives '01' + lydm and anything else '02' + ytdm, matching the codes
                ' sent by TransferICBussType.
                sSQL &= ControlChars.NewLine & ",decode(m.pzlx,'1','01'||m.lydm,'02'||m.ytdm)"
            Else
                sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"m.pzlx='1'", "'01'+m.lydm", "'02'+m.ytdm"})
            End If

            sSQL &= ControlChars.NewLine & AppendColName("ICTypeCode")
            sSQL &= ControlChars.NewLine & ",m.ckpzh" & AppendColName("ICListNo")
            sSQL &= ControlChars.NewLine & ",m.pzrq" & AppendColName("ICListDate")
            sSQL &= ControlChars.NewLine & ",m.ckdm" & AppendColName("ICStockCode")
            sSQL &= ControlChars.NewLine & ",'' " & AppendColName("ICSendStockCode")
            sSQL &= ControlChars.NewLine & ",c.dwmc" & AppendColName("ICCustomName")

            sSQL &= ControlChars.NewLine & ",b.dm" & AppendColName("ICItemCode")
            sSQL &= ControlChars.NewLine & ",b.dj" & AppendColName("ICPrice")
            sSQL &= ControlChars.NewLine & ",b.sl" & AppendColName("ICQty")
            sSQL &= ControlChars.NewLine & ",b.je" & AppendColName("ICAmount")
            sSQL &= ControlChars.NewLine & ",b.dj_j" & AppendColName("ICPlanPrice")
            sSQL &= ControlChars.NewLine & ",b.je_j" & AppendColName("ICPlanAmount")
            sSQL &= ControlChars.NewLine & ",m.note" & AppendColName("ICSummary")
            sSQL &= ControlChars.NewLine & ",m.jzy" & AppendColName("ICMaker")
            sSQL &= ControlChars.NewLine & ",m.smon"

            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                ' Each period needs kc_dj, its own kc_mxNN and dwtx; if any of them is unreadable
                ' for any period, the method returns the result of an empty transfer at once and
                ' drops the branches already built.
                If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(X, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
                    ' dBase nests the two joins in parentheses, filters on smon in WHERE and
                    ' applies no jzbz test.
                    sSQL &= ControlChars.NewLine & " FROM (" & fn_TBName("kc_dj") & " m"
                    sSQL &= ControlChars.NewLine & "  inner join " & fn_TBName("kc_mx" & Format(X, "00"), "b") & " on m.pzlx = b.pzlx and m.pzh = b.pzh"
                    sSQL &= ControlChars.NewLine & ") left join " & fn_TBName("dwtx", "c") & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    sSQL &= ControlChars.NewLine & " where m.smon = '" & Format(X, "00") & "'"
                Else
                    Return CurrentTransfer.TranData("")
                End If
            Else
                If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(X, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
                    sSQL &= ControlChars.NewLine & " FROM " & fn_TBName("kc_dj") & " m"
                    sSQL &= ControlChars.NewLine & " inner join " & fn_TBName("kc_mx" & Format(X, "00"), "b")
                    sSQL &= ControlChars.NewLine & " on m.pzlx = b.pzlx and m.pzh = b.pzh "
                    ' Other types put the smon test in the join conditions and keep only rows with
                    ' jzbz 1.
                    sSQL &= ControlChars.NewLine & " and m.smon = '" & Format(X, "00") & "'"

                    sSQL &= ControlChars.NewLine & " left join " & fn_TBName("dwtx", "c")
                    sSQL &= ControlChars.NewLine & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    sSQL &= ControlChars.NewLine & " and m.smon = '" & Format(X, "00") & "'"


                    sSQL &= ControlChars.NewLine & " where m.jzbz=1 "
                Else
                    Return CurrentTransfer.TranData("")
                End If
            End If

        Next

        ' Positions: 16 smon, 3 ICListNo, 2 ICTypeCode, 1 ICListID.
        sSQL &= ControlChars.NewLine & " Order By 16,3,2,1 "

        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL = UCase(sSQL)
        End If

        TransferICList = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""

        TransferIC_Buy = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""

        TransferIC_Sale = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""

        ' All three tables must be readable and NG_GZ must succeed, since ItemValue is built from
        ' the vCase array that NG_GZ fills; otherwise an empty statement is sent.
        If fn_Check(fn_TBName("gz_data", "d"), "*") And fn_Check(fn_TBName("gz_class", "c"), "*") And fn_Check(fn_TBName("gz_kx", "k"), "*") Then


            If NG_GZ() Then
                sSQL = "select d.mon" & AppendColName("WageMonth")
                sSQL &= ControlChars.NewLine & ",d.numb" & AppendColName("UserCode")
                sSQL &= ControlChars.NewLine & ",d.name" & AppendColName("UserName")
                sSQL &= ControlChars.NewLine & ",c.classname" & AppendColName("UserType")
                sSQL &= ControlChars.NewLine & ",1" & AppendColName("HasTax")

                sSQL &= ControlChars.NewLine & ",k.mc" & AppendColName("ItemName")

                ' Oracle turns vCase into decode(k.seq, 3, d.item03, 7, d.item07, 0) for seq 3 and
                ' 7: X runs from 0 to UBound/2 - 1, which is 0 to 1 for UBound 4, reading each odd
                ' slot and taking the seq back from its last two digits.
                If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                    sSQL &= ControlChars.NewLine & ",decode(k.seq"
                    For X As Double = 0 To UBound(vCase) / 2 - 1
                        sSQL &= ControlChars.NewLine & "," & Val(Right(vCase((X * 2) + 1), 2)) & "," & vCase((X * 2) + 1)
                    Next
                    '项目值
                    sSQL &= ControlChars.NewLine & ",0)" & AppendColName("ItemValue")
                Else
                    ' Other types pass vCase directly as the condition, value, ..., default array.
                    sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), vCase) & AppendColName("ItemValue")
                End If


                sSQL &= ControlChars.NewLine & " from " & fn_TBName("gz_data", "d")
                sSQL &= ControlChars.NewLine & " ," & fn_TBName("gz_class", "c")
                sSQL &= ControlChars.NewLine & " ," & fn_TBName("gz_kx", "k")

                If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                    ' d.mon is converted to a number per dialect to match k.mon, so each gz_data
                    ' row pairs with every qualifying gz_kx item of the same month.
                    sSQL &= ControlChars.NewLine & " where TO_NUMBER(d.mon)=k.mon"
                ElseIf CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                    sSQL &= ControlChars.NewLine & " where CLng(d.mon)=k.mon"
                Else
                    sSQL &= ControlChars.NewLine & " where convert(int,d.mon)=k.mon"
                End If

                sSQL &= ControlChars.NewLine & " and d.classdm=c.classdm"
                sSQL &= ControlChars.NewLine & " and k.id < 81"
                sSQL &= ControlChars.NewLine & " and not k.mc is null"
                ' Months compare as two-digit text: BegPeriod 1 and EndPeriod 6 give between '01'
                ' and '06', and the padding is what keeps text order equal to month order.
                sSQL &= ControlChars.NewLine & " and d.mon between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
                sSQL &= ControlChars.NewLine & " order by 1,2,3,4,5,k.seq"

                If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                    sSQL = UCase(sSQL)
                End If
            End If
        End If

        TransferWage = CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        Dim oTmp As New System.Data.DataTable
        Dim iTmp As Integer
        ' Reads the gd_jzbz row with id 1 to learn the code length of each category level.
        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            sSQL = "select * "
            sSQL &= ControlChars.NewLine & " from " & fn_TBName("gd_jzbz", "z")
            sSQL &= ControlChars.NewLine & " where z.id = 1"

            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL = UCase(sSQL)
            End If

            CurrentRowItem.ItemConn.CommandText = sSQL
            oTmp = CurrentRowItem.ItemConn.GetDataTable

            If oTmp Is Nothing OrElse oTmp.Rows.Count = 0 Then
                iTmp = 1
            Else
                iTmp = 0
            End If
            If iTmp = 0 Then
                iMaxLen = 0
                iMaxLevel = 1
                sLen = ""
                For X As Integer = 1 To 10
                    ' Takes len1 to len10 from the last row, stopping at the first zero: lengths
                    ' 2, 2, 3, 0 give sLen "223", iMaxLevel 3 and iMaxLen 7.
                    If FormatValue(oTmp.Rows(oTmp.Rows.Count - 1)("len" & X), iDataFormat.IntegerType) = 0 Then Exit For
                    sLen &= FormatValue(oTmp.Rows(oTmp.Rows.Count - 1)("len" & X), iDataFormat.IntegerType)
                    iMaxLevel = X
                    iMaxLen = iMaxLen + FormatValue(oTmp.Rows(oTmp.Rows.Count - 1)("len" & X), iDataFormat.IntegerType)
                Next
            End If
        End If

        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            sSQL = "select d.dm" & AppendColName("FACode")
            sSQL &= ControlChars.NewLine & ",d.mc" & AppendColName("FAName")

            ' Parent code and level come from SQLOperator using sLen; when gd_jzbz returned no
            ' row, sLen is whatever it held before.
            sSQL &= ControlChars.NewLine & "," & SQLOperator.GetParentCode(CurrentRowItem.ExpPara("DBType"), "d.dm", sLen, "") & AppendColName("FAParent")
            sSQL &= ControlChars.NewLine & "," & SQLOperator.GetCodeLevel(CurrentRowItem.ExpPara("DBType"), "d.dm", sLen, "") & AppendColName("FALevel")

            ' FAIsDetail counts category rows whose code starts with this one, itself included. A
            ' count above 1 means sub-categories exist and gives 0, so "01" with "0101" below it
            ' gets 0 and a lone "0101" gets 1.
            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL &= ControlChars.NewLine & ",(select iif(count(*)>1,0,1) "
            Else
                sSQL &= ControlChars.NewLine & ",(select case when count(*)>1 then 0 else 1 end "
            End If

            sSQL &= ControlChars.NewLine & " from " & fn_TBName("gd_kp")
            sSQL &= ControlChars.NewLine & " where islb = 1"

            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                sSQL &= ControlChars.NewLine & " and dm like d.dm||'%')"
            Else
                sSQL &= ControlChars.NewLine & " and dm like d.dm+'%')"
            End If
            sSQL &= ControlChars.NewLine & AppendColName("FAIsDetail")

            sSQL &= ControlChars.NewLine & " from " & fn_TBName("gd_kp", "d")
            sSQL &= ControlChars.NewLine & " where d.islb = 1"
            sSQL &= ControlChars.NewLine & " order by 1"
        Else
            sSQL = ""
        End If

        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL = UCase(sSQL)
        End If

        TransferFA_Cate = CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""

        If fn_Check(fn_TBName("gd_jzbz"), "*") And fn_Check(fn_TBName("gd_zjff"), "*") Then

            ' FACate is the parent code of the card code under sLen, which relies on
            ' TransferFA_Cate having set sLen.
            sSQL = "select " & SQLOperator.GetParentCode(CurrentRowItem.ExpPara("DBType"), "c.dm", sLen, "") & AppendColName("FACate")
            sSQL &= ControlChars.NewLine & ",c.dm" & AppendColName("FACardNO")
            sSQL &= ControlChars.NewLine & ",c.bm" & AppendColName("FACode")
            sSQL &= ControlChars.NewLine & ",c.mc" & AppendColName("FAName")
            sSQL &= ControlChars.NewLine & ",c.gg" & AppendColName("FAModel")
            sSQL &= ControlChars.NewLine & ",c.dw" & AppendColName("FAUnit")
            sSQL &= ControlChars.NewLine & ",c.num" & AppendColName("FAQty")
            sSQL &= ControlChars.NewLine & ",c.dt2" & AppendColName("FADate")
            sSQL &= ControlChars.NewLine & ",z.mc" & AppendColName("FADeprMethod")

            ' yj_years is multiplied by 12 and sent as a count of months, so 5 becomes 60.
            sSQL &= ControlChars.NewLine & ",c.yj_years*12" & AppendColName("FAYear")
            sSQL &= ControlChars.NewLine & ",c.yz" & AppendColName("FAOrgValue")
            sSQL &= ControlChars.NewLine & ",c.ljzj" & AppendColName("FASumDepr")

            If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                ' FARate = yjcz / yz, with 0 when yz is 0 so no division by zero occurs: yz 10000
                ' and yjcz 500 give 0.05.
                sSQL &= ControlChars.NewLine & ",decode(c.yz,0,0,c.yjcz/c.yz)"
            Else
                sSQL &= ControlChars.NewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), {"c.yz=0", "0", "c.yjcz/c.yz"})
            End If

            sSQL &= ControlChars.NewLine & AppendColName("FARate")

            sSQL &= ControlChars.NewLine & " from " & fn_TBName("gd_kp", "c")
            sSQL &= ControlChars.NewLine & " ," & fn_TBName("gd_zjff", "z")
            ' Only cards with islb 0 that have a matching gd_zjff row are sent.
            sSQL &= ControlChars.NewLine & " where c.zj = z.id"
            sSQL &= ControlChars.NewLine & " and c.islb = 0"
            sSQL &= ControlChars.NewLine & " order by 1,2"
        Else
            sSQL = ""
        End If

        If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
            sSQL = UCase(sSQL)
        End If

        TransferFA_Card = CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""

        If fn_Check(fn_TBName("gd_mx"), "*") Then

            sSQL = "select MON" & AppendColName("FAPeriod")
            sSQL &= ControlChars.NewLine & ",DT" & AppendColName("FADate")
            sSQL &= ControlChars.NewLine & ",DM" & AppendColName("FACardNo")
            sSQL &= ControlChars.NewLine & ",ZJ_YZ" & AppendColName("FABegOrgValue")
            sSQL &= ControlChars.NewLine & ",ZJ_YZJL" & AppendColName("FACurRate")
            sSQL &= ControlChars.NewLine & ",ZJ" & AppendColName("FACurDepr")

            sSQL &= ControlChars.NewLine & ",''" & AppendColName("FAGroup")
            sSQL &= ControlChars.NewLine & ",''" & AppendColName("FAGroupNum")

            sSQL &= ControlChars.NewLine & " from " & fn_TBName("gd_mx")
            ' Only gd_mx rows with gdyy 11 inside the requested period range are sent, ordered by
            ' period and card number.
            sSQL &= ControlChars.NewLine & " where gdyy=11"

            sSQL &= ControlChars.NewLine & " and MON between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            sSQL &= ControlChars.NewLine & " order by 1,3"

            If CurrentRowItem.ExpPara("DBType") = DbCate.dBase Then
                sSQL = UCase(sSQL)
            End If
        Else
            sSQL = ""
        End If
        TransferFA_Depreciation = CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Runs "select &lt;field&gt; from &lt;table&gt;" through Execute and returns True only when
    ''' Execute returns an empty string; the transfer methods call it as a probe before building
    ''' their statements. It overwrites the row connection's CommandText.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        Dim sTmp As String
        fn_Check = False
        sTmp = " select " & sField & " from " & sTable
        CurrentRowItem.ItemConn.CommandText = sTmp

        fn_Check = (CurrentRowItem.ItemConn.Execute = "")
    End Function
End Class
