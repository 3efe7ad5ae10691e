' Reads ledger, auxiliary-account, inventory, wage and fixed-asset data from a source accounting
' database (SQL Server, Sybase, Oracle, AnyWhere or FoxPro) and hands each dataset to
' CurrentTransfer.TranData as one SQL query. InstallResults finds a local installation and offers
' a "source|dbtype" parameter, AutoGet applies it, and GetAccounts builds one row item and
' connection per ledger and fills its start and current periods. GetYears, GetPeriods and the
' Transfer overrides then build dialect-specific SQL against CurrentRowItem's connection, with
' fn_TBName adding the Oracle schema from ExpPara("mDBName"). Class-level state ties some calls
' together: NG_GZ fills vCase before TransferWage reads it, and TransferFA_Cate fills sLen, which
' TransferFA_Card reads, so the category transfer has to run first.
Imports Core
Imports Core.Enums
Imports Core.Common
Imports Core.SQLOperator
Imports System.io
''' <summary>
''' Source-side adapter for the shared collector base class. Every query it builds is executed or
''' forwarded through the row item's provider, and FoxPro queries are upper-cased as a whole before
''' they are sent.
''' </summary>
Public Class GrandNGSQL
    Inherits Std.LibFinCollect
#Region "Interface Function"
    ''' <summary>
    ''' Alternating condition and value strings followed by a final default of "0", in the form
    ''' GetSQLCase takes. NG_GZ rebuilds the array and TransferWage reads it right after.
    ''' </summary>
    Private vCase() As String
    ''' <summary>
    ''' Sum of the non-zero code segment lengths read by TransferFA_Cate; for lengths 2, 2 and 3 it
    ''' becomes 7.
    ''' </summary>
    Private iMaxLen As Integer
    ''' <summary>
    ''' Number of non-zero code segments read by TransferFA_Cate; it starts at 1 and ends at 3 for
    ''' lengths 2, 2 and 3.
    ''' </summary>
    Private iMaxLevel As Integer
    ''' <summary>
    ''' Segment lengths joined as digits, so lengths 2, 2 and 3 give "223". GetParentCode and
    ''' GetCodeLevel use it to split fixed-asset codes, in TransferFA_Cate and then TransferFA_Card.
    ''' </summary>
    Private sLen As String = ""
    ''' <summary>
    ''' Schema of the ledger whose periods are being read while the ledgers are loaded.
    ''' </summary>
    Private sLoadDBName As String = ""

    ''' <summary>
    ''' Sets SQL Server as the default engine, which AutoGet can overwrite, and registers the tables
    ''' the check service inspects for each transfer category.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLSERVER
        '定义需要检查完整性的表信息
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.km, "km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.km, "z_projkm"))
        ' The hz category names tables that TransferBalance reads for its opening-balance union.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz, "km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz, "hz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz, "slhz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz, "z_dwwl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz, "z_gr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz, "bmhz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz, "z_proj"))
        '定义科目余额表检查程序
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz_full, "km"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz_full, "hz"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.hz_full, "slhz"))
        ' The proj category lists the four tables whose rows TransferProject and
        ' TransferProjectType union together.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.proj, "dwtx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.proj, "z_bmry"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.proj, "z_gr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.tbControl.proj, "z_items"))
    End Sub

    ''' <summary>
    ''' Returns False and changes nothing when no search parameter was chosen. Otherwise it applies
    ''' the "source|dbtype" string built by InstallResults.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        AutoGet = False
        If CurrentSearchResult.Parameter = "" Then Exit Function

        Dim sPara As Object
        ' InstallResults always joins exactly two parts with one "|", so element 1 holds the
        ' DbCate value and element 0 holds the server or database name.
        sPara = Split(CurrentSearchResult.Parameter, "|")
        ' The string part is assigned to the engine setting through implicit conversion, and every
        ' later branch that tests DataBaseType sees this value.
        Me.CurrentMainConfig.DataBaseType = sPara(1)
        ' Only AnyWhere takes the first part as the database name, for example "PUBDATA" from the
        ' registry fallback in InstallResults. For the other engines the server part is not
        ' applied here.
        If CLng(sPara(1)) = Core.DataProvider.DbCate.AnyWhere Then
            Me.CurrentMainConfig.ConnectParamter.DataBase = sPara(0)
        End If

        AutoGet = True
    End Function


    ''' <summary>
    ''' Returns a list with at most one entry that describes the locally installed source. The list
    ''' is empty when the INI file cannot be found.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        InstallResults = Nothing

        Dim list As New List(Of Std.SearchParameter)

        Dim sSource As String '数据来源
        Dim sServer As String
        Dim sValue As String
        Dim InstallInfo As New ArrayList
        Dim sName As String = ""
        Dim sInstallPath As String
        ' The helper reads an install path from the uninstall information; the code below turns
        ' that path into its parent folder.
        sInstallPath = Common.GetUninstallPath("NGPower_ENV", "-f")

        ' A trailing backslash is dropped first, so the next step removes the last real folder
        ' name and not an empty segment.
        If Microsoft.VisualBasic.Right(sInstallPath, 1) = "\" Then
            sInstallPath = Microsoft.VisualBasic.Left(sInstallPath, Microsoft.VisualBasic.Len(sInstallPath) - 1)
        End If

        ' A path with no backslash becomes empty, and the file check then looks for "\HSDW\NG.INI"
        ' from the root of the current drive.
        If InStr(1, sInstallPath, "\") = 0 Then
            sInstallPath = ""
        Else
            ' Cuts the string back to its last backslash. "C:\A\B\bin" reversed has its first "\"
            ' at position 4, so Left keeps 10 - 4 = 6 characters and gives "C:\A\B".
            sInstallPath = Microsoft.VisualBasic.Left(sInstallPath, Microsoft.VisualBasic.Len(sInstallPath) - _
                               Microsoft.VisualBasic.InStr(1, StrReverse(sInstallPath), "\"))
        End If

        If IO.File.Exists(sInstallPath & "\HSDW\NG.INI") = True Then
            sValue = ""
            ' VENDOR is upper-cased, so the InStr checks below match "mssql" as well as "MSSQL".
            ' Servername becomes the first part of the parameter.
            sSource = UCase(Extend.FileOperator.ReadProFile(sInstallPath & "\HSDW\NG.INI", "Database", "VENDOR"))
            sServer = Extend.FileOperator.ReadProFile(sInstallPath & "\HSDW\NG.INI", "Database", "Servername")
            '--SQL Server
            If InStr(1, sSource, "MSSQL") > 0 Then
                sValue = sServer & "|" & Core.DataProvider.DbCate.SQLSERVER
                sName = "SQL Server"

            ElseIf InStr(1, sSource, "ORACLE") > 0 Then
                sValue = sServer & "|" & Core.DataProvider.DbCate.Oracle
                sName = "Oracle"

            ElseIf InStr(1, sSource, "SYC") > 0 Then
                sValue = sServer & "|" & Core.DataProvider.DbCate.Sybase
                sName = "Sybase"

            ElseIf Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Software\ODBC\ODBC.INI\PUBDATA", "DatabaseName") <> "" Then
                sValue = "PUBDATA" & "|" & Core.DataProvider.DbCate.AnyWhere
                sName = "AnyWhere"
            End If
            ' sName stays empty when no engine matched, so nothing is added and the list stays
            ' empty.
            If sName <> "" Then
                ' The display label wraps the detected engine name in a fixed prefix. The value
                ' string is what AutoGet later splits.
                sName = "新中大 NG/SE@(" & sName & ")"
                list.Add(New Std.SearchParameter(sName, sValue))
            End If
        End If

        Return list
    End Function

    ''' <summary>
    ''' AnyWhere and FoxPro ledgers come from a file; other types come from the catalog per year or
    ''' from a database scan. Returns Nothing when no ledger is found.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        GetAccounts = Nothing
        Dim RowItems As New List(Of Std.FinRowItem)
        Dim ds As DataTable = Nothing
        ' File-based engines build a one-row table from a path. Server engines query a catalog or
        ' scan databases.
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.AnyWhere Or _
             Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.FoxPro Then
            ' Passes the text before "|". OnLoadDataFile falls back to ConnectParamter.DataBase
            ' when this is empty.
            ds = OnLoadDataFile(Split(Me.CurrentSearchResult.Parameter, "|")(0))
        Else
            ' Year loading lists every unit and year pair from the catalog tables (OnLoadAcct).
            ' Any other load category scans for databases that contain a Z_PZ01 table
            ' (OnLoadAcctMore).
            If Me.AccountLoadCate = Std.StdEnum.LoadCate.Year Then
                ds = OnLoadAcct()
            Else
                ds = OnLoadAcctMore()
            End If
        End If

        ' Covers both Nothing, which OnLoadAcct returns on an empty catalog, and a table with no
        ' rows from the other loaders. The function then returns Nothing.
        If Common.CheckEmpty(ds) Then Exit Function

        Dim FinRowItme As Std.FinRowItem
        Dim conn As Core.DataProvider

        Dim iii As Integer
        For iii = 0 To ds.Rows.Count - 1
            FinRowItme = New Std.FinRowItem
            ' All three loaders produce the same column set, so each row can create its own
            ' provider. Later queries for that ledger run through ItemConn and not MainConn.
            conn = ConnectService.Instance.CreateProvider(ds.Rows(iii)("DBType"), ds.Rows(iii)("Database"), ds.Rows(iii)("ServerName"), ds.Rows(iii)("UID"), ds.Rows(iii)("PWD"))
            FinRowItme.Code = ds.Rows(iii)("ZtBh")
            FinRowItme.Name = ds.Rows(iii)("ZtName")
            FinRowItme.CompanyName = ds.Rows(iii)("DispName")
            ' Later code depends on these two keys. Every Transfer method reads DBType to pick a
            ' dialect, and fn_TBName reads mDBName as the Oracle schema prefix.
            FinRowItme.ExpPara.Add("DBType", ds.Rows(iii)("DBType"))
            FinRowItme.ExpPara.Add("mDBName", ds.Rows(iii)("Database"))
            FinRowItme.ItemConn = conn
            RowItems.Add(FinRowItme)
            ' Has to be set before the call below, because that call reads sLoadDBName to qualify
            ' z_jzbz on Oracle.
            sLoadDBName = FormatValue(ds.Rows(iii)("Database"), iDataFormat.iString)
            ' The ByRef arguments write the start year and month, current year and month and the
            ' year-end flag straight into the new row item.
            Me.OnGetKingDeeOption(conn, FinRowItme.AcctInfo_UseYear, FinRowItme.AcctInfo_UseMonth, _
                FinRowItme.AcctInfo_CurrentYear, FinRowItme.AcctInfo_CurrentMonth, FinRowItme.YearEnd)
        Next

        Return RowItems
    End Function

    ''' <summary>
    ''' Works out a ledger's periods from the yj01..yj12 date columns of z_jzbz. Style 102 formats a
    ''' date as yyyy.mm.dd, so characters 1-4 give the year and characters 6-7 the month. All
    ''' outputs stay 0 if no year is found; if no month is found the years are set but the periods
    ''' stay 0.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As Core.DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, _
                                    ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, ByRef FYearEnd As Integer)
        Dim ds As New DataTable
        Dim SQL As String
        ' Zeroes every output first, so each early exit leaves defined values in the row item.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        FYearEnd = 0
        Dim sJZBZ As String = "z_jzbz"
        ' On Oracle the table is qualified with the schema that GetAccounts stored just before
        ' this call.
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then sJZBZ = sLoadDBName & ".z_jzbz"

        SQL = ""
        '---
        '账套会计年度
        '---
        Dim iPeriod As Integer
        ' Twelve SELECTs, one per column, joined with UNION. UNION removes duplicates, so the same
        ' year in several columns comes back once.
        For iPeriod = 1 To 12
            If iPeriod = 1 Then
                SQL = "select distinct "
            Else
                SQL = SQL & vbCrLf & " UNION "
                SQL = SQL & vbCrLf & " select distinct "
            End If
            SQL = SQL & vbCrLf & GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(iPeriod, "00") & ",102)", 1, 4)
            SQL = SQL & vbCrLf & " from " & sJZBZ & " where yj" & Format(iPeriod, "00") & " is not null"
        Next
        ' The values are fixed-width digit strings ("2" is never returned, only a four-digit year
        ' or a two-digit month), so sorting column 1 as text gives numeric order.
        SQL = SQL & vbCrLf & " order by 1"
        db.CommandText = SQL
        ds = db.GetDataTable

        If CheckEmpty(ds) Then Exit Sub
        ' Both the start year and the current year take the earliest year found; later years do
        ' not move the current year.
        FStartYear = FormatValue(ds.Rows(0)(0), iDataFormat.iInteger)
        FCurrYear = FormatValue(ds.Rows(0)(0), iDataFormat.iInteger)

        '---
        '账套会计月份
        '---
        SQL = ""
        For iPeriod = 1 To 12
            If iPeriod = 1 Then
                SQL = "select distinct "
            Else
                SQL = SQL & vbCrLf & " UNION "
                SQL = SQL & vbCrLf & " select distinct "
            End If

            ' Same union as above but takes characters 6-7, the two-digit month.
            SQL = SQL & vbCrLf & GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(iPeriod, "00") & ",102)", 6, 2)
            SQL = SQL & vbCrLf & " from " & sJZBZ & " where yj" & Format(iPeriod, "00") & " is not null"
        Next
        SQL = SQL & vbCrLf & " order by 1"
        ds = New DataTable
        db.CommandText = SQL
        ds = db.GetDataTable
        If CheckEmpty(ds) Then Exit Sub
        ' The start period is the smallest month that has a date in any yj column.
        FStartPeriod = FormatValue(ds.Rows(0)(0), iDataFormat.iInteger)

        ' If month 12 is present, the ledger counts as closed for the year and the current period
        ' restarts at 1. Otherwise it is one past the largest month, so months 01-05 give a
        ' current period of 6.
        If FormatValue(ds.Rows(ds.Rows.Count - 1)(0), iDataFormat.iInteger) = 12 Then
            FYearEnd = 1
            FCurrPeriod = 1
        Else
            FCurrPeriod = FormatValue(ds.Rows(ds.Rows.Count - 1)(0), iDataFormat.iInteger) + 1
        End If
    End Sub

    ''' <summary>
    ''' Builds the ledger table for file-based engines. It has one row for AnyWhere, one row for
    ''' FoxPro when KM.DBF is present, and no rows for any other engine.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim ds As New DataTable, MainRow As DataRow
        OnLoadDataFile = Nothing

        Dim dsAll As New DataTable
        dsAll.TableName = "AcctData"
        dsAll.Columns.Add("ZtBh")
        dsAll.Columns.Add("ZtName")
        dsAll.Columns.Add("Database")
        dsAll.Columns.Add("ServerName")
        dsAll.Columns.Add("DBType")
        dsAll.Columns("DBType").DataType = GetType(DbType)
        dsAll.Columns.Add("UID")
        dsAll.Columns.Add("PWD")
        dsAll.Columns.Add("DispName")
        ' An empty argument falls back to the configured database, which AutoGet sets for
        ' AnyWhere.
        If sFile = "" Then sFile = Me.CurrentMainConfig.ConnectParamter.DataBase
        ' The two AnyWhere branches differ only in ZtName. An existing file gets its name without
        ' extension, and any other string is kept whole.
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.AnyWhere Then
            MainRow = dsAll.NewRow
            ' A file source holds a single ledger, so the code is fixed at "0001".
            MainRow("ZtBh") = "0001"
            If IO.File.Exists(sFile) Then
                MainRow("ZtName") = Extend.FileOperator.GetFileNameWOExt(sFile)
                MainRow("ServerName") = sFile
                MainRow("Database") = sFile
                MainRow("DBType") = Me.CurrentMainConfig.DataBaseType
                MainRow("UID") = Me.CurrentMainConfig.ConnectParamter.User
                MainRow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                ' DispName keeps the last four characters of the name without extension, so
                ' "D:\data\acct0001.db" displays as "0001".
                MainRow("DispName") = Microsoft.VisualBasic.Right(Extend.FileOperator.GetFileNameWOExt(sFile), 4)
                dsAll.Rows.Add(MainRow)
            Else
                MainRow("ZtName") = sFile
                MainRow("ServerName") = sFile
                MainRow("Database") = sFile
                MainRow("DBType") = Me.CurrentMainConfig.DataBaseType
                MainRow("UID") = Me.CurrentMainConfig.ConnectParamter.User
                MainRow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                MainRow("DispName") = Microsoft.VisualBasic.Right(Extend.FileOperator.GetFileNameWOExt(sFile), 4)
                dsAll.Rows.Add(MainRow)
            End If
        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.FoxPro Then
            ' A FoxPro source counts only when KM.DBF is in the folder; otherwise Nothing is
            ' returned.
            If Not IO.File.Exists(sFile & "\KM.DBF") Then Exit Function
            MainRow = dsAll.NewRow
            MainRow("ZtBh") = "0001"
            MainRow("ZtName") = Extend.FileOperator.GetFileNameWOExt(sFile)
            ' For FoxPro the path is a folder. ServerName gets the folder's own name and Database
            ' keeps the full path.
            MainRow("ServerName") = Extend.FileOperator.GetFileNameWOExt(sFile)
            MainRow("Database") = sFile
            MainRow("DBType") = Me.CurrentMainConfig.DataBaseType
            MainRow("UID") = Me.CurrentMainConfig.ConnectParamter.User
            MainRow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
            MainRow("DispName") = Microsoft.VisualBasic.Right(Extend.FileOperator.GetFileNameWOExt(sFile), 4)
            dsAll.Rows.Add(MainRow)
        End If
        Return dsAll
    End Function

    ''' <summary>
    ''' Finds ledgers by scanning the server and not the catalog. Only SQL Server, Sybase and Oracle
    ''' are handled, and the function returns an empty table, never Nothing.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        '加载所有可转账套(把所有USER开头的数据库罗列出来, 然后基于其过滤行)

        Dim SQL As String
        SQL = ""
        Dim sDBList As New ArrayList
        Dim dsAll As New DataTable, dsTemp As DataTable, MainRow As DataRow

        dsTemp = New DataTable
        dsAll.TableName = "AcctData"
        dsAll.Columns.Add("ZtBh")
        dsAll.Columns.Add("ZtName")
        dsAll.Columns.Add("Database")
        dsAll.Columns.Add("ServerName")
        dsAll.Columns.Add("DBType")
        dsAll.Columns("DBType").DataType = GetType(DbType)
        dsAll.Columns.Add("UID")
        dsAll.Columns.Add("PWD")
        dsAll.Columns.Add("DispName")

        Dim SQLPart As String = ""
        ' The empty result is assigned first so that every Exit Function below returns a table
        ' with columns and no rows.
        OnLoadAcctMore = dsAll '完成最终的返回列表准备
        Dim ds As DataTable
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLSERVER Or _
             Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Sybase Then
            ' Replaces MainConn with a connection to master. The per-ledger connections are
            ' created later in GetAccounts.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
            SQL = " Select name "
            SQL = SQL & " from sysdatabases "
            ' First pass lists candidate databases whose names start with USER, in any case.
            SQL = SQL & " Where upper(name)  like 'USER%'"
            SQL = SQL & " Order by name "
            Me.CurrentMainConfig.MainConn.CommandText = SQL
            dsTemp = Me.CurrentMainConfig.MainConn.GetDataTable
            SQL = ""
            Dim iR1 As Integer
            For iR1 = 0 To dsTemp.Rows.Count - 1
                If Not SQL = "" Then SQL = SQL & vbCrLf & " union all "
                ' Builds a UNION ALL that checks each candidate's sysobjects for a user table
                ' Z_PZ01, so only databases that have it come back. Single quotes are doubled
                ' inside the literal and "]" is doubled inside the bracketed name, so unusual
                ' names still parse.
                SQL = SQL & " select '" & Replace(FormatValue(dsTemp.Rows(iR1)(0), iDataFormat.iString), "'", "''") & "' n1"
                SQL = SQL & " from [" & Replace(FormatValue(dsTemp.Rows(iR1)(0), iDataFormat.iString), "]", "]]") & "].dbo.sysobjects "
                SQL = SQL & " where upper(name) ='Z_PZ01' and type ='U'"
            Next
            If Not SQL = "" Then SQL = SQL & " order by 1"
            ' No USER databases means no probe query, and the empty table is returned.
            If SQL = "" Then Exit Function
        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Core.DataProvider.DbCate.Oracle, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
            ' Oracle needs only one query: owners starting with USER that own a Z_PZ01 table.
            SQL = " select distinct OWNER "
            SQL = SQL & " from SYS.ALL_TABLES"
            SQL = SQL & " where upper(TABLE_NAME) ='Z_PZ01'"
            SQL = SQL & " and OWNER like 'USER%'"
            SQL = SQL & " order by OWNER "
        End If
        ' Only SQL Server, Sybase and Oracle set a query here; GetAccounts sends AnyWhere and
        ' FoxPro to OnLoadDataFile.
        Me.CurrentMainConfig.MainConn.CommandText = SQL
        ds = Me.CurrentMainConfig.MainConn.GetDataTable
        If CheckEmpty(ds) Then Exit Function
        Dim iii As Integer
        For iii = 0 To ds.Rows.Count - 1
            MainRow = dsAll.NewRow
            ' The ledger code is characters 5-6 of the name, right after the "USER" prefix, so
            ' "USERAB9999" gives "AB".
            MainRow("ZtBh") = Mid(FormatValue(ds.Rows(iii)(0), iDataFormat.iString), 5, 2)
            MainRow("ZtName") = ds.Rows(iii)(0)
            MainRow("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
            MainRow("Database") = ds.Rows(iii)(0)
            MainRow("DBType") = Me.CurrentMainConfig.DataBaseType
            MainRow("UID") = Me.CurrentMainConfig.ConnectParamter.User
            MainRow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
            MainRow("DispName") = ds.Rows(iii)(0)
            dsAll.Rows.Add(MainRow)
        Next
        Return dsAll
    End Function

    ''' <summary>
    ''' Lists one ledger per unit and year pair from the catalog tables unit and year. Returns
    ''' Nothing when the required server is blank or the query gives no rows.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        '加载可转账套

        Dim SQL As String, sServer As String
        Dim ds As DataTable = Nothing, MainRow As DataRow
        OnLoadAcct = ds

        ' AnyWhere and FoxPro need a server string. AnyWhere uses the text before the first comma
        ' as the database, so "pubdata,host" opens "pubdata".
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.AnyWhere Then
            If Me.CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sServer = Me.CurrentMainConfig.ConnectParamter.Server
            If InStr(1, sServer, ",") <> 0 Then sServer = Left(sServer, InStr(1, sServer, ",") - 1)
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, sServer, Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.FoxPro Then
            If Me.CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sServer = Me.CurrentMainConfig.ConnectParamter.Server
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, sServer, Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
            ' Oracle always opens the PUBDATA catalog and, unlike the other engines, does not
            ' require a server name.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "PUBDATA", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        Else
            If Me.CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sServer = "PUBDATA"
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "PUBDATA", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        End If

        SQL = "SELECT u.dwdm"
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            ' Oracle joins strings with "||" and the others with "+". The result reads like
            ' "A1|name(year)" and becomes ZtName.
            SQL = SQL & ",u.dwdm || '|' || u.dwmc || '(' || y.year || ')'"
        Else
            SQL = SQL & ",u.dwdm + '|' + u.dwmc + '(' + y.year + ')'"
        End If

        SQL = SQL & ",u.dwmc"
        SQL = SQL & ",y.year"
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            ' The per-year database name is "USER" + unit code + year, the same prefix that
            ' OnLoadAcctMore scans for.
            SQL = SQL & ",'USER'||u.dwdm||y.year"
            ' Oracle names the PUBDATA schema directly, because fn_TBName would take the schema
            ' from the current row item and not from the catalog.
            SQL = SQL & " FROM PUBDATA.unit u"
            SQL = SQL & ",PUBDATA.year y"
        Else
            SQL = SQL & ",'USER'+u.dwdm+y.year"
            SQL = SQL & " FROM " & fn_TBName("unit", "u")
            SQL = SQL & "," & fn_TBName("year", "y")
        End If
        SQL = SQL & " where u.dwdm=y.dwdm"
        SQL = SQL & " ORDER BY u.dwdm,y.dwdm,y.year"

        Me.CurrentMainConfig.MainConn.CommandText = SQL
        ds = Me.CurrentMainConfig.MainConn.GetDataTable

        Dim dsAll As New DataTable
        dsAll.TableName = "AcctData"
        dsAll.Columns.Add("ZtBh")
        dsAll.Columns.Add("ZtName")
        dsAll.Columns.Add("Database")
        dsAll.Columns.Add("ServerName")
        dsAll.Columns.Add("DBType")
        dsAll.Columns("DBType").DataType = GetType(DbType)
        dsAll.Columns.Add("UID")
        dsAll.Columns.Add("PWD")
        dsAll.Columns.Add("DispName")

        If Not CheckEmpty(ds) Then
            For i As Integer = 0 To ds.Rows.Count - 1
                ' Rows with an empty unit code are skipped.
                If FormatValue(ds.Rows(i)(0), iDataFormat.iString) <> "" Then
                    MainRow = dsAll.NewRow
                    MainRow("ZtBh") = FormatValue(ds.Rows(i)(0), iDataFormat.iString)
                    MainRow("ZtName") = FormatValue(ds.Rows(i)(1), iDataFormat.iString)
                    MainRow("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
                    ' Column 4 holds the computed USER database name, column 1 the combined label
                    ' and column 2 the plain unit name shown as DispName.
                    MainRow("Database") = FormatValue(ds.Rows(i)(4), iDataFormat.iString)
                    MainRow("DBType") = Me.CurrentMainConfig.DataBaseType
                    MainRow("UID") = Me.CurrentMainConfig.ConnectParamter.User
                    MainRow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                    MainRow("DispName") = FormatValue(ds.Rows(i)(2), iDataFormat.iString)

                    dsAll.Rows.Add(MainRow)
                End If
            Next
            ' Assigned only when rows came back, so an empty catalog leaves the Nothing that was
            ' set at the start.
            OnLoadAcct = dsAll
        End If

    End Function

#End Region

    ''' <summary>
    ''' Qualifies a table name for the current ledger. On Oracle "km" with alias "k" becomes
    ''' "&lt;mDBName&gt;.km k"; elsewhere it is just "km k".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
            fn_TBName = CurrentRowItem.ExpPara("mDBName") & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName

    End Function

    ''' <summary>
    ''' Always empty; the company name already comes from DispName in GetAccounts.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        GetCompanyName = ""
    End Function

    ''' <summary>
    ''' Returns every year from the earliest to the latest found, with gaps filled, so years Y and
    ''' Y+2 give Y, Y+1, Y+2. Returns Nothing if neither source has any year.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        GetYears = Nothing

        Dim YearList As New List(Of Integer)
        Dim iYear As Integer
        Dim BYear As Integer, EYear As Integer

        Dim SQL As String
        SQL = ""
        ' First source is the distinct years of pzrq across the twelve voucher tables
        ' z_pz01..z_pz12.
        For iYear = 1 To 12
            If iYear > 1 Then SQL = SQL & vbCrLf & " union "
            SQL = SQL & vbCrLf & " select distinct year(pzrq) from " & fn_TBName("z_pz" & Format(iYear, "00"))
        Next
        SQL = SQL & vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = SQL
        Dim ds As DataTable = CurrentRowItem.ItemConn.GetDataTable

        ' With no voucher dates it falls back to the yj01..yj12 close dates in z_jzbz, using the
        ' same year substring as at ledger loading.
        If CheckEmpty(ds) Then
            SQL = ""
            For iYear = 1 To 12
                If iYear = 1 Then
                    SQL = "select distinct "
                Else
                    SQL = SQL & vbCrLf & " UNION "
                    SQL = SQL & vbCrLf & " select distinct "
                End If
                SQL = SQL & vbCrLf & GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "convert(varchar(10),yj" & Format(iYear, "00") & ",102)", 1, 4)
                SQL = SQL & vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(iYear, "00") & " is not null"
            Next
            SQL = SQL & vbCrLf & " order by 1"
            CurrentRowItem.ItemConn.CommandText = SQL
            ds = CurrentRowItem.ItemConn.GetDataTable
            If CheckEmpty(ds) = False Then
                BYear = FormatValue(ds.Rows(0)(0), iDataFormat.iInteger)
                EYear = FormatValue(ds.Rows(ds.Rows.Count - 1)(0), iDataFormat.iInteger)
            Else
                Exit Function
            End If
        Else
            BYear = FormatValue(ds.Rows(0)(0), iDataFormat.iInteger)
            EYear = FormatValue(ds.Rows(ds.Rows.Count - 1)(0), iDataFormat.iInteger)
        End If


        ' The guard only matters if the values come back out of order; with a single year, BYear
        ' equals EYear and one year is returned.
        If BYear <= EYear Then
            For iYear = BYear To EYear
                YearList.Add(iYear)
            Next
        End If

        Return YearList
    End Function

    ''' <summary>
    ''' Lists each month that has a date in any of the yj01..yj12 columns of z_jzbz. If yj01 to yj03
    ''' are filled it returns 1, 2, 3, and it returns Nothing when none are filled.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        GetPeriods = Nothing

        Dim PeriodList As New List(Of Integer)
        Dim ds As New DataTable

        Dim SQL As String = ""
        For iYear As Integer = 1 To 12
            If iYear = 1 Then
                SQL = "select distinct "
            Else
                SQL = SQL & vbCrLf & " UNION "
                SQL = SQL & vbCrLf & " select distinct "
            End If
            SQL = SQL & vbCrLf & GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "convert(varchar(10),yj" & Format(iYear, "00") & ",102)", 6, 2)
            SQL = SQL & vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(iYear, "00") & " is not null"
        Next
        SQL = SQL & vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = SQL
        ds = CurrentRowItem.ItemConn.GetDataTable
        If CheckEmpty(ds) Then Exit Function

        For i As Integer = 0 To ds.Rows.Count - 1
            PeriodList.Add(FormatValue(ds.Rows(i)(0), iDataFormat.iInteger))
        Next

        Return PeriodList
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' The definition data comes entirely from the base class's GetDefineData.
        TransferDefine = CurrentTransfer.TranData(GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        ' Period rows come from the base class's monthly period SQL. The source ledger is not
        ' queried here.
        TransferPeriod = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Month, 0))
    End Function

    ''' <summary>
    ''' Unions four flat code lists tagged C, D, E and P. Only the first SELECT carries aliases
    ''' because a UNION takes its column names from its first branch, and every item has an empty
    ''' parent, level 1 and the detail flag.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim SQL As String
        SQL = ""
        SQL = ""
        SQL = SQL & vbCrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")
        If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.Oracle Then
            ' Customer items are keyed by dqh joined with dwdm. TransferVoucher builds ProjCode1
            ' and TransferBalance builds the same key the same way, so the codes match.
            SQL = SQL & vbCrLf & ",dqh || dwdm" & AppendColName("ProjCode")
        Else
            SQL = SQL & vbCrLf & ",dqh + dwdm" & AppendColName("ProjCode")
        End If
        SQL = SQL & vbCrLf & ",dwmc" & AppendColName("ProjName")
        SQL = SQL & vbCrLf & ",''" & AppendColName("ProjParentCode")
        SQL = SQL & vbCrLf & ",1" & AppendColName("ProjLevel")
        SQL = SQL & vbCrLf & ",1" & AppendColName("ProjIsDetail")

        SQL = SQL & vbCrLf & " from " & fn_TBName("dwtx")
        SQL = SQL & vbCrLf & " union all"
        SQL = SQL & vbCrLf & " SELECT 'D'"
        SQL = SQL & vbCrLf & ",dm"
        SQL = SQL & vbCrLf & ",xm"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",1"
        SQL = SQL & vbCrLf & ",1"

        SQL = SQL & vbCrLf & " from " & fn_TBName("z_bmry")
        SQL = SQL & vbCrLf & " union all"
        SQL = SQL & vbCrLf & " SELECT 'E'"
        SQL = SQL & vbCrLf & ",dm"
        SQL = SQL & vbCrLf & ",xm"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",1"
        SQL = SQL & vbCrLf & ",1"

        SQL = SQL & vbCrLf & " from " & fn_TBName("z_gr")
        SQL = SQL & vbCrLf & " union all"
        SQL = SQL & vbCrLf & " SELECT 'P'"
        SQL = SQL & vbCrLf & ",dm"
        SQL = SQL & vbCrLf & ",mc"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",1"
        SQL = SQL & vbCrLf & ",1"

        SQL = SQL & vbCrLf & " from " & fn_TBName("z_items")
        ' Sorting by type tag and then code keeps each type's items together.
        SQL = SQL & vbCrLf & " order  by 1,2"
        If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.FoxPro Then
            ' UCase also changes string literals, so any lower-case literal added to these queries
            ' comes out upper-case on FoxPro.
            SQL = UCase(SQL)
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' Emits one row per type whose source table has at least one row; DISTINCT reduces a table's
    ''' many rows to one and an empty table gives no row. AnyWhere gets English type names and the
    ''' other engines get the fixed Chinese labels.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim SQL As String
        SQL = ""
        SQL = ""
        If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.AnyWhere Then
            SQL = SQL & vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
            SQL = SQL & vbCrLf & " ,'Customer'" & AppendColName("ProjTypeName")
            SQL = SQL & vbCrLf & " from " & fn_TBName("dwtx")
            SQL = SQL & vbCrLf & " union all"
            SQL = SQL & vbCrLf & " SELECT distinct 'D','Department'"

            SQL = SQL & vbCrLf & " from " & fn_TBName("z_bmry")
            SQL = SQL & vbCrLf & " union all"
            SQL = SQL & vbCrLf & " SELECT distinct 'E','Employee'"

            SQL = SQL & vbCrLf & " from " & fn_TBName("z_gr")
            SQL = SQL & vbCrLf & " union all"
            SQL = SQL & vbCrLf & " SELECT distinct 'P','Project'"
            SQL = SQL & vbCrLf & " from " & fn_TBName("z_items")
        Else
            SQL = SQL & vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
            SQL = SQL & vbCrLf & " ,'往来核算'" & AppendColName("ProjTypeName")
            SQL = SQL & vbCrLf & " from " & fn_TBName("dwtx")
            SQL = SQL & vbCrLf & " union all"
            SQL = SQL & vbCrLf & " SELECT distinct 'D','部门核算'"

            SQL = SQL & vbCrLf & " from " & fn_TBName("z_bmry")
            SQL = SQL & vbCrLf & " union all"
            SQL = SQL & vbCrLf & " SELECT distinct 'E','人员核算'"

            SQL = SQL & vbCrLf & " from " & fn_TBName("z_gr")
            SQL = SQL & vbCrLf & " union all"
            SQL = SQL & vbCrLf & " SELECT distinct 'P','项目核算'"

            SQL = SQL & vbCrLf & " from " & fn_TBName("z_items")
        End If
        SQL = SQL & vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' One row per account. AcctCate is the first character of the code, AcctDC comes from NG_DC,
    ''' and four slots mark auxiliary types C, E, D and P, with AcctProjCount their sum.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim SQL As String
        SQL = ""
        SQL = "SELECT k.kmdm" & AppendColName("AcctCode")
        SQL = SQL & vbCrLf & ",k.kmmc" & AppendColName("AcctName")
        SQL = SQL & vbCrLf & "," & GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "k.kmdm", 1, 1) & AppendColName("AcctCate")
        SQL = SQL & vbCrLf & "," & NG_DC("k") & AppendColName("AcctDC")
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            ' Oracle branch: kmxz 3 or 5 counts as C, 6 as E, a non-null non-zero bm as D, and any
            ' matching z_projkm row (max(p.dm) not null) as P. An account with kmxz '3', bm 1 and
            ' a z_projkm row gets a count of 3 with codes C, '', D, P.
            SQL = SQL & vbCrLf & ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
            SQL = SQL & vbCrLf & "+decode(k.bm,null,0,0,0,1)"
            SQL = SQL & vbCrLf & "+decode(max(p.dm),null,0,1)" & AppendColName("AcctProjCount")
            SQL = SQL & vbCrLf & ",decode(k.kmxz,'3','C','5','C','')" & AppendColName("AcctProjTypeCode1")
            SQL = SQL & vbCrLf & ",decode(k.kmxz,'6','E','')" & AppendColName("AcctProjTypeCode2")
            SQL = SQL & vbCrLf & ",decode(k.bm,null,'',0,'','D')" & AppendColName("AcctProjTypeCode3")
            SQL = SQL & vbCrLf & ",decode(max(p.dm),null,'','P')" & AppendColName("AcctProjTypeCode4")
        Else
            ' The other engines use correlated subqueries. The C test here also counts an account
            ' that has rows in z_proj, which the Oracle branch does not check.
            SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "1", "0")
            SQL = SQL & vbCrLf & "+" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='6'", "1", "0")
            SQL = SQL & vbCrLf & "+" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.bm<>0", "1", "0")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                ' FoxPro adds the P flag with iif over a count, since the CASE form used elsewhere
                ' is not written for it.
                SQL = SQL & vbCrLf & "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm", "p")
                SQL = SQL & vbCrLf & " where p.kmdm=k.kmdm)" & AppendColName("AcctProjCount")
            Else
                SQL = SQL & vbCrLf & " +(case when (select max(p.dm) from " & fn_TBName("z_projkm", "p") & " where p.kmdm=k.kmdm) is null then 0 else 1 end)" & AppendColName("AcctProjCount")
            End If

            SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "'C'") & AppendColName("AcctProjTypeCode1")
            SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='6'", "'E'") & AppendColName("AcctProjTypeCode2")
            SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.bm<>0", "'D'") & AppendColName("AcctProjTypeCode3")
            SQL = SQL & vbCrLf & ",(select distinct 'P' from " & fn_TBName("z_projkm", "p") & " where k.kmdm=p.kmdm)" & AppendColName("AcctProjTypeCode4")
        End If
        SQL = SQL & vbCrLf & " From " & fn_TBName("km", "k")
        SQL = SQL & vbCrLf & " left join "
        SQL = SQL & vbCrLf & fn_TBName("z_projkm", "p")
        SQL = SQL & vbCrLf & " on k.kmdm=p.kmdm "
        ' Grouping is needed because the left join to z_projkm repeats an account once per
        ' matching row, and the Oracle branch uses max(p.dm). Grouping collapses these back to one
        ' row per account.
        SQL = SQL & vbCrLf & " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"
        SQL = SQL & vbCrLf & " Order by k.kmdm"
        If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.FoxPro Then
            SQL = UCase(SQL)
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' Builds a balance-direction factor. yefx '1' gives 1 and '2' gives -1; any other value falls
    ''' back to the code's first character, where '1' or '4' gives 1 and anything else -1. So yefx
    ''' null with kmdm "2202" gives -1.
    ''' </summary>
    Private Function NG_DC(Optional ByVal sAlias As String = "") As String
        If Not sAlias = "" Then sAlias = sAlias & "."
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            NG_DC = "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else
            NG_DC = GetSQLCase(CurrentRowItem.ExpPara("DBType"), sAlias & "yefx='1'", "1", _
                sAlias & "yefx='2'", "-1", _
                GetSQLCase(CurrentRowItem.ExpPara("DBType"), GetSQLSubString(CurrentRowItem.ExpPara("DBType"), sAlias & "kmdm", 1, 1) & "= '1'", "1", GetSQLSubString(CurrentRowItem.ExpPara("DBType"), sAlias & "kmdm", 1, 1) & "= '4'", "1", "-1"))
        End If

    End Function

    ''' <summary>
    ''' Reads the voucher-type setting from the pzlx row flagged selected = 1 through the ledger
    ''' connection. Any exception makes it return 1.
    ''' </summary>
    Private Function NG_PZTypeID() As Integer
        Try
            Dim sSQL As String
            Dim ds As New DataTable
            Dim rs As Object
            rs = CreateObject("ADODB.Recordset")
            rs.CursorLocation = 3

            sSQL = "Select type "
            sSQL = sSQL & " From " & fn_TBName("pzlx")
            sSQL = sSQL & " Where selected = 1"

            CurrentRowItem.ItemConn.CommandText = sSQL
            NG_PZTypeID = CurrentRowItem.ItemConn.GetValue
        Catch ex As Exception
            NG_PZTypeID = 1
        End Try
    End Function

    ''' <summary>
    ''' Collects the wage item sequences into vCase. Returns False if the query fails (On Error
    ''' jumps past the True assignment) or finds no sequences.
    ''' </summary>
    Private Function NG_GZ() As Boolean
        On Error GoTo Err_
        Dim dsGZKX As DataTable, iCount As Integer
        NG_GZ = False
        Dim sSQL As String = "select distinct seq "
        sSQL = sSQL & " from " & fn_TBName("gz_kx")
        sSQL = sSQL & " where id < 81"
        sSQL = sSQL & " and not mc is null"
        sSQL = sSQL & " and mc <> ''"
        sSQL = sSQL & " order by seq"
        ' The FoxPro upper-casing also turns the empty literal '' into '' again, so the mc <> ''
        ' filter is unchanged.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then sSQL = UCase(sSQL)
        CurrentRowItem.ItemConn.CommandText = sSQL
        dsGZKX = CurrentRowItem.ItemConn.GetDataTable
        If CheckEmpty(dsGZKX) = True Then Exit Function

        ' For sequences 3 and 7 the array becomes "k.seq=3", "d.item03", "k.seq=7", "d.item07",
        ' "0", so UBound is 4. Each pair maps one sequence to its data column, and the final "0"
        ' is the default.
        ReDim vCase(0)
        iCount = 0
        For i As Integer = 0 To dsGZKX.Rows.Count - 1
            iCount = iCount + 1
            ReDim Preserve vCase(iCount * 2)
            vCase((iCount - 1) * 2) = "k.seq=" & FormatValue(dsGZKX.Rows(i)(0), iDataFormat.iInteger)
            ' Formats the raw row value with two digits, so sequence 3 selects column d.item03.
            vCase((iCount * 2 - 1)) = "d.item" & Format(dsGZKX.Rows(i)(0), "00")
        Next
        vCase(iCount * 2) = "0"
        NG_GZ = True
Err_:

    End Function

    ''' <summary>
    ''' Returns the SQL expression for a voucher's group from the voucher-type id and the engine.
    ''' AnyWhere and FoxPro get short codes, Oracle and the rest get Chinese names, and an id that
    ''' matches no case gives an empty string.
    ''' </summary>
    Private Function NG_PZType(ByVal iPZTypeID As Long) As String

        '-- 返回账薄凭证类型
        NG_PZType = ""
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.AnyWhere Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'SK'"
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'FK'"
                    NG_PZType = NG_PZType & " else 'ZZ'"
                    NG_PZType = NG_PZType & " end "
                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'XS' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'XF' "
                    NG_PZType = NG_PZType & " when p.pzlx='3' then 'YS' "
                    NG_PZType = NG_PZType & " when p.pzlx='4' then 'YF' "
                    NG_PZType = NG_PZType & " else 'ZZ' "
                    NG_PZType = NG_PZType & " end"
                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'XJ' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'YH' "
                    NG_PZType = NG_PZType & " else 'ZZ' "
                    NG_PZType = NG_PZType & " end "
            End Select
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    ' FoxPro uses nested iif on the unqualified pzlx column in place of CASE.
                    NG_PZType = NG_PZType & " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                Case eNGPzType.xianshou
                    NG_PZType = NG_PZType & " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                Case eNGPzType.xianyin
                    NG_PZType = NG_PZType & " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
            End Select
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " '记账' "
                Case eNGPzType.shoufu
                    ' Oracle uses decode, whose last argument is the fallback for any pzlx value
                    ' not listed.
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
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '收款'"
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '付款'"
                    NG_PZType = NG_PZType & " else '转帐'"
                    NG_PZType = NG_PZType & " end "
                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '现收' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '现付' "
                    NG_PZType = NG_PZType & " when p.pzlx='3' then '银收' "
                    NG_PZType = NG_PZType & " when p.pzlx='4' then '银付' "
                    NG_PZType = NG_PZType & " else '转帐' "
                    NG_PZType = NG_PZType & " end"
                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '现金' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '银行' "
                    NG_PZType = NG_PZType & " else '转帐' "
                    NG_PZType = NG_PZType & " end "
            End Select
        End If

    End Function

    ''' <summary>
    ''' Builds the opening balances at BegPeriod as one UNION ALL of five parts: account totals from
    ''' hz and slhz, customer lines from z_dwwl, employee lines from z_grwl, department balances
    ''' from bmhz and project vouchers from z_proj. Each part puts its auxiliary code in a different
    ''' one of the four slots.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim SQL As String
        SQL = ""
        Dim SQLy1 As String = ""
        Dim SQLq1 As String = ""

        ' Adds the movements of each month before BegPeriod. For BegPeriod 3 it appends "+ jfe01 -
        ' dfe01 + jfe02 - dfe02", each wrapped by N2Z, and for BegPeriod 1 it adds nothing.
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            SQLy1 = SQLy1 & " + " & N2Z("h.jfe" & Format(i, "00")) & " - " & N2Z("h.dfe" & Format(i, "00"))
            SQLq1 = SQLq1 & " + " & N2Z("s.ssl" & Format(i, "00")) & " - " & N2Z("s.fsl" & Format(i, "00"))
        Next

        SQL = "SELECT k.kmdm" & AppendColName("AcctCode")
        ' The account-total part has no auxiliary codes but still emits four empty columns, so all
        ' five parts have the same width and take their names from this first part.
        For i As Integer = 1 To 4
            SQL = SQL & vbCrLf & ",''"

            Select Case i
                Case 1
                    SQL = SQL & vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 2
                    SQL = SQL & vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 3
                    SQL = SQL & vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 4
                    SQL = SQL & vbCrLf & AppendColName("AcctProjTypeCode4")
            End Select
        Next

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            ' Opening amount = (year-start balance, signed by jhd '1' as +1 else -1, plus jlje
            ' minus dlje plus the earlier months) times the account's direction from NG_DC.
            SQL = SQL & vbCrLf & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & SQLy1 & ") *" & NG_DC("k") & AppendColName("BegBal")
            SQL = SQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & SQLq1 & ")" & AppendColName("BegQty")
        Else
            SQL = SQL & vbCrLf & ",(" & N2Z("h.ncye") & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "h.jhd='1'", "1", "-1") & " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & SQLy1 & ") *" & NG_DC("k") & AppendColName("BegBal")
            SQL = SQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "s.sf=1", "1", "-1") & " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & SQLq1 & ")" & AppendColName("BegQty")
        End If
        '如果不是凭证第一期，要计算凭证最后一期的期末余额
        SQL = SQL & vbCrLf & " from "
        SQL = SQL & vbCrLf & " (" & fn_TBName("km", "k")
        SQL = SQL & vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
        SQL = SQL & vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

        SQL = SQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        SQL = SQL & vbCrLf & " SELECT k.kmdm"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            ' Customer lines put dqh+dwdm in slot 1 and bmry in slot 3, summed per account and
            ' code for months before BegPeriod.
            SQL = SQL & vbCrLf & ",d.dqh||d.dwdm"
        Else
            SQL = SQL & vbCrLf & ",d.dqh+d.dwdm"
        End If
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",d.bmry"
        SQL = SQL & vbCrLf & ",''"
        ' Amount per line is (j - d) times the account direction, with nulls counted as 0.
        SQL = SQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
        '数量
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            SQL = SQL & vbCrLf & ",0"
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            SQL = SQL & vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            SQL = SQL & vbCrLf & ",sum(" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.j is null", "1", " -1") & " * d.sl)"
        End If

        SQL = SQL & vbCrLf & " from " & fn_TBName("z_dwwl", "d")
        SQL = SQL & vbCrLf & "," & fn_TBName("km", "k")
        SQL = SQL & vbCrLf & " where (k.kmxz='3' or k.kmxz='5')"
        SQL = SQL & vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
        SQL = SQL & vbCrLf & " and k.kmdm=d.kmdm"
        SQL = SQL & vbCrLf & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"

        SQL = SQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        SQL = SQL & vbCrLf & " SELECT k.kmdm"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",d.xm"
        SQL = SQL & vbCrLf & ",e.bmry"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"

        '数量
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            SQL = SQL & vbCrLf & ",0"
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            SQL = SQL & vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            SQL = SQL & vbCrLf & ",sum(" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.j is null", "1", " -1") & " * d.sl)"
        End If
        ' Employee lines join z_gr to pick up bmry, with the employee code in slot 2 and bmry in
        ' slot 3.
        SQL = SQL & vbCrLf & " from " & fn_TBName("z_grwl", "d")
        SQL = SQL & vbCrLf & "," & fn_TBName("km", "k")
        SQL = SQL & vbCrLf & "," & fn_TBName("z_gr", "e")
        SQL = SQL & vbCrLf & " where k.kmxz='6'"
        SQL = SQL & vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
        SQL = SQL & vbCrLf & " and k.kmdm=d.kmdm"
        SQL = SQL & vbCrLf & " and d.xm=e.dm"
        SQL = SQL & vbCrLf & " group by k.kmdm,d.xm,e.bmry"

        SQL = SQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        SQL = SQL & vbCrLf & " SELECT d.kmdm"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",d.dm"
        SQL = SQL & vbCrLf & ",''"

        ' Rebuilt on alias d because the department part reads the same monthly columns from bmhz,
        ' not from hz and slhz.
        SQLy1 = ""
        SQLq1 = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            SQLy1 = SQLy1 & " + " & N2Z("d.jfe" & Format(i, "00")) & " - " & N2Z("d.dfe" & Format(i, "00"))
            SQLq1 = SQLq1 & " + " & N2Z("d.ssl" & Format(i, "00")) & " - " & N2Z("d.fsl" & Format(i, "00"))
        Next
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            SQL = SQL & vbCrLf & ",(" & N2Z("d.ncye") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & SQLy1 & ") *" & NG_DC("k")
            ' The quantity sign in this part comes from the account's sf in km.
            SQL = SQL & vbCrLf & ",(" & N2Z("d.ncjcsl") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & SQLq1 & ")"
        Else
            SQL = SQL & vbCrLf & ",(" & N2Z("d.ncye") & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.jhd='1'", "1", "-1") & " + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & SQLy1 & ") *" & NG_DC("k")
            SQL = SQL & vbCrLf & ",(" & N2Z("d.ncjcsl") & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.sf=1", "1", "-1") & " + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & SQLq1 & ")"
        End If
        SQL = SQL & vbCrLf & " from " & fn_TBName("bmhz", "d")
        SQL = SQL & vbCrLf & "," & fn_TBName("km", "k")
        ' Department balances apply only to accounts that are not of kmxz 3, 5 or 6 and have bm =
        ' 1.
        SQL = SQL & vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        SQL = SQL & vbCrLf & " and k.bm=1"
        SQL = SQL & vbCrLf & " and k.kmdm=d.kmdm"

        SQL = SQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        SQL = SQL & vbCrLf & " SELECT k.kmdm"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",''"
        SQL = SQL & vbCrLf & ",d.dm"
        SQL = SQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            SQL = SQL & vbCrLf & ",sum(decode(d.j,null,1,-1) * d.sl)"
        Else
            SQL = SQL & vbCrLf & ",sum(" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.j is null", "1", " -1") & " * d.sl)"
        End If

        SQL = SQL & vbCrLf & " from " & fn_TBName("z_proj", "d")
        SQL = SQL & vbCrLf & "," & fn_TBName("km", "k")
        SQL = SQL & vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        ' Project vouchers cover the remaining accounts, where bm is not 1 or is null. Their date
        ' cutoff below is a calendar date, not a month number.
        SQL = SQL & vbCrLf & " and (k.bm<>1 or k.bm is null)"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            ' The cutoff is the first day of BegPeriod in the row item's year, for example year Y
            ' and period 4 give Y-04-01, written in each dialect's date form.
            SQL = SQL & vbCrLf & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            SQL = SQL & vbCrLf & " and d.pzrq < CDate('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "')"
        Else
            SQL = SQL & vbCrLf & " and d.pzrq < '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1) & "'"
        End If
        SQL = SQL & vbCrLf & " and k.kmdm=d.kmdm"
        SQL = SQL & vbCrLf & " group by k.kmdm,d.dm"

        SQL = SQL & vbCrLf & vbCrLf & " Order By 1"
        ' Produces "Order By 1,2,3,4,5": account code, then the four slots.
        For iii As Integer = 1 To 4
            SQL = SQL & vbCrLf & "," & iii + 1
        Next


        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            SQL = UCase(SQL)
        End If


        Return CurrentTransfer.TranData(SQL)

    End Function

    ''' <summary>
    ''' Wraps a column in the dialect's null replacement from GetSQLIsNull. The default "0" can be
    ''' replaced by another column, as in N2Z("x.j", "p.j").
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Sends a separate query for each period from BegPeriod to EndPeriod. It returns False at the
    ''' first period whose transfer fails, so later periods are not sent.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim SQL As String
        SQL = ""
        Dim SQLy1 As String
        Dim SQLy2 As String
        Dim SQLy3 As String
        Dim SQLq1 As String
        Dim SQLq2 As String
        Dim SQLq3 As String
        For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            SQL = "SELECT k.kmdm " & AppendColName("Code")
            SQL = SQL & vbCrLf & "," & iPeriod & AppendColName("IntPeriod")
            SQLy2 = ""
            SQLy3 = ""
            SQLy1 = ""
            SQLq1 = ""
            SQLq2 = ""
            SQLq3 = ""
            ' Opening values for period p add months 1 to p-1, so period 3 sums months 01 and 02
            ' on top of the year-start figures.
            For ii As Integer = 1 To iPeriod - 1
                SQLy1 = SQLy1 & " + " & N2Z("h.jfe" & Format(ii, "00")) & " - " & N2Z("h.dfe" & Format(ii, "00"))
                SQLq1 = SQLq1 & " + " & N2Z("s.ssl" & Format(ii, "00")) & " - " & N2Z("s.fsl" & Format(ii, "00"))
            Next
            ' The movement columns read only the current period, so period 3 uses jfe03, dfe03,
            ' ssl03 and fsl03.
            SQLy2 = N2Z("h.jfe" & Format(iPeriod, "00"))
            SQLy3 = N2Z("h.dfe" & Format(iPeriod, "00"))
            SQLq2 = N2Z("s.ssl" & Format(iPeriod, "00"))
            SQLq3 = N2Z("s.fsl" & Format(iPeriod, "00"))

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                SQL = SQL & vbCrLf & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & SQLy1 & ") *" & NG_DC("k") & AppendColName("BegBal")
                SQL = SQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & SQLq1 & ")" & AppendColName("BegQty")
            Else
                SQL = SQL & vbCrLf & ",(" & N2Z("h.ncye") & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "h.jhd='1'", "1", "-1") & " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & SQLy1 & ") *" & NG_DC("k") & AppendColName("BegBal")
                SQL = SQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "s.sf=1", "1", "-1") & " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & SQLq1 & ")" & AppendColName("BegQty")
            End If
            SQL = SQL & vbCrLf & "," & SQLy2 & AppendColName("DebitBal")
            SQL = SQL & vbCrLf & "," & SQLy3 & AppendColName("CreditBal")
            SQL = SQL & vbCrLf & "," & SQLq2 & AppendColName("DebitQty")
            SQL = SQL & vbCrLf & "," & SQLq3 & AppendColName("CreditQty")

            '如果不是凭证第一期，要计算凭证最后一期的期末余额

            SQL = SQL & vbCrLf & " from "
            SQL = SQL & vbCrLf & " (" & fn_TBName("km", "k")
            SQL = SQL & vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
            SQL = SQL & vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

            SQL = SQL & vbCrLf & vbCrLf & " Order By 1"
            If Not CurrentTransfer.TranData(SQL) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds one UNION ALL branch per period from z_pz01..z_pz12 and sends them as a single query.
    ''' The voucher-type id is read once before the loop.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim SQL As String
        SQL = ""
        Dim iPZTypeID As Integer
        iPZTypeID = NG_PZTypeID()

        SQL = ""
        For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If iPeriod > CurrentRowItem.BegPeriod Then
                SQL = SQL & vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            End If
            SQL = SQL & vbCrLf & " Select NULL" & AppendColName("Flag")
            SQL = SQL & vbCrLf & ",p.pzrq" & AppendColName("MakeDate")
            SQL = SQL & vbCrLf & "," & iPeriod & AppendColName("IntPeriod")

            ' FoxPro always gets an empty group. Other engines use NG_PZType unless the type id is
            ' 5, in which case the group name is taken from pzlxzdy.
            If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.FoxPro Then
                SQL = SQL & vbCrLf & ",''"
            Else
                If iPZTypeID <> 5 Then
                    SQL = SQL & vbCrLf & "," & NG_PZType(iPZTypeID)
                Else
                    If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.Oracle Then
                        '如果是Oracle, 将转换选择的其他凭证类型
                        SQL = SQL & vbCrLf & ",t.mc"
                    Else
                        '其他数据库时，将转换选择的其他凭证类型
                        SQL = SQL & vbCrLf & ",(select mc from " & fn_TBName("pzlxzdy") & " where dm=p.pzlx)"
                    End If
                End If
            End If
            SQL = SQL & vbCrLf & AppendColName("VchGroup")

            SQL = SQL & vbCrLf & " ,p.pzh" & AppendColName("GroupNum")
            SQL = SQL & vbCrLf & " ,p.fj" & AppendColName("AttachmentCount")
            SQL = SQL & vbCrLf & " ,p.kmdm" & AppendColName("AcctCode")
            If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.Oracle Then
                SQL = SQL & vbCrLf & " ,p.dqh || p.dwdm" '如果是Oracle，将核算项目当字符串格式处理
            Else
                SQL = SQL & vbCrLf & " ,p.dqh + p.dwdm"
            End If
            SQL = SQL & vbCrLf & AppendColName("ProjCode1")
            SQL = SQL & vbCrLf & " ,p.lxr" & AppendColName("ProjCode2")
            SQL = SQL & vbCrLf & " ,p.bmry" & AppendColName("ProjCode3")
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.FoxPro Then
                ' The project comes from the voucher line and falls back to the detail row in
                ' z_pzxm when the line has none.
                SQL = SQL & vbCrLf & " ," & N2Z("p.proj", "x.proj")
            Else
                SQL = SQL & vbCrLf & " ,p.proj"
            End If

            SQL = SQL & vbCrLf & AppendColName("ProjCode4")
            SQL = SQL & vbCrLf & " ,p.zy" & AppendColName("Summary")
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.FoxPro Then
                ' The amounts prefer the z_pzxm detail row and fall back to the voucher line when
                ' no detail row joined.
                SQL = SQL & vbCrLf & " ," & N2Z("x.j", "p.j") & AppendColName("DebitBal")
                SQL = SQL & vbCrLf & " ," & N2Z("x.d", "p.d") & AppendColName("CreditBal")
                If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.Oracle Then
                    SQL = SQL & vbCrLf & " ,decode(p.j,null,0,p.sl)" & AppendColName("DebitQty")
                    SQL = SQL & vbCrLf & " ,decode(p.d,null,0,p.sl)" & AppendColName("CreditQty")
                Else
                    ' Quantity goes to the side that has an amount: DebitQty is sl only when j is
                    ' not null, and CreditQty is sl only when d is not null.
                    SQL = SQL & vbCrLf & " ," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.j is null", "0", "p.sl") & AppendColName("DebitQty")
                    SQL = SQL & vbCrLf & " ," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.d is null", "0", "p.sl") & AppendColName("CreditQty")
                End If
            Else
                SQL = SQL & vbCrLf & " ,p.j" & AppendColName("DebitBal")
                SQL = SQL & vbCrLf & " ,p.d" & AppendColName("CreditBal")
                SQL = SQL & vbCrLf & " ," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.j is null", "0", "p.sl") & AppendColName("DebitQty")
                SQL = SQL & vbCrLf & " ," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.d is null", "0", "p.sl") & AppendColName("CreditQty")
            End If

            SQL = SQL & vbCrLf & " ,p.zdy" & AppendColName("MakeUser")
            ' The two id columns are positions 18 and 19 of the select list. The final ORDER BY
            ' sorts on them.
            SQL = SQL & vbCrLf & " ,p.id"
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.FoxPro Then
                SQL = SQL & vbCrLf & " ,x.id"
            Else
                SQL = SQL & vbCrLf & " ,0"
            End If

            SQL = SQL & vbCrLf & " From " & fn_TBName("z_pz" & Format(iPeriod, "00"), "p")
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.FoxPro Then
                If CurrentRowItem.ExpPara("DBType") = Core.DataProvider.DbCate.Oracle Then
                    SQL = SQL & vbCrLf & "," & fn_TBName("z_pzxm", "x")
                    SQL = SQL & vbCrLf & "," & fn_TBName("pzlxzdy", "t")
                    ' Oracle's (+) marks an outer join. Putting (+) on x.mon as well keeps
                    ' vouchers with no matching detail row for this month.
                    SQL = SQL & vbCrLf & " where p.pzh=x.pzh(+)"
                    SQL = SQL & vbCrLf & " and p.pzlx=x.pzlx(+)"
                    SQL = SQL & vbCrLf & " and p.id2=x.id2(+)"
                    SQL = SQL & vbCrLf & " and x.mon(+)=" & iPeriod
                    SQL = SQL & vbCrLf & " and p.pzlx=t.dm(+)"
                Else
                    SQL = SQL & vbCrLf & " left join " & fn_TBName("z_pzxm", "x")
                    SQL = SQL & vbCrLf & " on p.pzh=x.pzh"
                    SQL = SQL & vbCrLf & " and p.pzlx=x.pzlx"
                    SQL = SQL & vbCrLf & " and p.id2=x.id2"
                    ' The month test goes in the ON clause for the same reason: in WHERE it would
                    ' drop voucher lines that have no detail row.
                    SQL = SQL & vbCrLf & " and x.mon=" & iPeriod
                End If
            End If
        Next
        ' Sorts by MakeDate, VchGroup and GroupNum, then by voucher id and detail id in descending
        ' order.
        SQL = SQL & vbCrLf & " order by 2,4,5,18 desc,19 desc"

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            SQL = UCase(SQL)
        End If


        Return CurrentTransfer.TranData(SQL)

    End Function

    ''' <summary>
    ''' fn_Check probes the table first. When the table is absent, TranData is given an empty query,
    ''' as in the other inventory, wage and fixed-asset methods.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim SQL As String
        SQL = ""
        If fn_Check(fn_TBName("kc_chlb"), "*") Then
            SQL = "SELECT dm" & AppendColName("ICCode")
            SQL = SQL & vbCrLf & ",mc" & AppendColName("ICName")
            SQL = SQL & vbCrLf & ",''" & AppendColName("ICParent")
            SQL = SQL & vbCrLf & ",1" & AppendColName("ICLevel")
            SQL = SQL & vbCrLf & ",1" & AppendColName("ICIsDetail")
            SQL = SQL & vbCrLf & " From " & fn_TBName("kc_chlb")
            SQL = SQL & vbCrLf & " Order by dm"
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim SQL As String
        SQL = ""
        If fn_Check(fn_TBName("kc_chlb"), "*") Then
            ' Types are read from the same category table as TransferICCate, so type codes equal
            ' category codes.
            SQL = "SELECT dm" & AppendColName("ICTypeCode")
            SQL = SQL & vbCrLf & ",mc" & AppendColName("ICTypeName")
            SQL = SQL & vbCrLf & " From " & fn_TBName("kc_chlb")
            SQL = SQL & vbCrLf & " Order by dm"
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim SQL As String
        SQL = ""
        If fn_Check(fn_TBName("kc_dm"), "*") Then
            SQL = "SELECT dm" & AppendColName("ICItemCode")

            SQL = SQL & vbCrLf & ",mc" & AppendColName("ICItemName")
            SQL = SQL & vbCrLf & ",chlb" & AppendColName("ICCateCode")
            ' chlb fills both ICCateCode and ICTypeCode, matching the shared source of the two
            ' previous methods.
            SQL = SQL & vbCrLf & ",chlb" & AppendColName("ICTypeCode")
            SQL = SQL & vbCrLf & ",gg" & AppendColName("ICItemModel")
            SQL = SQL & vbCrLf & ",dw" & AppendColName("ICItemUnit")
            SQL = SQL & vbCrLf & ",dj_j" & AppendColName("PlanPrice")
            SQL = SQL & vbCrLf & ",0" & AppendColName("SalePrice")
            SQL = SQL & vbCrLf & ",0" & AppendColName("BuyPrice")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' PriceFlag maps ffid 1→1, 2→3, 4→2, 5→4 and 7→6, and any other value to 2. The
                ' decode and the GetSQLCase call list the same pairs.
                SQL = SQL & vbCrLf & ",decode(ffid,1,1,2,3,4,2,5,4,7,6,2)"
            Else
                SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid = 1", "1", "ffid = 2", "3", "ffid = 4", "2", "ffid = 5", "4", "ffid = 7", "6", "2")
            End If
            SQL = SQL & vbCrLf & AppendColName("PriceFlag")
            SQL = SQL & vbCrLf & " FROM " & fn_TBName("kc_dm")
            ' Items are read only from the rows with ckdm '00' and islb 0, the same filter
            ' TransferICBal uses.
            SQL = SQL & vbCrLf & " where ckdm='00'"
            SQL = SQL & vbCrLf & " and islb=0 "
            SQL = SQL & vbCrLf & " Order by dm "

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then SQL = UCase(SQL)
        End If

        Return CurrentTransfer.TranData(SQL)

    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim SQL As String
        SQL = ""
        If fn_Check(fn_TBName("kc_ck"), "*") Then
            SQL = "SELECT dm" & AppendColName("ICStockCode")
            SQL = SQL & vbCrLf & ",mc" & AppendColName("ICStockName")
            SQL = SQL & vbCrLf & " FROM " & fn_TBName("kc_ck")
            ' The '00' store is left out of the store list; TransferICItem and TransferICBal use
            ' it as their item filter.
            SQL = SQL & vbCrLf & " Where dm<>'00' "
            SQL = SQL & vbCrLf & " Order by dm"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                SQL = UCase(SQL)
            End If
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim SQL As String
        SQL = ""
        ' The probe checks only kc_yt, although the query also reads kc_ly.
        If fn_Check(fn_TBName("kc_yt"), "*") Then
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' Codes from kc_ly get the prefix '01' and flag 0, and codes from kc_yt get '02'
                ' and flag 1. TransferICList builds its ICTypeCode the same way.
                SQL = "Select '01' || dm"
            Else
                SQL = "Select '01' + dm"
            End If
            SQL = SQL & vbCrLf & AppendColName("ICBussCode")
            SQL = SQL & vbCrLf & ",mc" & AppendColName("ICBussName")
            SQL = SQL & vbCrLf & ",0" & AppendColName("ICBussTypeFlag")

            SQL = SQL & vbCrLf & " from " & fn_TBName("kc_ly")

            SQL = SQL & vbCrLf & " union all"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                SQL = SQL & vbCrLf & " Select '02' || dm"
            Else
                SQL = SQL & vbCrLf & " Select '02' + dm"
            End If
            SQL = SQL & vbCrLf & ",mc"
            SQL = SQL & vbCrLf & ",1"
            SQL = SQL & vbCrLf & " from " & fn_TBName("kc_yt")
            SQL = SQL & vbCrLf & " order by 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                SQL = UCase(SQL)
            End If
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' One UNION ALL branch per period over the kc_dm items with ckdm '00' and islb 0. Each branch
    ''' gives that month's opening, movement and closing figures.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim SQL As String
        SQL = ""
        If fn_Check(fn_TBName("kc_dm"), "*") Then
            Dim SQLO1 As String, SQLO2 As String, SQLO3 As String
            For kii As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
                If kii > CurrentRowItem.BegPeriod Then SQL = SQL & vbCrLf & vbCrLf & " union all " & vbCrLf
                ' The month columns have no zero padding ("ssl1", not "ssl01"). For period 3 the
                ' opening quantity is ncjcsl + sljsl - fljsl + ssl1 - fsl1 + ssl2 - fsl2, with
                ' each term wrapped by N2Z.
                SQLO1 = N2Z("ncjcsl") & "+" & N2Z("sljsl") & "-" & N2Z("fljsl")
                SQLO2 = N2Z("ncye") & "+" & N2Z("jje") & "-" & N2Z("dje")
                ' SQLO3 is the same opening on the _j columns. BegDiff is SQLO2 - SQLO3.
                SQLO3 = N2Z("ncye_j") & "+" & N2Z("jje_j") & "-" & N2Z("dje_j")
                For kiii As Integer = 1 To kii - 1
                    SQLO1 = SQLO1 & "+" & N2Z("ssl" & kiii) & "-" & N2Z("fsl" & kiii)
                    SQLO2 = SQLO2 & "+" & N2Z("jje" & kiii) & "-" & N2Z("dje" & kiii)
                    SQLO3 = SQLO3 & "+" & N2Z("jje_j" & kiii) & "-" & N2Z("dje_j" & kiii)
                Next
                SQLO1 = "(" & SQLO1 & ")"
                SQLO2 = "(" & SQLO2 & ")"
                SQLO3 = "(" & SQLO3 & ")"

                Dim SQLM1 As String = "0" '数量借
                Dim SQLM2 As String = "0" '金额借
                Dim SQLM3 As String = "0" '本币借
                Dim SQLM4 As String = "0" '数量贷
                Dim SQLM5 As String = "0" '金额贷
                Dim SQLM6 As String = "0" '本币贷
                For kiii As Integer = 1 To kii
                    SQLM1 = SQLM1 & "+" & N2Z("ssl" & kiii)
                    SQLM4 = SQLM4 & "+" & N2Z("fsl" & kiii)
                    SQLM2 = SQLM2 & "+" & N2Z("jje" & kiii)
                    SQLM5 = SQLM5 & "+" & N2Z("dje" & kiii)
                    ' Because of the kiii = kii test, SQLM3 and SQLM6 hold only the current
                    ' month's differences: jje - jje_j on the debit side and dje - dje_j on the
                    ' credit side.
                    If kiii = kii Then SQLM3 = SQLM3 & "+" & N2Z("jje" & kiii) & "-" & N2Z("jje_j" & kiii)
                    If kiii = kii Then SQLM6 = SQLM6 & "+" & N2Z("dje" & kiii) & "-" & N2Z("dje_j" & kiii)
                Next
                SQLM1 = "(" & SQLM1 & ")"
                SQLM2 = "(" & SQLM2 & ")"
                SQLM3 = "(" & SQLM3 & ")"
                SQLM4 = "(" & SQLM4 & ")"
                SQLM5 = "(" & SQLM5 & ")"
                SQLM6 = "(" & SQLM6 & ")"
                SQL = SQL & vbCrLf & "SELECT " & kii & AppendColName("ICBalPeriod")
                SQL = SQL & vbCrLf & ",dm" & AppendColName("ICItemCode")

                SQL = SQL & vbCrLf & vbCrLf & "," & SQLO1 & AppendColName("ICBegQty")
                SQL = SQL & vbCrLf & vbCrLf & "," & SQLO2 & AppendColName("ICBegBal")

                SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumRecQty")
                SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumRecBal")
                SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumSendQty")
                SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumSendBal")

                SQL = SQL & vbCrLf & vbCrLf & ",ssl" & kii & AppendColName("ICRecQty")
                SQL = SQL & vbCrLf & ",jje" & kii & AppendColName("ICRecBal")
                SQL = SQL & vbCrLf & ",fsl" & kii & AppendColName("ICSendQty")
                SQL = SQL & vbCrLf & ",dje" & kii & AppendColName("ICSendBal")

                ' Closing = opening + this month's receipts - issues, for both quantity and
                ' amount.
                SQL = SQL & vbCrLf & vbCrLf & "," & SQLO1 & "+" & N2Z("ssl" & kii) & "-" & N2Z("fsl" & kii) & AppendColName("ICEndQty")
                SQL = SQL & vbCrLf & vbCrLf & "," & SQLO2 & "+" & N2Z("jje" & kii) & "-" & N2Z("dje" & kii) & AppendColName("ICEndBal")

                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    ' The difference columns are non-zero only for items with ffid = 1. Closing
                    ' difference = opening difference + SQLM3 - SQLM6.
                    SQL = SQL & vbCrLf & vbCrLf & ",decode(ffid,1," & SQLO2 & "-" & SQLO3 & ",0)" & AppendColName("ICBegDiff")
                    SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                    SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                    SQL = SQL & vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("jje" & kii) & "-" & N2Z("jje_j" & kii) & ",0)" & AppendColName("ICRecDiff")
                    SQL = SQL & vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("dje" & kii) & "-" & N2Z("dje_j" & kii) & ",0)" & AppendColName("ICSendDiff")
                    SQL = SQL & vbCrLf & vbCrLf & ",decode(ffid,1," & SQLO2 & "-" & SQLO3 & "+" & SQLM3 & "-" & SQLM6 & ",0)" & AppendColName("ICEndDiff")
                Else
                    SQL = SQL & vbCrLf & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", SQLO2 & "-" & SQLO3) & AppendColName("ICBegDiff")
                    SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                    SQL = SQL & vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                    SQL = SQL & vbCrLf & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", N2Z("jje" & kii) & "-" & N2Z("jje_j" & kii)) & AppendColName("ICRecDiff")
                    SQL = SQL & vbCrLf & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", N2Z("dje" & kii) & "-" & N2Z("dje_j" & kii)) & AppendColName("ICSendDiff")
                    SQL = SQL & vbCrLf & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", SQLO2 & "-" & SQLO3 & "+" & SQLM3 & "-" & SQLM6) & AppendColName("ICEndDiff")
                End If
                SQL = SQL & vbCrLf & vbCrLf & " FROM " & fn_TBName("kc_dm")
                SQL = SQL & vbCrLf & " WHERE ckdm='00' "
                SQL = SQL & vbCrLf & " and islb=0"

            Next
            SQL = SQL & vbCrLf & " ORDER BY 1,2"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then SQL = UCase(SQL)
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' Lists posted stock documents, one UNION ALL branch per period that joins headers kc_dj,
    ''' period lines kc_mxNN and customers dwtx. If any period's tables fail the probe, only an
    ''' empty query is sent and no period is transferred.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim SQL As String
        SQL = ""
        SQL = ""
        For iij As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If iij > CurrentRowItem.BegPeriod Then SQL = SQL & vbCrLf & vbCrLf & " union all " & vbCrLf

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' ICListID = period × 1000000 - id + 1, so period 2 with line id "15" gives
                ' 1999986. IDs from different periods stay apart as long as id stays below
                ' 1000000.
                SQL = SQL & vbCrLf & "SELECT " & iij & " * 1000000 - TO_NUMBER(b.id) + 1"
            ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                SQL = SQL & vbCrLf & "SELECT " & iij & " * 1000000 - CLng(b.id) + 1"
            Else
                SQL = SQL & vbCrLf & "SELECT " & iij & " * 1000000 - Convert(int,b.id) + 1"
            End If

            SQL = SQL & vbCrLf & AppendColName("ICListID")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' The type code uses the same '01' and '02' prefixes as TransferICBussType: pzlx
                ' '1' takes lydm and all others take ytdm.
                SQL = SQL & vbCrLf & ",decode(m.pzlx,'1','01'||m.lydm,'02'||m.ytdm)"
            Else
                SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "m.pzlx='1'", "'01'+m.lydm", "'02'+m.ytdm")
            End If
            SQL = SQL & vbCrLf & AppendColName("ICTypeCode")
            SQL = SQL & vbCrLf & ",m.ckpzh" & AppendColName("ICListNo")
            SQL = SQL & vbCrLf & ",m.pzrq" & AppendColName("ICListDate")
            SQL = SQL & vbCrLf & ",m.ckdm" & AppendColName("ICStockCode")
            SQL = SQL & vbCrLf & ",'' " & AppendColName("ICSendStockCode")
            SQL = SQL & vbCrLf & ",c.dwmc" & AppendColName("ICCustomName")
            SQL = SQL & vbCrLf & ",b.dm" & AppendColName("ICItemCode")
            SQL = SQL & vbCrLf & ",b.dj" & AppendColName("ICPrice")
            SQL = SQL & vbCrLf & ",b.sl" & AppendColName("ICQty")
            SQL = SQL & vbCrLf & ",b.je" & AppendColName("ICAmount")
            SQL = SQL & vbCrLf & ",b.dj_j" & AppendColName("ICPlanPrice")
            SQL = SQL & vbCrLf & ",b.je_j" & AppendColName("ICPlanAmount")
            SQL = SQL & vbCrLf & ",m.note" & AppendColName("ICSummary")
            SQL = SQL & vbCrLf & ",m.jzy" & AppendColName("ICMaker")
            SQL = SQL & vbCrLf & ",m.smon"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                ' FoxPro wraps the first join in parentheses and filters smon in WHERE. It has no
                ' jzbz test, while the other engines keep only jzbz = 1.
                If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(iij, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
                    SQL = SQL & vbCrLf & " FROM (" & fn_TBName("kc_dj") & " m"
                    SQL = SQL & vbCrLf & "  inner join " & fn_TBName("kc_mx" & Format(iij, "00"), "b") & " on m.pzlx = b.pzlx and m.pzh = b.pzh"
                    SQL = SQL & vbCrLf & ") left join " & fn_TBName("dwtx", "c") & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    SQL = SQL & vbCrLf & " where m.smon = '" & Format(iij, "00") & "'"
                Else
                    '无此表时直接跳出
                    Return CurrentTransfer.TranData("")
                End If
            Else
                If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(iij, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
                    SQL = SQL & vbCrLf & " FROM " & fn_TBName("kc_dj") & " m"
                    SQL = SQL & vbCrLf & " inner join " & fn_TBName("kc_mx" & Format(iij, "00"), "b")
                    SQL = SQL & vbCrLf & " on m.pzlx = b.pzlx and m.pzh = b.pzh "
                    ' The month test is repeated in both ON clauses, so headers from other months
                    ' join no lines and no customer.
                    SQL = SQL & vbCrLf & " and m.smon = '" & Format(iij, "00") & "'"
                    SQL = SQL & vbCrLf & " left join " & fn_TBName("dwtx", "c")
                    SQL = SQL & vbCrLf & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    SQL = SQL & vbCrLf & " and m.smon = '" & Format(iij, "00") & "'"
                    SQL = SQL & vbCrLf & " where m.jzbz=1 " '只记账单据
                Else
                    '无此表时直接跳出
                    Return CurrentTransfer.TranData("")
                End If
            End If
        Next
        ' Sorts by smon (column 16), then document number, type code and ID.
        SQL = SQL & vbCrLf & " Order By 16,3,2,1 "

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then SQL = UCase(SQL)
        Return CurrentTransfer.TranData(SQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim SQL As String
        SQL = ""
        ' Always sends an empty query, the same value the other inventory methods send when their
        ' table is absent.
        Return CurrentTransfer.TranData(SQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim SQL As String
        SQL = ""

        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' Produces one row per employee and wage item for months BegPeriod to EndPeriod. It needs
    ''' gz_data, gz_class and gz_kx and a successful NG_GZ; otherwise it sends an empty query.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim SQL As String
        SQL = ""
        If fn_Check(fn_TBName("gz_data", "d"), "*") And fn_Check(fn_TBName("gz_class", "c"), "*") And fn_Check(fn_TBName("gz_kx", "k"), "*") Then
            Dim ik As Double
            If NG_GZ() Then
                SQL = "select d.mon" & AppendColName("WageMonth")
                SQL = SQL & vbCrLf & ",d.numb" & AppendColName("UserCode")
                SQL = SQL & vbCrLf & ",d.name" & AppendColName("UserName")
                SQL = SQL & vbCrLf & ",c.classname" & AppendColName("UserType")
                SQL = SQL & vbCrLf & ",1" & AppendColName("HasTax")
                SQL = SQL & vbCrLf & ",k.mc" & AppendColName("ItemName")
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    SQL = SQL & vbCrLf & ",decode(k.seq"
                    ' Uses the value entries of vCase: with UBound 4 the loop runs for ik 0 and 1
                    ' and gives decode(k.seq, 3, d.item03, 7, d.item07, 0). Val reads the number
                    ' back from the last two characters of the column name.
                    For ik = 0 To UBound(vCase) / 2 - 1
                        SQL = SQL & vbCrLf & "," & Val(Microsoft.VisualBasic.Right(vCase(ik * 2 + 1), 2)) & "," & vCase(ik * 2 + 1)
                    Next
                    SQL = SQL & vbCrLf & ",0)" & AppendColName("ItemValue")
                Else
                    ' The other engines pass the whole vCase array, whose last "0" becomes the
                    ' default of the generated CASE.
                    SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), vCase) & AppendColName("ItemValue")
                End If

                SQL = SQL & vbCrLf & " from " & fn_TBName("gz_data", "d")
                SQL = SQL & vbCrLf & " ," & fn_TBName("gz_class", "c")
                SQL = SQL & vbCrLf & " ," & fn_TBName("gz_kx", "k")
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    ' d.mon is converted to a number to join gz_kx.mon, while the range filter
                    ' below compares it as two-digit text, for example '03' to '05'.
                    SQL = SQL & vbCrLf & " where TO_NUMBER(d.mon)=k.mon"
                ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                    SQL = SQL & vbCrLf & " where CLng(d.mon)=k.mon"
                Else
                    SQL = SQL & vbCrLf & " where convert(int,d.mon)=k.mon"
                End If
                SQL = SQL & vbCrLf & " and d.classdm=c.classdm"
                SQL = SQL & vbCrLf & " and k.id < 81"
                SQL = SQL & vbCrLf & " and not k.mc is null"
                SQL = SQL & vbCrLf & " and d.mon between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
                SQL = SQL & vbCrLf & " order by 1,2,3,4,5,k.seq"
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                    SQL = UCase(SQL)
                End If
            End If
        End If


        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' First reads the code segment lengths into sLen, iMaxLen and iMaxLevel, then lists the
    ''' category rows of gd_kp with parent, level and detail flag worked out from sLen.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim SQL As String
        SQL = ""
        Dim ds As New DataTable
        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            SQL = "select * "
            SQL = SQL & vbCrLf & " from " & fn_TBName("gd_jzbz", "z")
            SQL = SQL & vbCrLf & " where z.id = 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                SQL = UCase(SQL)
            End If
            CurrentRowItem.ItemConn.CommandText = SQL
            ds = CurrentRowItem.ItemConn.GetDataTable
            If IsNothing(ds) OrElse ds.Rows.Count = 0 Then
            Else
                iMaxLen = 0
                iMaxLevel = 1
                sLen = ""
                ' Reads len1..len10 from the last row returned and stops at the first zero, so
                ' lengths 2, 2, 3, 0 give sLen "223".
                For i As Integer = 1 To 10
                    If FormatValue(ds.Rows(ds.Rows.Count - 1)("len" & i), iDataFormat.iInteger) = 0 Then Exit For
                    sLen = sLen & FormatValue(ds.Rows(ds.Rows.Count - 1)("len" & i), iDataFormat.iInteger)
                    iMaxLevel = i
                    iMaxLen = iMaxLen + FormatValue(ds.Rows(ds.Rows.Count - 1)("len" & i), iDataFormat.iInteger)

                Next
            End If
        End If

        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            SQL = "select d.dm" & AppendColName("FACode")
            SQL = SQL & vbCrLf & ",d.mc" & AppendColName("FAName")
            SQL = SQL & vbCrLf & "," & GetParentCode(CurrentRowItem.ExpPara("DBType"), "d.dm", sLen, "") & AppendColName("FAParent")
            SQL = SQL & vbCrLf & "," & GetCodeLevel(CurrentRowItem.ExpPara("DBType"), "d.dm", sLen, "") & AppendColName("FALevel")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                ' A category is a detail only when no more than one islb = 1 code starts with its
                ' code. Code "01" with "0101" present counts 2 and gets 0.
                SQL = SQL & vbCrLf & ",(select iif(count(*)>1,0,1) "
            Else
                SQL = SQL & vbCrLf & ",(select case when count(*)>1 then 0 else 1 end "
            End If
            SQL = SQL & vbCrLf & " from " & fn_TBName("gd_kp")
            SQL = SQL & vbCrLf & " where islb = 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then '大概这是ORACLE类型锁遇到的语法
                SQL = SQL & vbCrLf & " and dm like d.dm||'%')"
            Else
                SQL = SQL & vbCrLf & " and dm like d.dm+'%')"
            End If
            SQL = SQL & vbCrLf & AppendColName("FAIsDetail")

            SQL = SQL & vbCrLf & " from " & fn_TBName("gd_kp", "d")
            SQL = SQL & vbCrLf & " where d.islb = 1"
            SQL = SQL & vbCrLf & " order by 1"
        Else
            SQL = ""
        End If
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            SQL = UCase(SQL)
        End If

        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' Lists cards (islb = 0) with their depreciation method from gd_zjff. FACate is the parent of
    ''' the card code by sLen, so TransferFA_Cate must run first in the same instance.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim SQL As String
        SQL = ""
        If fn_Check(fn_TBName("gd_jzbz"), "*") And fn_Check(fn_TBName("gd_zjff"), "*") Then

            SQL = "select " & GetParentCode(CurrentRowItem.ExpPara("DBType"), "c.dm", sLen, "") & AppendColName("FACate")
            SQL = SQL & vbCrLf & ",c.dm" & AppendColName("FACardNO")
            SQL = SQL & vbCrLf & ",c.bm" & AppendColName("FACode")
            SQL = SQL & vbCrLf & ",c.mc" & AppendColName("FAName")
            SQL = SQL & vbCrLf & ",c.gg" & AppendColName("FAModel")
            SQL = SQL & vbCrLf & ",c.dw" & AppendColName("FAUnit")
            SQL = SQL & vbCrLf & ",c.num" & AppendColName("FAQty")
            SQL = SQL & vbCrLf & ",c.dt2" & AppendColName("FADate")
            SQL = SQL & vbCrLf & ",z.mc" & AppendColName("FADeprMethod")
            ' The year count is converted to months by multiplying by 12.
            SQL = SQL & vbCrLf & ",c.yj_years*12" & AppendColName("FAYear")
            SQL = SQL & vbCrLf & ",c.yz" & AppendColName("FAOrgValue")
            SQL = SQL & vbCrLf & ",c.ljzj" & AppendColName("FASumDepr")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' The rate is yjcz / yz, with a zero-value guard that returns 0 when yz is 0.
                SQL = SQL & vbCrLf & ",decode(c.yz,0,0,c.yjcz/c.yz)"
            Else
                SQL = SQL & vbCrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "c.yz=0", "0", "c.yjcz/c.yz")
            End If
            SQL = SQL & vbCrLf & AppendColName("FARate")
            SQL = SQL & vbCrLf & " from " & fn_TBName("gd_kp", "c")
            SQL = SQL & vbCrLf & " ," & fn_TBName("gd_zjff", "z")
            SQL = SQL & vbCrLf & " where c.zj = z.id"
            SQL = SQL & vbCrLf & " and c.islb = 0"
            SQL = SQL & vbCrLf & " order by 1,2"
        Else
            SQL = ""
        End If
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
            SQL = UCase(SQL)
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim SQL As String
        SQL = ""

        If fn_Check(fn_TBName("gd_mx"), "*") Then

            SQL = "select MON" & AppendColName("FAPeriod")
            SQL = SQL & vbCrLf & ",DT" & AppendColName("FADate")
            SQL = SQL & vbCrLf & ",DM" & AppendColName("FACardNo")
            SQL = SQL & vbCrLf & ",ZJ_YZ" & AppendColName("FABegOrgValue")
            SQL = SQL & vbCrLf & ",ZJ_YZJL" & AppendColName("FACurRate")
            SQL = SQL & vbCrLf & ",ZJ" & AppendColName("FACurDepr")
            SQL = SQL & vbCrLf & ",''" & AppendColName("FAGroup")
            SQL = SQL & vbCrLf & ",''" & AppendColName("FAGroupNum")
            SQL = SQL & vbCrLf & " from " & fn_TBName("gd_mx")
            ' Keeps only gd_mx rows with gdyy = 11 in the period range. The voucher group and
            ' number are left empty.
            SQL = SQL & vbCrLf & " where gdyy=11"
            SQL = SQL & vbCrLf & " and MON between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            SQL = SQL & vbCrLf & " order by 1,3"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.FoxPro Then
                SQL = UCase(SQL)
            End If
        Else
            SQL = ""
        End If
        Return CurrentTransfer.TranData(SQL)
    End Function

    ''' <summary>
    ''' Probes a table by running "select &lt;field&gt; from &lt;table&gt;" and returns True when
    ''' Execute returns an empty string. An alias can be passed inside the table name, as in
    ''' "kc_mx03 b".
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        Dim SQL As String
        fn_Check = False
        SQL = " select " & sField & " from " & sTable
        CurrentRowItem.ItemConn.CommandText = SQL
        fn_Check = CurrentRowItem.ItemConn.Execute = ""
    End Function

End Class
