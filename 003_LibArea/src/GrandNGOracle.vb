' Reads general-ledger, inventory, payroll and fixed-asset data from an accounting database and
' hands each result set to CurrentTransfer.TranData as a single SQL text. InstallResults finds an
' installation through an INI file and packs "server|type" into a search parameter. AutoGet
' unpacks that parameter into CurrentMainConfig, and GetAccounts then lists account sets, each
' with its own DataProvider and the ExpPara entries DBType and mDBName. Every Transfer method
' reads CurrentRowItem, picks its SQL dialect by ExpPara DBType, and uses fn_TBName to put the
' owner in front of table names on Oracle. Some methods share state through fields: TransferWage
' needs NG_GZ to fill vCase, and TransferFA_Card uses the level widths that TransferFA_Cate stores
' in sLen.
Imports Core
Imports Core.Enums
Imports Extend
Imports Std
Imports Std.StdEnum
Imports System.IO
Imports Microsoft.Win32

Public Class GrandNGOracle
    Inherits LibFinCollect

    ''' <summary>
    ''' Holds alternating condition/value pairs for a CASE over k.seq, ending in the default "0".
    ''' NG_GZ fills it and TransferWage reads it, so NG_GZ must return True before the wage query is
    ''' built.
    ''' </summary>
    Private vCase() As String
    ''' <summary>
    ''' Set by TransferFA_Cate: the total of the fixed-asset code level widths and the deepest level
    ''' whose width is nonzero.
    ''' </summary>
    Private iMaxLen As Integer
    Private iMaxLevel As Integer
    ''' <summary>
    ''' Owner or database name of the account row that GetAccounts read most recently. fn_AcctTBName
    ''' uses it, not CurrentRowItem, as the prefix for Oracle table names.
    ''' </summary>
    Private sAcctDBName As String = ""
    ''' <summary>
    ''' Fixed-asset level widths from gd_jzbz, joined as digits: widths 2 and 3 give "23". It stays
    ''' empty until TransferFA_Cate finds a row. Both the category and the card transfers pass it to
    ''' SQLOperator.GetParentCode, and the category transfer also passes it to GetCodeLevel.
    ''' </summary>
    Private sLen As String = ""

#Region "自定事件"
    ''' <summary>
    ''' Makes Oracle the default database kind and registers table checks, each Checker pairing a
    ''' numeric code with a table name. The groups follow the tables read later: 104 with km and
    ''' z_projkm, as TransferAccount reads; 105 with most tables of TransferBalance; 110 with km, hz
    ''' and slhz, as TransferBalanceFull reads; 108 with the four sources that TransferProject
    ''' unions.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle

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

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dwtx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_bmry"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_gr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_items"))
    End Sub

    ''' <summary>
    ''' Unpacks the "name|type" parameter that InstallResults builds. Element 1 becomes
    ''' DataBaseType. Element 0 becomes the database to open, but only for AnyWhere. Returns False
    ''' only when the parameter is empty and True otherwise.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean

        Dim bRes As Boolean = False
        If CurrentSearchResult.Parameter = "" Then Return bRes

        Dim sInstallParameter = Split(CurrentSearchResult.Parameter, "|")
        CurrentMainConfig.DataBaseType = sInstallParameter(1)

        If sInstallParameter(1) = DataProvider.DbCate.AnyWhere Then
            CurrentMainConfig.ConnectParamter.DataBase = sInstallParameter(0)
        End If
        Return True
    End Function

    '定义安装路径
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)

        ' Builds at most one search result. The uninstall path from Common.GetUninstallPath is cut
        ' back to its parent folder, and HSDW\NG.INI in that folder names the database vendor and
        ' the server. The result carries a display label and "server|DbCate" for AutoGet to split.
        Dim srhRes As List(Of Std.SearchParameter) = Nothing

        Dim results As New List(Of Std.SearchParameter)

        Dim sVendor, sSQLServer, sServerName As String
        Dim al As New ArrayList

        sSQLServer = ""

        Dim sNG_Dir As String = Common.GetUninstallPath("NGPower_ENV", "-f")

        ' Dropping a trailing backslash makes the next step remove the last folder name rather
        ' than an empty segment.
        If Right(sNG_Dir, 1) = "\" Then
            sNG_Dir = Left(sNG_Dir, Len(sNG_Dir) - 1)
        End If

        ' A path with no backslash gives an empty folder, so the INI test below fails and no
        ' result is added. Otherwise everything from the last backslash on is cut. Example:
        ' "C:\A\B" reversed is "B\A\:C", the backslash sits at position 2, and Left(..., 6 - 2)
        ' gives "C:\A".
        If InStr(1, sNG_Dir, "\") = 0 Then
            sNG_Dir = ""
        Else
            sNG_Dir = Left(sNG_Dir, Len(sNG_Dir) - InStr(1, StrReverse(sNG_Dir), "\"))
        End If

        If File.Exists(sNG_Dir & "\HSDW\NG.INI") Then

            Dim sSQLData_Temp As String = ""
            sVendor = UCase(FileOperator.ReadProFile(sNG_Dir & "\HSDW\NG.INI", "Database", "VENDOR"))
            sServerName = FileOperator.ReadProFile(sNG_Dir & "\HSDW\NG.INI", "Database", "Servername")

            ' The vendor text is uppercased and matched as a substring with binary comparison,
            ' first MSSQL, then ORACLE, then SYC; the first match wins. If none matches, a
            ' DatabaseName value under the user's ODBC key for PUBDATA selects AnyWhere. In that
            ' case the literal "PUBDATA" replaces the INI server name.
            If InStr(1, sVendor, "MSSQL", vbBinaryCompare) > 0 Then

                sSQLData_Temp = sServerName & "|" & DataProvider.DbCate.SQL
                sSQLServer = "SQL Server"

            ElseIf InStr(1, sVendor, "ORACLE", vbBinaryCompare) > 0 Then

                sSQLData_Temp = sServerName & "|" & DataProvider.DbCate.Oracle
                sSQLServer = "Oracle"

            ElseIf InStr(1, sVendor, "SYC", vbBinaryCompare) > 0 Then

                sSQLData_Temp = sServerName & "|" & DataProvider.DbCate.Sybase
                sSQLServer = "Sybase"

            ElseIf RegistryHelper.GetValue(Registry.CurrentUser, "Software\ODBC\ODBC.INI\PUBDATA", "DatabaseName") <> "" Then

                sSQLData_Temp = "PUBDATA" & "|" & DataProvider.DbCate.AnyWhere
                sSQLServer = "AnyWhere"

            End If

            ' An empty sSQLServer means no vendor and no ODBC entry matched, so the list comes
            ' back empty.
            If sSQLServer <> "" Then

                sSQLServer = "新中大 NG/SE@(" & sSQLServer & ")"
                results.Add(New Std.SearchParameter(sSQLServer, sSQLData_Temp))

            End If
        End If

        srhRes = results
        Return srhRes

    End Function

#End Region

#Region "自定获取账户信息方法"

    ''' <summary>
    ''' Loads the account table from one of three sources and turns each row into a FinRowItem.
    ''' AnyWhere and FlowGrid read a file or folder. Other kinds use OnLoadAcct when AccountLoadCate
    ''' is First and OnLoadAcctMore otherwise. Returns Nothing when the loaded table is empty or
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)

        Dim res As List(Of Std.FinRowItem) = Nothing

        Dim lst As New List(Of Std.FinRowItem)

        Dim dt As DataTable = Nothing

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.AnyWhere Or
            CurrentMainConfig.DataBaseType = DataProvider.DbCate.FlowGrid Then

            ' The first element of the "name|type" parameter is the path. An empty value makes
            ' OnLoadDataFile fall back to ConnectParamter.DataBase.
            dt = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
        Else

            If AccountLoadCate = LoadCate.First Then

                dt = OnLoadAcct()
            Else

                dt = OnLoadAcctMore()
            End If
        End If

        If Common.CheckEmpty(dt) Then Return Nothing

        For i As Integer = 0 To dt.Rows.Count - 1

            Dim ri As New FinRowItem

            ' Each row gets its own provider, built from its DBType, Database, server, user and
            ' password columns, so every account set is queried through its own connection.
            Dim db As DataProvider = ConnectService.Instance.CreateProvider(
                dt.Rows(i)("DBType"),
                 dt.Rows(i)("Database"),
                 dt.Rows(i)("ServerName"),
                 dt.Rows(i)("UID"),
                 dt.Rows(i)("PWD"))

            ri.Code = dt.Rows(i)("ZtBh")
            ri.Name = dt.Rows(i)("ZtName")
            ri.CompanyName = dt.Rows(i)("DispName")

            ' ExpPara DBType and mDBName drive every later query. The Transfer methods choose
            ' their dialect by DBType, and fn_TBName puts mDBName in front of Oracle table names.
            ri.ExpPara.Add("DBType", dt.Rows(i)("DBType"))
            ri.ExpPara.Add("mDBName", dt.Rows(i)("Database"))

            ri.ItemConn = db

            lst.Add(ri)
            ' sAcctDBName must be set before OnGetKingDeeOption runs, because fn_AcctTBName inside
            ' it builds Oracle table names from this field. The ByRef arguments write the start
            ' and current year, the periods and the year-end flag straight into the item.
            sAcctDBName = Common.FormatValue(dt.Rows(i)("Database"))

            OnGetKingDeeOption(db, ri.AcctInfo_UseYear, ri.AcctInfo_UseMonth, ri.AcctInfo_CurrentYear, ri.AcctInfo_CurrentMonth, ri.YearEnd)

        Next

        Return lst

    End Function

    '账方式

    Private Sub OnGetKingDeeOption(db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, ByRef FYearEnd As Integer)

        ' Derives the start year, start period, current period and year-end flag from the dates in
        ' z_jzbz columns yj01 to yj12. All outputs are set to zero first, so an empty result
        ' leaves them 0. Each query is a UNION of twelve SELECTs, so duplicates collapse and
        ' "order by 1" sorts the values in ascending order.
        Dim dt As New DataTable
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        FYearEnd = 0

        Dim sSQL As String = ""

        For i As Integer = 1 To 12

            If i = 1 Then
                sSQL = "select distinct "
            Else
                sSQL &= vbCrLf & " UNION "
                sSQL &= vbCrLf & " select distinct "
            End If
            ' Date style 102 gives yyyy.mm.dd, so characters 1 to 4 are the year: 2019.03.31 gives
            ' "2019". The first row holds the smallest year, which becomes both the start year and
            ' the current year.
            sSQL &= vbCrLf & SQLOperator.GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(i, "00") & ",102)", 1, 4)
            sSQL &= vbCrLf & " from " & fn_AcctTBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"

        Next

        sSQL &= vbCrLf & " order by 1"
        db.CommandText = sSQL

        dt = db.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Sub

        FStartYear = Common.FormatValue(dt.Rows(0)(0), iDataFormat.Int)
        FCurrYear = Common.FormatValue(dt.Rows(0)(0), iDataFormat.Int)
        sSQL = ""

        For i As Integer = 1 To 12

            If i = 1 Then
                sSQL = "select distinct "
            Else
                sSQL &= vbCrLf & " UNION "
                sSQL &= vbCrLf & " select distinct "
            End If
            ' Characters 6 and 7 of the same yyyy.mm.dd text are the month: 2019.03.31 gives "03".
            ' Across all twelve columns, the smallest month becomes the start period.
            sSQL &= vbCrLf & SQLOperator.GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(i, "00") & ",102)", 6, 2)
            sSQL &= vbCrLf & " from " & fn_AcctTBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"

        Next

        sSQL &= vbCrLf & " order by 1"
        dt = New DataTable
        db.CommandText = sSQL
        dt = db.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Sub

        '数据库所在期间
        FStartPeriod = Common.FormatValue(dt.Rows(0)(0), iDataFormat.Int)
        '帐龄期间
        If Common.FormatValue(dt.Rows(dt.Rows.Count - 1)(0), iDataFormat.Int) = 12 Then
            '年结
            FYearEnd = 1
            ' A largest closed month of 12 sets the year-end flag, and the current period wraps to
            ' 1.
            FCurrPeriod = 1
        Else
            ' Otherwise the current period is the last row's month plus one. Example: months
            ' 01,02,03 give a last row of 3, so the period is 4.
            FCurrPeriod = Common.FormatValue(dt.Rows(dt.Rows.Count - 1)(0), iDataFormat.Int) + 1
        End If

    End Sub

    ''' <summary>
    ''' Builds a one-row account table for file-based kinds, with the same columns as OnLoadAcct, so
    ''' GetAccounts can read either. For AnyWhere a row is always added: if the file exists, its
    ''' name without extension is the account name; otherwise the raw path is. FlowGrid needs KM.DBF
    ''' in the folder and returns Nothing without it. Any other kind gets the table back with no
    ''' rows.
    ''' </summary>
    Private Function OnLoadDataFile(sFile As String) As DataTable

        Dim dt As New DataTable
        Dim dtReturn As DataTable = Nothing
        Dim dtNewData As New DataTable

        Dim dr As DataRow

        dtNewData.TableName = "AcctData"
        dtNewData.Columns.Add("ZtBh")
        dtNewData.Columns.Add("ZtName")
        dtNewData.Columns.Add("Database")
        dtNewData.Columns.Add("ServerName")
        dtNewData.Columns.Add("DBType")
        dtNewData.Columns("DBType").DataType = GetType(DbType)
        dtNewData.Columns.Add("UID")
        dtNewData.Columns.Add("PWD")
        dtNewData.Columns.Add("DispName")

        If sFile = "" Then
            sFile = CurrentMainConfig.ConnectParamter.DataBase
        End If

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.AnyWhere Then

            dr = dtNewData.NewRow()

            dr("ZtBh") = "0001"

            If File.Exists(sFile) Then

                dr("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                dr("ServerName") = sFile
                dr("Database") = sFile
                dr("DBType") = CurrentMainConfig.DataBaseType
                dr("UID") = CurrentMainConfig.ConnectParamter.User
                dr("PWD") = CurrentMainConfig.ConnectParamter.Password
                dr("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
                dtNewData.Rows.Add(dr)

            Else

                dr("ZtName") = sFile
                dr("ServerName") = sFile
                dr("Database") = sFile
                dr("DBType") = CurrentMainConfig.DataBaseType
                dr("UID") = CurrentMainConfig.ConnectParamter.User
                dr("PWD") = CurrentMainConfig.ConnectParamter.Password
                dr("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
                dtNewData.Rows.Add(dr)
            End If

        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.FlowGrid Then

            '自由表
            If Not File.Exists(sFile & "\KM.DBF") Then

                Return dtReturn

            End If

            dr = dtNewData.NewRow()

            dr("ZtBh") = "0001"
            dr("ZtName") = FileOperator.GetFileNameWOExt(sFile)
            dr("ServerName") = FileOperator.GetFileNameWOExt(sFile)
            dr("Database") = sFile
            dr("DBType") = CurrentMainConfig.DataBaseType
            dr("UID") = CurrentMainConfig.ConnectParamter.User
            dr("PWD") = CurrentMainConfig.ConnectParamter.Password
            dr("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
            dtNewData.Rows.Add(dr)
        End If

        Return dtNewData
    End Function

    ''' <summary>
    ''' Finds account databases by scanning the server instead of a catalog table. On SQL Server or
    ''' Sybase it lists databases in master whose names start with USER, then keeps those holding a
    ''' user table Z_PZ01. On Oracle it asks SYS.ALL_TABLES for owners named USER% that own Z_PZ01.
    ''' dtAt refers to the same table as dt, so the rows added to dt are what is returned.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable

        Dim sSQL As String = ""

        Dim al As New ArrayList
        Dim dt As New DataTable
        Dim sText As String
        Dim dtAt As DataTable
        Dim drAt As DataRow
        Dim dtBase As DataTable = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(DbType)
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")
        dt.Columns.Add("DispName")

        sText = ""
        dtAt = dt

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQL Or
            CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase Then

            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

            sSQL = " Select name "
            sSQL &= " from sysdatabases "
            sSQL &= " Where upper(name)  like 'USER%'"
            sSQL &= " Order by name "

            CurrentMainConfig.MainConn.CommandText = sSQL
            dtBase = CurrentMainConfig.MainConn.GetDataTable()

            sSQL = ""

            ' Adds one UNION ALL branch per candidate database. A branch yields the database name
            ' only when that database's sysobjects lists Z_PZ01 with type U. Example: USER012019
            ' and USER022019 give two branches, and a database without Z_PZ01 contributes no row.
            For i As Integer = 0 To dtBase.Rows.Count - 1

                If sSQL <> "" Then
                    sSQL &= vbCrLf & " union all "
                End If

                sSQL &= " select '" & Common.FormatValue(dtBase.Rows(i)(0)) & "' n1"

                sSQL &= " from [" & Common.FormatValue(dtBase.Rows(i)(0)) & "].dbo.sysobjects "
                sSQL &= " where upper(name) ='Z_PZ01' and type ='U'"

            Next

            If sSQL <> "" Then sSQL &= " order by 1"

            ' No candidate database means no query text, so the empty table is returned before any
            ' SQL runs.
            If sSQL = "" Then

                Return dtAt

            End If


        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then

            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            sSQL = " select distinct OWNER "
            sSQL &= " from SYS.ALL_TABLES"
            sSQL &= " where upper(TABLE_NAME) ='Z_PZ01'"
            sSQL &= " and OWNER like 'USER%'"
            sSQL &= " order by OWNER "

        End If

        CurrentMainConfig.MainConn.CommandText = sSQL
        Dim dtDB As DataTable = CurrentMainConfig.MainConn.GetDataTable()

        If Common.CheckEmpty(dtDB) Then Return dtAt

        For i As Integer = 0 To dtDB.Rows.Count - 1

            drAt = dt.NewRow
            ' ZtBh takes characters 5 and 6 of the name, the part after USER: "USER012019" gives
            ' "01". OnLoadAcct builds names of this kind from USER, the unit code and the year.
            drAt("ZtBh") = Mid(Common.FormatValue(dtDB.Rows(i)(0)), 5, 2)
            drAt("ZtName") = dtDB.Rows(i)(0)
            drAt("ServerName") = CurrentMainConfig.ConnectParamter.Server
            drAt("Database") = dtDB.Rows(i)(0)
            drAt("DBType") = CurrentMainConfig.DataBaseType
            drAt("UID") = CurrentMainConfig.ConnectParamter.User
            drAt("PWD") = CurrentMainConfig.ConnectParamter.Password
            drAt("DispName") = dtDB.Rows(i)(0)
            dt.Rows.Add(drAt)

        Next

        Return dtAt

    End Function

    ''' <summary>
    ''' Reads units and their years from the PUBDATA catalog and makes one account row per unit-year
    ''' pair. MainConn is opened per kind: AnyWhere uses the server text up to the first comma as
    ''' its database, FlowGrid uses the server text, and Oracle and the other kinds use PUBDATA. An
    ''' empty server returns Nothing for every kind except Oracle. An empty query result also
    ''' returns Nothing.
    ''' </summary>
    Function OnLoadAcct() As DataTable

        Dim sText As String
        Dim sSQL As String

        Dim dt As DataTable = Nothing
        Dim dtAt As DataTable = Nothing
        Dim dtBase As DataTable = Nothing

        ' (1)先根据用户输入的启动ID信息，得到所有的核算帐号
        dtAt = dt

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.AnyWhere Then

            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function

            sText = CurrentMainConfig.ConnectParamter.Server
            ' Example: server text "acct,host" gives database "acct". Without a comma, the whole
            ' text is used.
            If InStr(1, sText, ",") = 0 Then
            Else
                sText = Left(sText, InStr(1, sText, ",") - 1)
            End If

            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sText, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.FlowGrid Then

            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function

            sText = CurrentMainConfig.ConnectParamter.Server
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sText, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then

            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

        Else

            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function

            sText = "PUBDATA"
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

        End If

        ' Column 1 is the unit code, column 2 is "code|name(year)", column 3 is the name, column 4
        ' is the year, and column 5 is "USER" + code + year. For unit 01 named Head with year
        ' 2019, columns 2 and 5 are "01|Head(2019)" and "USER012019". Oracle joins strings with
        ' ||, the other kinds with +.
        sSQL = "SELECT u.dwdm"
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            sSQL &= ",u.dwdm || '|' || u.dwmc || '(' || y.year || ')'"
        Else
            sSQL &= ",u.dwdm + '|' + u.dwmc + '(' + y.year + ')'"
        End If
        sSQL &= ",u.dwmc"
        sSQL &= ",y.year"
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            ' On Oracle, PUBDATA is written in as the owner directly; fn_TBName would instead put
            ' the current row item's mDBName in front.
            sSQL &= ",'USER'||u.dwdm||y.year"
            sSQL &= " FROM PUBDATA.unit u"
            sSQL &= ",PUBDATA.year y"
        Else
            sSQL &= ",'USER'+u.dwdm+y.year"
            sSQL &= " FROM " & fn_TBName("unit", "u")
            sSQL &= "," & fn_TBName("year", "y")
        End If
        sSQL &= " where u.dwdm=y.dwdm"
        sSQL &= " ORDER BY u.dwdm,y.dwdm,y.year"

        CurrentMainConfig.MainConn.CommandText = sSQL
        dt = CurrentMainConfig.MainConn.GetDataTable()

        ' (2) 第二步

        Dim sNewDB As String
        Dim dtNewData As New DataTable
        dtNewData.TableName = "AcctData"
        dtNewData.Columns.Add("ZtBh")
        dtNewData.Columns.Add("ZtName")
        dtNewData.Columns.Add("Database")
        dtNewData.Columns.Add("ServerName")
        dtNewData.Columns.Add("DBType")
        dtNewData.Columns("DBType").DataType = GetType(DbType)
        dtNewData.Columns.Add("UID")
        dtNewData.Columns.Add("PWD")
        dtNewData.Columns.Add("DispName")
        Dim dr As DataRow

        If Common.CheckEmpty(dt) Then Exit Function

        For i As Integer = 0 To dt.Rows.Count - 1

            ' Rows with a blank unit code are skipped. ZtBh is the unit code alone, so a unit with
            ' three years gives three rows with the same code but different Database names.
            If Common.FormatValue(dt.Rows(i)(0)) <> "" Then

                dr = dtNewData.NewRow()
                dr("ZtBh") = Common.FormatValue(dt.Rows(i)(0))
                dr("ZtName") = Common.FormatValue(dt.Rows(i)(1))
                dr("ServerName") = CurrentMainConfig.ConnectParamter.Server
                ' Database takes the USER + code + year column, which becomes the database or
                ' owner that each account's provider opens.
                dr("Database") = Common.FormatValue(dt.Rows(i)(4))
                dr("DBType") = CurrentMainConfig.DataBaseType
                dr("UID") = CurrentMainConfig.ConnectParamter.User
                dr("PWD") = CurrentMainConfig.ConnectParamter.Password
                dr("DispName") = Common.FormatValue(dt.Rows(i)(2))
                dtNewData.Rows.Add(dr)

            End If

        Next

        dtAt = dtNewData

        Return dtAt

    End Function

    ''' <summary>
    ''' Qualifies a table name for the current row item. On Oracle it adds the ExpPara mDBName owner
    ''' in front; on other kinds the bare name is resolved in the database the item's provider
    ''' opened. An alias follows after a space. Example: fn_TBName("km", "k") gives "USER012019.km
    ''' k" on Oracle when mDBName is USER012019, and "km k" otherwise.
    ''' </summary>
    Private Function fn_TBName(sTableName As String, Optional sAliasName As String = "") As String

        Dim sText As String

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then

            sText = CurrentRowItem.ExpPara.Item("mDBName") & "." & sTableName

        Else

            sText = sTableName
        End If

        If sAliasName <> "" Then

            sText = sText & " " & sAliasName
        End If

        Return sText

    End Function

    ''' <summary>
    ''' Adds the Oracle owner in front the same way fn_TBName does, but takes it from sAcctDBName.
    ''' This lets it name tables for the row GetAccounts is reading. It takes no alias.
    ''' </summary>
    Private Function fn_AcctTBName(sTableName As String) As String

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            Return sAcctDBName & "." & sTableName
        End If

        Return sTableName

    End Function
#End Region

#Region "自定获取账套信息方法"

    Protected Overrides Function GetCompanyName() As String

        ' Always gives an empty company name.
        Return ""
    End Function

#End Region

#Region "自定获取年度、期间方法"

    ''' <summary>
    ''' Returns every year from the earliest to the latest one found, with gaps filled in. It first
    ''' takes the distinct years of voucher dates across z_pz01 to z_pz12. If that gives nothing, it
    ''' falls back to the years in the z_jzbz yj columns, as OnGetKingDeeOption does. Example: years
    ''' 2017 and 2019 give 2017, 2018, 2019. Returns Nothing when both sources are empty.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)

        Dim lst As List(Of Integer) = Nothing

        Dim lstYears As New List(Of Integer)

        Dim year As Integer
        Dim FCur As Integer
        Dim FMin As Integer

        Dim sSQL As String = ""

        For i As Integer = 1 To 12
            If i > 1 Then
                sSQL &= vbCrLf & " union "
            End If
            sSQL &= vbCrLf & " select distinct year(pzrq) from " & fn_TBName("z_pz" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = sSQL

        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable()

        If Common.CheckEmpty(dt) Then

            sSQL = ""

            For i As Integer = 1 To 12

                If i = 1 Then
                    sSQL = "select distinct "
                Else
                    sSQL &= vbCrLf & " UNION "
                    sSQL &= vbCrLf & " select distinct "
                End If
                sSQL &= vbCrLf & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), "convert(varchar(10),yj" & Format(i, "00") & ",102)", 1, 4)
                sSQL &= vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"

            Next

            sSQL &= vbCrLf & " order by 1"
            CurrentRowItem.ItemConn.CommandText = sSQL

            dt = CurrentRowItem.ItemConn.GetDataTable()


            If Not Common.CheckEmpty(dt) Then

                FMin = Common.FormatValue(dt.Rows(0)(0), iDataFormat.Int)
                FCur = Common.FormatValue(dt.Rows(dt.Rows.Count - 1)(0), iDataFormat.Int)

            Else

                Return lst

            End If

        Else

            FMin = Common.FormatValue(dt.Rows(0)(0), iDataFormat.Int)
            FCur = Common.FormatValue(dt.Rows(dt.Rows.Count - 1)(0), iDataFormat.Int)

        End If

        If FMin <= FCur Then

            For year = FMin To FCur
                lstYears.Add(year)
            Next

        End If

        lst = lstYears

        Return lst
    End Function

    ''' <summary>
    ''' Lists each distinct month found in z_jzbz yj01 to yj12, in ascending order, taken from
    ''' characters 6 and 7 of the yyyy.mm.dd text. Unlike GetYears it does not fill gaps: months 1,
    ''' 2 and 5 give exactly those three. Returns Nothing when no column holds a date.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)

        Dim lst As List(Of Integer) = Nothing

        Dim lstPeriods As New List(Of Integer)

        Dim sSQL As String = ""
        Dim dt As New DataTable

        For i As Integer = 1 To 12

            If i = 1 Then
                sSQL = "select distinct "
            Else
                sSQL &= vbCrLf & " UNION "
                sSQL &= vbCrLf & " select distinct "
            End If
            sSQL &= vbCrLf & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), "convert(varchar(10),yj" & Format(i, "00") & ",102)", 6, 2)
            sSQL &= vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"

        Next
        sSQL &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL

        dt = CurrentRowItem.ItemConn.GetDataTable()

        If Common.CheckEmpty(dt) Then

            Return Nothing

        End If

        For i As Integer = 0 To dt.Rows.Count - 1

            lstPeriods.Add(Common.FormatValue(dt.Rows(i)(0), iDataFormat.Int))

        Next

        lst = lstPeriods

        Return lst
    End Function

#End Region

#Region "自动转账核心部份"
    Protected Overrides Function TransferDefine() As Boolean

        ' Sends the SQL from GetDefineData to the transfer unchanged; TransferPeriod does the same
        ' with GetPeriodSQL.
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean

        Dim bRes As Boolean = False
        bRes = CurrentTransfer.TranData(GetPeriodSQL())
        Return bRes
    End Function

    '项目
    Protected Overrides Function TransferProject() As Boolean

        ' Unions the four kinds of auxiliary items into one list, tagged by type code. C comes
        ' from dwtx, with a code made of dqh followed by dwdm; D comes from z_bmry, E from z_gr
        ' and P from z_items. Column names come from the first SELECT, so the later branches only
        ' need matching positions. Every item is level 1, a detail item and without a parent. The
        ' list is ordered by type, then code.
        Dim sSQL As String = ""

        sSQL = ""
        sSQL &= vbCrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
            sSQL &= vbCrLf & ",dqh || dwdm" & AppendColName("ProjCode")
        Else
            sSQL &= vbCrLf & ",dqh + dwdm" & AppendColName("ProjCode")
        End If

        sSQL &= vbCrLf & ",dwmc" & AppendColName("ProjName")
        sSQL &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjLevel")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjIsDetail")

        sSQL &= vbCrLf & " from " & fn_TBName("dwtx")
        sSQL &= vbCrLf & " union all"

        sSQL &= vbCrLf & " SELECT 'D'"
        sSQL &= vbCrLf & ",dm"
        sSQL &= vbCrLf & ",xm"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from " & fn_TBName("z_bmry")

        sSQL &= vbCrLf & " union all"

        sSQL &= vbCrLf & " SELECT 'E'"
        sSQL &= vbCrLf & ",dm"
        sSQL &= vbCrLf & ",xm"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from " & fn_TBName("z_gr")

        sSQL &= vbCrLf & " union all"

        sSQL &= vbCrLf & " SELECT 'P'"
        sSQL &= vbCrLf & ",dm"
        sSQL &= vbCrLf & ",mc"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from " & fn_TBName("z_items")

        sSQL &= vbCrLf & " order  by 1,2"

        ' For FlowGrid the whole text is uppercased, quoted literals included. The type codes are
        ' already uppercase, so they do not change.
        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            sSQL = UCase(sSQL)
        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

    '项目类别
    Protected Overrides Function TransferProjectType() As Boolean

        Dim sSQL As String = ""

        sSQL = ""

        ' Emits one row per auxiliary type, with English names for AnyWhere and Chinese names for
        ' every other kind. DISTINCT over a constant gives one row when its table has rows and
        ' none when the table is empty, so a type with no items is left out. The codes C, D, E and
        ' P match those used by TransferProject and TransferAccount.
        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.AnyWhere Then

            sSQL &= vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
            sSQL &= vbCrLf & " ,'Customer'" & AppendColName("ProjTypeName")
            sSQL &= vbCrLf & " from " & fn_TBName("dwtx")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct 'D','Department'"
            sSQL &= vbCrLf & " from " & fn_TBName("z_bmry")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct 'E','Employee'"
            sSQL &= vbCrLf & " from " & fn_TBName("z_gr")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct 'P','Project'"
            sSQL &= vbCrLf & " from " & fn_TBName("z_items")

        Else

            sSQL &= vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
            sSQL &= vbCrLf & " ,'往来核算'" & AppendColName("ProjTypeName")
            sSQL &= vbCrLf & " from " & fn_TBName("dwtx")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct 'D','部门核算'"
            sSQL &= vbCrLf & " from " & fn_TBName("z_bmry")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct 'E','人员核算'"
            sSQL &= vbCrLf & " from " & fn_TBName("z_gr")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct 'P','项目核算'"
            sSQL &= vbCrLf & " from " & fn_TBName("z_items")

        End If

        sSQL &= vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(sSQL)

    End Function

    '科目
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""
        ' Builds the chart of accounts from km, left-joined to z_projkm and grouped back to one
        ' row per account. AcctCate is the first character of the code, and AcctDC comes from
        ' NG_DC. AcctProjCount adds one for each auxiliary kind the account carries. Type-code
        ' columns 1 to 4 hold C for kmxz 3 or 5, E for kmxz 6, D for a nonzero bm, and P for a
        ' z_projkm link.
        sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")
        sSQL &= vbCrLf & ",k.kmmc" & AppendColName("AcctName")
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), "k.kmdm", 1, 1) & AppendColName("AcctCate")
        sSQL &= vbCrLf & "," & NG_DC("k") & AppendColName("AcctDC")

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

            ' Oracle count example: kmxz '3' with bm 1 and a z_projkm row gives 1 + 1 + 1 = 3.
            ' Here kmxz '6' also scores in the first decode, while its code goes to column 2. A bm
            ' that is null or zero scores 0.
            sSQL &= vbCrLf & ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
            sSQL &= vbCrLf & "+decode(k.bm,null,0,0,0,1)"
            sSQL &= vbCrLf & "+decode(max(p.dm),null,0,1)" & AppendColName("AcctProjCount")

            sSQL &= vbCrLf & ",decode(k.kmxz,'3','C','5','C','')" & AppendColName("AcctProjTypeCode1")
            sSQL &= vbCrLf & ",decode(k.kmxz,'6','E','')" & AppendColName("AcctProjTypeCode2")
            sSQL &= vbCrLf & ",decode(k.bm,null,'',0,'','D')" & AppendColName("AcctProjTypeCode3")
            sSQL &= vbCrLf & ",decode(max(p.dm),null,'','P')" & AppendColName("AcctProjTypeCode4")

        Else
            ' On kinds other than Oracle, the first flag also counts an account that has z_proj
            ' rows even when kmxz is neither 3 nor 5. kmxz 6 scores in its own CASE.
            sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "1", "0"})
            sSQL &= vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"k.kmxz='6'", "1", "0"})
            sSQL &= vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"k.bm<>0", "1", "0"})

            ' FlowGrid uses iif over a count for the z_projkm flag; the other kinds use a CASE
            ' that tests whether max(p.dm) is null.
            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL &= vbCrLf & "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm", "p")
                sSQL &= vbCrLf & " where p.kmdm=k.kmdm)" & AppendColName("AcctProjCount")

            Else

                sSQL &= vbCrLf & " +(case when (select max(p.dm) from " & fn_TBName("z_projkm", "p")
                sSQL &= " where p.kmdm=k.kmdm) is null then 0 else 1 end)" & AppendColName("AcctProjCount")
            End If

            sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "'C'"}) & AppendColName("AcctProjTypeCode1")
            sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"k.kmxz='6'", "'E'"}) & AppendColName("AcctProjTypeCode2")
            sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"k.bm<>0", "'D'"}) & AppendColName("AcctProjTypeCode3")
            sSQL &= vbCrLf & ",(select distinct 'P' from " & fn_TBName("z_projkm", "p") & " where k.kmdm=p.kmdm)" & AppendColName("AcctProjTypeCode4")
        End If

        sSQL &= vbCrLf & " From " & fn_TBName("km", "k")
        sSQL &= vbCrLf & " left join "
        sSQL &= vbCrLf & fn_TBName("z_projkm", "p")
        sSQL &= vbCrLf & " on k.kmdm=p.kmdm "
        ' The z_projkm join can give several rows per account; grouping by every selected km
        ' column folds them back into one, which is why the Oracle P flag uses max(p.dm).
        sSQL &= vbCrLf & " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"
        sSQL &= vbCrLf & " Order by k.kmdm"

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            sSQL = UCase(sSQL)
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns SQL for an account's balance sign, which callers multiply balances by. yefx '1'
    ''' gives 1 and yefx '2' gives -1. Otherwise the first character of the code decides: '1' or '4'
    ''' gives 1 and anything else gives -1. Example: yefx null with kmdm 2202 gives -1, and kmdm
    ''' 1001 gives 1. A given alias is joined to the columns with a dot.
    ''' </summary>
    Private Function NG_DC(Optional sAlias As String = "") As String
        If sAlias <> "" Then
            sAlias = sAlias & "."
        End If

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

            Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else

            Return SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {sAlias & "yefx='1'", "1", sAlias & "yefx='2'", "-1", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), sAlias & "kmdm", 1, 1) & "= '1'", "1", SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), sAlias & "kmdm", 1, 1) & "= '4'", "1", "-1"})})

        End If
    End Function

    Private Function NG_PZTypeID() As Integer

        ' Reads the voucher-type scheme marked selected = 1 in pzlx. Any exception, including one
        ' from converting the returned value, makes the result 1. TransferVoucher treats 5 apart
        ' from the four schemes that NG_PZType maps.
        Try

            Dim dt As New DataTable
            Dim rs As Object
            Dim sSQL As String

            rs = CreateObject("ADODB.Recordset", "")
            rs.CursorLocation = 3

            sSQL = "Select type "
            sSQL &= " From " & fn_TBName("pzlx")
            sSQL &= " Where selected = 1"
            CurrentRowItem.ItemConn.CommandText = sSQL

            Return CurrentRowItem.ItemConn.GetValue()

        Catch

            NG_PZTypeID = 1

        End Try

    End Function

    ''' <summary>
    ''' Builds vCase from the distinct seq values of gz_kx items whose id is under 81 and whose mc
    ''' is not blank. Returns True only once the array is filled; an empty result, or any error
    ''' through the On Error jump, leaves it False. Example: seq 3 and 7 give vCase = {"k.seq=3",
    ''' "d.item03", "k.seq=7", "d.item07", "0"}.
    ''' </summary>
    Private Function NG_GZ() As Boolean

        On Error GoTo Nothing_GW

        Dim dt As DataTable
        Dim i, j As Integer
        NG_GZ = False

        Dim sSQL As String

        sSQL = "select distinct seq "
        sSQL &= " from " & fn_TBName("gz_kx")
        sSQL &= " where id < 81"
        sSQL &= " and not mc is null"
        sSQL &= " and mc <> ''"
        sSQL &= " order by seq"

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            sSQL = UCase(sSQL)
        End If

        CurrentRowItem.ItemConn.CommandText = sSQL
        dt = CurrentRowItem.ItemConn.GetDataTable()

        If Common.CheckEmpty(dt) Then

            Exit Function

        End If

        ReDim vCase(0)

        j = 0

        For i = 0 To dt.Rows.Count - 1

            j = j + 1
            ' ReDim Preserve grows the array by two for each seq. Slot 2j-2 holds the condition
            ' and slot 2j-1 holds the salary column with a two-digit suffix. Slot 2j is left for
            ' the next pair or for the default.
            ReDim Preserve vCase(j * 2)
            vCase((j - 1) * 2) = "k.seq=" & Common.FormatValue(dt.Rows(i)(0), iDataFormat.Int)

            vCase((j * 2) - 1) = "d.item" & Format(dt.Rows(i)(0), "00")

        Next
        ' The last slot is the CASE default, so a seq with no listed item yields 0.
        vCase(j * 2) = "0"

        NG_GZ = True

Nothing_GW:
        Exit Function

    End Function

    '凭证 类型
    Private Function NG_PZType(iPZTypeID As Long) As String

        ' Returns an SQL expression that labels a voucher group from pzlx under the chosen scheme.
        ' AnyWhere and FlowGrid get short letter codes, while Oracle and the other kinds get
        ' Chinese labels. Within each scheme the same pzlx values map the same way, and any
        ' unlisted value falls to the transfer label: under shoufu, pzlx '2' gives FK or 付款. An ID
        ' that matches no case returns an empty string.
        Dim sReturn As String = ""

        '1 一类型 2 收付类型 3 收付银类型 4 现银类型

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.AnyWhere Then

            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    '记账
                    sReturn = " 'JZ' "
                Case eNGPzType.shoufu

                    sReturn = " case "
                    sReturn &= " when p.pzlx='1' then 'SK'"
                    sReturn &= " when p.pzlx='2' then 'FK'"
                    sReturn &= " else 'ZZ'"
                    sReturn &= " end "
                Case eNGPzType.xianshou

                    sReturn = " case "
                    sReturn &= " when p.pzlx='1' then 'XS' "
                    sReturn &= " when p.pzlx='2' then 'XF' "
                    sReturn &= " when p.pzlx='3' then 'YS' "
                    sReturn &= " when p.pzlx='4' then 'YF' "
                    sReturn &= " else 'ZZ' "
                    sReturn &= " end"

                Case eNGPzType.xianyin
                    '现银

                    sReturn = " case "
                    sReturn &= " when p.pzlx='1' then 'XJ' "
                    sReturn &= " when p.pzlx='2' then 'YH' "
                    sReturn &= " else 'ZZ' "
                    sReturn &= " end "

            End Select
        ElseIf CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    '记账
                    sReturn = " 'JZ' "
                Case eNGPzType.shoufu
                    sReturn &= " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                Case eNGPzType.xianshou
                    sReturn &= " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                Case eNGPzType.xianyin
                    '现银
                    sReturn &= " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
            End Select

        ElseIf CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

            Select Case iPZTypeID

                Case eNGPzType.jiezhang
                    sReturn = " '记账' "
                Case eNGPzType.shoufu
                    sReturn = " decode(p.pzlx,'1','收款','2','付款','转帐')"
                Case eNGPzType.xianshou
                    sReturn = " decode(p.pzlx,'1','现收','2','现付','3','银收','4','银付','转帐')"
                Case eNGPzType.xianyin
                    sReturn = " decode(p.pzlx,'1','现金','2','银行','转帐')"
            End Select

        Else
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    sReturn = " '记账' "
                Case eNGPzType.shoufu
                    sReturn = " case "
                    sReturn &= " when p.pzlx='1' then '收款'"
                    sReturn &= " when p.pzlx='2' then '付款'"
                    sReturn &= " else '转帐'"
                    sReturn &= " end "
                Case eNGPzType.xianshou
                    sReturn = " case "
                    sReturn &= " when p.pzlx='1' then '现收' "
                    sReturn &= " when p.pzlx='2' then '现付' "
                    sReturn &= " when p.pzlx='3' then '银收' "
                    sReturn &= " when p.pzlx='4' then '银付' "
                    sReturn &= " else '转帐' "
                    sReturn &= " end"
                Case eNGPzType.xianyin
                    sReturn = " case "
                    sReturn &= " when p.pzlx='1' then '现金' "
                    sReturn &= " when p.pzlx='2' then '银行' "
                    sReturn &= " else '转帐' "
                    sReturn &= " end "

            End Select
        End If

        NG_PZType = sReturn

    End Function

    '余额表
    Protected Overrides Function TransferBalance() As Boolean

        ' Builds opening balances for BegPeriod as one UNION ALL of five parts. Each part gives
        ' the account code, four auxiliary code columns, an amount and a quantity. Part one holds
        ' account totals from hz and slhz. The others hold C items from z_dwwl for kmxz 3 or 5, E
        ' items from z_grwl for kmxz 6, departments from bmhz for bm = 1, and z_proj items for the
        ' remaining accounts. Every amount is multiplied by NG_DC.
        Dim sSQL As String = ""
        Dim sqlJ As String = ""
        Dim sqlD As String = ""

        Dim i, j, m As Integer

        '1 计算期初
        For i = 1 To CurrentRowItem.BegPeriod - 1
            ' Movements before the start period are added to the opening balance. For BegPeriod 3
            ' this appends + jfe01 - dfe01 + jfe02 - dfe02, each made null-safe. For BegPeriod 1
            ' nothing is appended.
            sqlJ &= " + " & N2Z("h.jfe" & Format(i, "00"), "0") & " - " & N2Z("h.dfe" & Format(i, "00"), "0")
            sqlD &= " + " & N2Z("s.ssl" & Format(i, "00"), "0") & " - " & N2Z("s.fsl" & Format(i, "00"), "0")
        Next

        sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")

        '4个核算项目
        For i = 1 To 4
            ' The first part carries blank auxiliary codes. This loop only names the four columns;
            ' the later branches fill them by position.
            sSQL &= vbCrLf & ",''"
            Select Case i
                Case 1
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 2
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 3
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 4
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode4")
            End Select
        Next

        '2 对科目的期初处理
        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
            '金额初始
            sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sqlJ & ") *" & NG_DC("k") & AppendColName("BegBal")
            '数量期初
            sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sqlD & ")" & AppendColName("BegQty")
        Else
            ' Opening amount = (ncye signed by jhd, 1 for '1' and -1 otherwise, + jlje - dlje +
            ' earlier movements) × NG_DC. Example: ncye 100 with jhd '1', jlje 20, dlje 5 and a
            ' prior net of 10 gives 125. That becomes -125 for an account whose NG_DC is -1.
            sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"h.jhd='1'", "1", "-1"}) & " + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sqlJ & ") *" & NG_DC("k") & AppendColName("BegBal")
            sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"s.sf=1", "1", "-1"}) & " + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sqlD & ")" & AppendColName("BegQty")
        End If

        sSQL &= vbCrLf & " from "
        sSQL &= vbCrLf & " (" & fn_TBName("km", "k")
        sSQL &= vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
        sSQL &= vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf

        '科目承接往来、自由项目, d.dm为null是，原用dm替代，现用承1级以外科目过滤
        sSQL &= vbCrLf & " SELECT k.kmdm"

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

            sSQL &= vbCrLf & ",d.dqh||d.dwdm"
        Else

            sSQL &= vbCrLf & ",d.dqh+d.dwdm"

        End If

        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.bmry"
        sSQL &= vbCrLf & ",''"

        ' Detail rows before BegPeriod are summed per account, per area-plus-unit code and per
        ' bmry. Quantity adds sl when j is null and subtracts it otherwise; FlowGrid sends 0.
        sSQL &= vbCrLf & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            '科目只能含有一个往来
            sSQL &= vbCrLf & ",0"
        Else
            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                sSQL &= vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"d.j is null", "1", " -1"}) & " * d.sl)"
            End If
        End If

        sSQL &= vbCrLf & " from " & fn_TBName("z_dwwl", "d")
        sSQL &= vbCrLf & "," & fn_TBName("km", "k")
        sSQL &= vbCrLf & " where (k.kmxz='3' or k.kmxz='5')"

        sSQL &= vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
        sSQL &= vbCrLf & " and k.kmdm=d.kmdm"
        sSQL &= vbCrLf & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"

        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf

        sSQL &= vbCrLf & " SELECT k.kmdm"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.xm"
        ' The department column comes from the person's bmry in z_gr, joined on d.xm = e.dm.
        sSQL &= vbCrLf & ",e.bmry"
        sSQL &= vbCrLf & ",''"

        sSQL &= vbCrLf & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            '科目只能含有一个往来
            sSQL &= vbCrLf & ",0"
        Else
            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                sSQL &= vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"d.j is null", "1", " -1"}) & " * d.sl)"
            End If

        End If

        sSQL &= vbCrLf & " from " & fn_TBName("z_grwl", "d")
        sSQL &= vbCrLf & "," & fn_TBName("km", "k")
        sSQL &= vbCrLf & "," & fn_TBName("z_gr", "e")
        sSQL &= vbCrLf & " where k.kmxz='6'"

        sSQL &= vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
        sSQL &= vbCrLf & " and k.kmdm=d.kmdm"
        sSQL &= vbCrLf & " and d.xm=e.dm"
        sSQL &= vbCrLf & " group by k.kmdm,d.xm,e.bmry"

        '3 处理部门核算
        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf

        sSQL &= vbCrLf & " SELECT d.kmdm"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.dm"
        sSQL &= vbCrLf & ",''"

        ' The prior-movement sums are rebuilt over the bmhz columns under alias d. The quantity
        ' sign in this part comes from km's sf rather than from slhz.
        sqlJ = ""
        sqlD = ""

        For i = 1 To CurrentRowItem.BegPeriod - 1

            sqlJ &= " + " & N2Z("d.jfe" & Format(i, "00"), "0") & " - " & N2Z("d.dfe" & Format(i, "00"), "0")

            sqlD &= " + " & N2Z("d.ssl" & Format(i, "00"), "0") & " - " & N2Z("d.fsl" & Format(i, "00"), "0")

        Next

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
            '金额初始
            sSQL &= vbCrLf & ",(" & N2Z("d.ncye", "0") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje", "0") & " - " & N2Z("d.dlje", "0") & sqlJ & ") *" & NG_DC("k")
            '数量期初
            sSQL &= vbCrLf & ",(" & N2Z("d.ncjcsl", "0") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl", "0") & " - " & N2Z("d.fljsl", "0") & sqlD & ")"
        Else
            sSQL &= vbCrLf & ",(" & N2Z("d.ncye", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"d.jhd='1'", "1", "-1"}) & " + " & N2Z("d.jlje", "0") & " - " & N2Z("d.dlje", "0") & sqlJ & ") *" & NG_DC("k")
            sSQL &= vbCrLf & ",(" & N2Z("d.ncjcsl", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"k.sf=1", "1", "-1"}) & " + " & N2Z("d.sljsl", "0") & " - " & N2Z("d.fljsl", "0") & sqlD & ")"
        End If

        sSQL &= vbCrLf & " from " & fn_TBName("bmhz", "d")
        sSQL &= vbCrLf & "," & fn_TBName("km", "k")
        ' Accounts with kmxz 3, 5 or 6 are left out here, so their balances come only from the
        ' detail parts above.
        sSQL &= vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSQL &= vbCrLf & " and k.bm=1"
        sSQL &= vbCrLf & " and k.kmdm=d.kmdm"

        '4 处理项目核算
        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf

        sSQL &= vbCrLf & " SELECT k.kmdm"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.dm"
        sSQL &= vbCrLf & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
            sSQL &= vbCrLf & ",sum(decode(d.j,null,1,-1) * d.sl)"
        Else

            sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"d.j is null", "1", " -1"}) & " * d.sl)"
        End If

        sSQL &= vbCrLf & " from " & fn_TBName("z_proj", "d")
        sSQL &= vbCrLf & "," & fn_TBName("km", "k")
        sSQL &= vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        ' Requiring bm not equal to 1, or null, keeps these accounts out of the department part,
        ' so an account falls into only one of the two parts.
        sSQL &= vbCrLf & " and (k.bm<>1 or k.bm is null)"
        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
            ' Only z_proj rows dated before the first day of the start month count. Year 2019 with
            ' BegPeriod 3 gives 2019-03-01. It is written with TO_DATE on Oracle, CDate on
            ' FlowGrid, and Common.GetBegDate on the other kinds.
            sSQL &= vbCrLf & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
        ElseIf CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            sSQL &= vbCrLf & " and d.pzrq < CDate('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "')"
        Else
            sSQL &= vbCrLf & " and d.pzrq < '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod) & "'"

        End If

        sSQL &= vbCrLf & " and k.kmdm=d.kmdm"
        sSQL &= vbCrLf & " group by k.kmdm,d.dm"
        sSQL &= vbCrLf & vbCrLf & " Order By 1"

        ' Extends the ordering to "Order By 1,2,3,4,5": the account code, then the four auxiliary
        ' code columns.
        For i = 1 To 4
            sSQL &= vbCrLf & "," & i + 1
        Next
        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then
            sSQL = UCase(sSQL)
        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

    Private Function N2Z(sField As String, Optional sDevalutValue As String = "0") As String
        ' Wraps a field in the null replacement for the current kind. A null month column then
        ' adds the default instead of making the whole SQL sum null.
        Return SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara.Item("DBType"), sField, sDevalutValue)
    End Function

    '余额表全部
    Protected Overrides Function TransferBalanceFull() As Boolean

        ' Each period's query gives the opening balance before that period plus that period's own
        ' debit, credit and quantity movements. The opening formula is the one used in
        ' TransferBalance, with the prior-month sums ending at m - 1. Unlike most transfers, the
        ' text is not uppercased for FlowGrid.
        Dim sSQL As String = ""

        Dim i, m As Integer
        Dim sqlJ, sqlD, sqlY, sqlF, sqlJY, sqlX As String

        ' One query is built and sent per period. The function returns False as soon as one
        ' TranData call fails.
        For m = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            '1 计算期初

            sSQL = "SELECT k.kmdm " & AppendColName("Code")
            sSQL &= vbCrLf & "," & m & AppendColName("IntPeriod")

            sqlJY = ""
            sqlY = ""
            sqlJ = ""
            sqlD = ""
            sqlX = ""
            sqlF = ""

            For i = 1 To m - 1
                sqlJ = sqlJ & " + " & N2Z("h.jfe" & Format(i, "00"), "0") & " - " & N2Z("h.dfe" & Format(i, "00"), "0")
                sqlD = sqlD & " + " & N2Z("s.ssl" & Format(i, "00"), "0") & " - " & N2Z("s.fsl" & Format(i, "00"), "0")
            Next

            ' Example, m = 4: the opening sums months 1 to 3, and DebitBal and CreditBal are jfe04
            ' and dfe04. For m = 1 the opening is only the signed ncye plus jlje - dlje.
            sqlJY = N2Z("h.jfe" & Format(m, "00"), "0")
            sqlY = N2Z("h.dfe" & Format(m, "00"), "0")

            sqlX = N2Z("s.ssl" & Format(m, "00"), "0")
            sqlF = N2Z("s.fsl" & Format(m, "00"), "0")

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                '2 对科目的期初处理

                '金额初始
                sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sqlJ & ") *" & NG_DC("k") & AppendColName("BegBal")
                '数量期初
                sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sqlD & ")" & AppendColName("BegQty")

            Else

                sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"h.jhd='1'", "1", "-1"}) & " + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sqlJ & ") *" & NG_DC("k") & AppendColName("BegBal")
                sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"s.sf=1", "1", "-1"}) & " + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sqlD & ")" & AppendColName("BegQty")

            End If

            sSQL &= vbCrLf & "," & sqlJY & AppendColName("DebitBal")
            sSQL &= vbCrLf & "," & sqlY & AppendColName("CreditBal")
            sSQL &= vbCrLf & "," & sqlX & AppendColName("DebitQty")
            sSQL &= vbCrLf & "," & sqlF & AppendColName("CreditQty")

            sSQL &= vbCrLf & " from "
            sSQL &= vbCrLf & " (" & fn_TBName("km", "k")
            sSQL &= vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
            sSQL &= vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

            sSQL &= vbCrLf & vbCrLf & " Order By 1"

            If Not CurrentTransfer.TranData(sSQL) Then Return False
        Next

        Return True

    End Function

    '凭证
    Protected Overrides Function TransferVoucher() As Boolean
        ' Unions the voucher lines of each month table z_pzMM from BegPeriod to EndPeriod, with
        ' the period number as a constant. Except on FlowGrid, each line is outer-joined to z_pzxm
        ' on pzh, pzlx, id2 and the month, so lines without a match are kept with null x columns.
        ' Amounts take the z_pzxm value when one is present and the voucher value otherwise.
        ' ProjCode4 takes p.proj, or x.proj when p.proj is null.
        Dim sSQL As String = ""

        Dim m As Integer
        Dim iPZTypeID As Integer

        ' The scheme is read once before the loop, so every month uses the same one.
        iPZTypeID = NG_PZTypeID()
        sSQL = ""

        For m = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            If m > CurrentRowItem.BegPeriod Then
                sSQL &= vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            End If

            sSQL &= vbCrLf & " Select NULL" & AppendColName("Flag")
            sSQL &= vbCrLf & ",p.pzrq" & AppendColName("MakeDate")
            sSQL &= vbCrLf & "," & m & AppendColName("IntPeriod")

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL &= vbCrLf & ",''"
            Else

                ' Scheme 5 labels vouchers with the name in pzlxzdy that matches p.pzlx. The other
                ' schemes use the fixed mapping from NG_PZType. FlowGrid leaves the group blank.
                If iPZTypeID <> 5 Then

                    sSQL &= vbCrLf & "," & NG_PZType(iPZTypeID)

                Else

                    If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                        sSQL &= vbCrLf & ",t.mc"
                    Else

                        sSQL &= vbCrLf & ",(select mc from " & fn_TBName("pzlxzdy") & " where dm=p.pzlx)"

                    End If

                End If

            End If

            sSQL &= vbCrLf & AppendColName("VchGroup")
            sSQL &= vbCrLf & " ,p.pzh" & AppendColName("GroupNum")
            sSQL &= vbCrLf & " ,p.fj" & AppendColName("AttachmentCount")

            sSQL &= vbCrLf & " ,p.kmdm" & AppendColName("AcctCode")

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                sSQL &= vbCrLf & " ,p.dqh || p.dwdm"
            Else
                sSQL &= vbCrLf & " ,p.dqh + p.dwdm"
            End If

            sSQL &= vbCrLf & AppendColName("ProjCode1")
            sSQL &= vbCrLf & " ,p.lxr" & AppendColName("ProjCode2")
            sSQL &= vbCrLf & " ,p.bmry" & AppendColName("ProjCode3")

            If CurrentRowItem.ExpPara.Item("DBType") <> DataProvider.DbCate.FlowGrid Then
                sSQL &= vbCrLf & " ," & N2Z("p.proj", "x.proj")
            Else
                sSQL &= vbCrLf & " ,p.proj"
            End If
            sSQL &= vbCrLf & AppendColName("ProjCode4")


            sSQL &= vbCrLf & " ,p.zy" & AppendColName("Summary")

            If CurrentRowItem.ExpPara.Item("DBType") <> DataProvider.DbCate.FlowGrid Then
                sSQL &= vbCrLf & " ," & N2Z("x.j", "p.j") & AppendColName("DebitBal")
                sSQL &= vbCrLf & " ," & N2Z("x.d", "p.d") & AppendColName("CreditBal")

                If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                    '调整数量不计

                    sSQL &= vbCrLf & " ,decode(p.j,null,0,p.sl)" & AppendColName("DebitQty")
                    ' Quantity goes to the side that carries an amount: a line with a null debit
                    ' has 0 debit quantity.
                    sSQL &= vbCrLf & " ,decode(p.d,null,0,p.sl)" & AppendColName("CreditQty")

                Else

                    sSQL &= vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"p.j is null", "0", "p.sl"}) & AppendColName("DebitQty")
                    sSQL &= vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"p.d is null", "0", "p.sl"}) & AppendColName("CreditQty")

                End If

            Else
                sSQL &= vbCrLf & " ,p.j" & AppendColName("DebitBal")
                sSQL &= vbCrLf & " ,p.d" & AppendColName("CreditBal")

                sSQL &= vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"p.j is null", "0", "p.sl"}) & AppendColName("DebitQty")
                sSQL &= vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"p.d is null", "0", "p.sl"}) & AppendColName("CreditQty")
            End If

            sSQL &= vbCrLf & " ,p.zdy" & AppendColName("MakeUser")
            sSQL &= vbCrLf & " ,p.id"
            If CurrentRowItem.ExpPara.Item("DBType") <> DataProvider.DbCate.FlowGrid Then

                sSQL &= vbCrLf & " ,x.id"
            Else

                sSQL &= vbCrLf & " ,0"
            End If

            sSQL &= vbCrLf & " From " & fn_TBName("z_pz" & Format(m, "00"), "p")

            If CurrentRowItem.ExpPara.Item("DBType") <> DataProvider.DbCate.FlowGrid Then

                If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                    sSQL &= vbCrLf & "," & fn_TBName("z_pzxm", "x")
                    sSQL &= vbCrLf & "," & fn_TBName("pzlxzdy", "t")
                    ' The (+) markers are Oracle outer joins, x.mon(+) included, so the month test
                    ' does not drop lines that have no z_pzxm row. t is joined the same way for
                    ' the scheme-5 name.
                    sSQL &= vbCrLf & " where p.pzh=x.pzh(+)"
                    sSQL &= vbCrLf & " and p.pzlx=x.pzlx(+)"
                    sSQL &= vbCrLf & " and p.id2=x.id2(+)"

                    sSQL &= vbCrLf & " and x.mon(+)=" & m
                    sSQL &= vbCrLf & " and p.pzlx=t.dm(+)"

                Else

                    sSQL &= vbCrLf & " left join " & fn_TBName("z_pzxm", "x")
                    sSQL &= vbCrLf & " on p.pzh=x.pzh"
                    sSQL &= vbCrLf & " and p.pzlx=x.pzlx"
                    sSQL &= vbCrLf & " and p.id2=x.id2"
                    sSQL &= vbCrLf & " and x.mon=" & m
                End If

            End If

        Next

        ' By position, column 2 is the date, 4 the voucher group, 5 the number, 18 p.id and 19
        ' x.id. Lines therefore sort by date, group and number, then by the two ids in descending
        ' order.
        sSQL &= vbCrLf & " order by 2,4,5,18 desc,19 desc"

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            sSQL = UCase(sSQL)
        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function
#End Region

#Region "进销存部分"

    '进销存类别
    Protected Overrides Function TransferICCate() As Boolean

        Dim sSQL As String = ""

        ' When kc_chlb cannot be queried, the empty text is still passed to TranData; the other
        ' inventory, wage and fixed-asset transfers do the same when their checks fail.
        If fn_Check(fn_TBName("kc_chlb"), "*") = True Then

            sSQL = "SELECT dm" & AppendColName("ICCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICName")
            sSQL &= vbCrLf & ",''" & AppendColName("ICParent")
            sSQL &= vbCrLf & ",1" & AppendColName("ICLevel")
            sSQL &= vbCrLf & ",1" & AppendColName("ICIsDetail")
            sSQL &= vbCrLf & " From " & fn_TBName("kc_chlb")
            sSQL &= vbCrLf & " Order by dm"
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    '进销存类型
    Protected Overrides Function TransferICType() As Boolean

        Dim sSQL As String = ""

        If fn_Check(fn_TBName("kc_chlb"), "*") = True Then

            sSQL = "SELECT dm" & AppendColName("ICTypeCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICTypeName")
            sSQL &= vbCrLf & " From " & fn_TBName("kc_chlb")
            sSQL &= vbCrLf & " Order by dm"

        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

    '进销存明细
    Protected Overrides Function TransferICItem() As Boolean

        Dim sSQL As String = ""

        If fn_Check(fn_TBName("kc_dm"), "*") = True Then

            ' Items come from kc_dm rows with ckdm '00' and islb 0. Both the category code and the
            ' type code take chlb.
            sSQL = "SELECT dm" & AppendColName("ICItemCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICItemName")
            sSQL &= vbCrLf & ",chlb" & AppendColName("ICCateCode")
            sSQL &= vbCrLf & ",chlb" & AppendColName("ICTypeCode")
            sSQL &= vbCrLf & ",gg" & AppendColName("ICItemModel")
            sSQL &= vbCrLf & ",dw" & AppendColName("ICItemUnit")
            sSQL &= vbCrLf & ",dj_j" & AppendColName("PlanPrice")
            sSQL &= vbCrLf & ",0" & AppendColName("SalePrice")
            sSQL &= vbCrLf & ",0" & AppendColName("BuyPrice")

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                ' PriceFlag maps ffid 1 to 1, 2 to 3, 4 to 2, 5 to 4 and 7 to 6; every other value
                ' gives 2.
                sSQL &= vbCrLf & ",decode(ffid,1,1,2,3,4,2,5,4,7,6,2)"
            Else

                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"ffid = 1", "1", "ffid = 2", "3", "ffid = 4", "2", "ffid = 5", "4", "ffid = 7", "6", "2"})
            End If
            sSQL &= vbCrLf & AppendColName("PriceFlag")
            sSQL &= vbCrLf & " FROM " & fn_TBName("kc_dm")
            sSQL &= vbCrLf & " where ckdm='00'"
            sSQL &= vbCrLf & " and islb=0 "
            sSQL &= vbCrLf & " Order by dm "

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL = UCase(sSQL)
            End If

        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

    '进销存库区
    Protected Overrides Function TransferICStock() As Boolean

        Dim sSQL As String = ""

        If fn_Check(fn_TBName("kc_ck"), "*") = True Then

            sSQL = "SELECT dm" & AppendColName("ICStockCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICStockName")
            sSQL &= vbCrLf & " FROM " & fn_TBName("kc_ck")
            ' Stock code '00' is left out; the item and balance transfers read their rows from
            ' that code.
            sSQL &= vbCrLf & " Where dm<>'00' "
            sSQL &= vbCrLf & " Order by dm"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL = UCase(sSQL)
            End If

        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    '进销存交易方式
    Protected Overrides Function TransferICBussType() As Boolean

        Dim sSQL As String = ""

        ' Only kc_yt is checked, but the first branch reads kc_ly. kc_ly codes get the prefix '01'
        ' and flag 0; kc_yt codes get '02' and flag 1. Example: dm '03' becomes '0103' or '0203'.
        ' TransferICList builds the same codes.
        If fn_Check(fn_TBName("kc_yt"), "*") = True Then

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                sSQL = "Select '01' || dm"
            Else

                sSQL = "Select '01' + dm"
            End If

            sSQL &= vbCrLf & AppendColName("ICBussCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICBussName")
            sSQL &= vbCrLf & ",0" & AppendColName("ICBussTypeFlag")

            sSQL &= vbCrLf & " from " & fn_TBName("kc_ly")

            sSQL &= vbCrLf & " union all"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                sSQL &= vbCrLf & " Select '02' || dm"
            Else

                sSQL &= vbCrLf & " Select '02' + dm"

            End If

            sSQL &= vbCrLf & ",mc"
            sSQL &= vbCrLf & ",1"
            sSQL &= vbCrLf & " from " & fn_TBName("kc_yt")

            sSQL &= vbCrLf & " order by 1"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL = UCase(sSQL)
            End If


        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    '进销存期初
    Protected Overrides Function TransferICBal() As Boolean

        ' Builds one SELECT per period m from kc_dm rows with ckdm '00' and islb 0, and unions
        ' them. Column names here use unpadded month numbers: month 3 is ssl3, not ssl03. Opening
        ' values are the year-open value with its adjustment terms plus all months before m;
        ' closing values add month m. The difference columns are nonzero only for ffid 1.
        Dim sSQL As String = ""

        '6.3.1 期初
        If fn_Check(fn_TBName("kc_dm"), "*") = True Then

            Dim m As Integer
            Dim i As Integer

            Dim sqlS As String
            Dim sqlJE As String
            Dim sqlJE_J As String

            Dim sqlJY As String
            Dim sqlY As String
            Dim sqlJH As String
            Dim sqlH As String
            Dim sqlX As String
            Dim sqlJ As String

            For m = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

                If m > CurrentRowItem.BegPeriod Then
                    sSQL &= vbCrLf & vbCrLf & " union all " & vbCrLf
                End If

                sqlS = N2Z("ncjcsl", "0") & "+" & N2Z("sljsl", "0") & "-" & N2Z("fljsl", "0")
                sqlJE = N2Z("ncye", "0") & "+" & N2Z("jje", "0") & "-" & N2Z("dje", "0")
                sqlJE_J = N2Z("ncye_j", "0") & "+" & N2Z("jje_j", "0") & "-" & N2Z("dje_j", "0")

                For i = 1 To m - 1

                    ' Example, m = 3: quantity becomes (ncjcsl + sljsl - fljsl + ssl1 - fsl1 +
                    ' ssl2 - fsl2), each term null-safe. sqlJE and sqlJE_J follow the same pattern
                    ' for the jje and jje_j amounts.
                    sqlS = sqlS & "+" & N2Z("ssl" & i, "0") & "-" & N2Z("fsl" & i, "0")
                    sqlJE = sqlJE & "+" & N2Z("jje" & i, "0") & "-" & N2Z("dje" & i, "0")
                    sqlJE_J = sqlJE_J & "+" & N2Z("jje_j" & i, "0") & "-" & N2Z("dje_j" & i, "0")
                Next

                sqlS = "(" & sqlS & ")"
                sqlJE = "(" & sqlJE & ")"
                sqlJE_J = "(" & sqlJE_J & ")"

                sqlH = "0"
                sqlY = "0"
                sqlJY = "0"
                sqlJH = "0"
                sqlX = "0"
                sqlJ = "0"

                ' These sums run through month m itself, one month further than the opening
                ' terms above. The two difference sums take month m only.
                For i = 1 To m

                    sqlH = sqlH & "+" & N2Z("ssl" & i, "0")
                    sqlJ = sqlJ & "+" & N2Z("fsl" & i, "0")
                    sqlX = sqlX & "+" & N2Z("jje" & i, "0")
                    sqlY = sqlY & "+" & N2Z("dje" & i, "0")
                    If i = m Then sqlJY = sqlJY & "+" & N2Z("jje" & i, "0") & "-" & N2Z("jje_j" & i, "0")
                    If i = m Then sqlJH = sqlJH & "+" & N2Z("dje" & i, "0") & "-" & N2Z("dje_j" & i, "0")
                Next

                sqlH = "(" & sqlH & ")"
                sqlX = "(" & sqlX & ")"
                sqlJY = "(" & sqlJY & ")"

                sqlJ = "(" & sqlJ & ")"
                sqlY = "(" & sqlY & ")"
                sqlJH = "(" & sqlJH & ")"

                sSQL &= vbCrLf & "SELECT " & m & AppendColName("ICBalPeriod")
                sSQL &= vbCrLf & ",dm" & AppendColName("ICItemCode")

                sSQL &= vbCrLf & vbCrLf & "," & sqlS & AppendColName("ICBegQty")
                sSQL &= vbCrLf & vbCrLf & "," & sqlJE & AppendColName("ICBegBal")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecQty")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecBal")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendQty")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendBal")

                sSQL &= vbCrLf & vbCrLf & ",ssl" & m & AppendColName("ICRecQty")
                sSQL &= vbCrLf & ",jje" & m & AppendColName("ICRecBal")
                sSQL &= vbCrLf & ",fsl" & m & AppendColName("ICSendQty")
                sSQL &= vbCrLf & ",dje" & m & AppendColName("ICSendBal")


                sSQL &= vbCrLf & vbCrLf & "," & sqlS & "+" & N2Z("ssl" & m, "0") & "-" & N2Z("fsl" & m, "0") & AppendColName("ICEndQty")
                sSQL &= vbCrLf & vbCrLf & "," & sqlJE & "+" & N2Z("jje" & m, "0") & "-" & N2Z("dje" & m, "0") & AppendColName("ICEndBal")

                If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then


                    ' For ffid 1, the opening difference is the actual opening amount minus the _j
                    ' opening amount. The closing difference adds month m's receipt difference and
                    ' subtracts its issue difference.
                    sSQL &= vbCrLf & vbCrLf & ",decode(ffid,1," & sqlJE & "-" & sqlJE_J & ",0)" & AppendColName("ICBegDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")

                    sSQL &= vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("jje" & m, "0") & "-" & N2Z("jje_j" & m, "0") & ",0)" & AppendColName("ICRecDiff")
                    sSQL &= vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("dje" & m, "0") & "-" & N2Z("dje_j" & m, "0") & ",0)" & AppendColName("ICSendDiff")

                    sSQL &= vbCrLf & vbCrLf & ",decode(ffid,1," & sqlJE & "-" & sqlJE_J & "+" & sqlJY & "-" & sqlJH & ",0)" & AppendColName("ICEndDiff")
                Else

                    sSQL &= vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"ffid<>1", "0", sqlJE & "-" & sqlJE_J}) & AppendColName("ICBegDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")

                    sSQL &= vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"ffid<>1", "0", N2Z("jje" & m, "0") & "-" & N2Z("jje_j" & m, "0")}) & AppendColName("ICRecDiff")
                    sSQL &= vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"ffid<>1", "0", N2Z("dje" & m, "0") & "-" & N2Z("dje_j" & m, "0")}) & AppendColName("ICSendDiff")

                    sSQL &= vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"ffid<>1", "0", sqlJE & "-" & sqlJE_J & "+" & sqlJY & "-" & sqlJH}) & AppendColName("ICEndDiff")

                End If
                sSQL &= vbCrLf & vbCrLf & " FROM " & fn_TBName("kc_dm")
                sSQL &= vbCrLf & " WHERE ckdm='00' "
                sSQL &= vbCrLf & " and islb=0"

            Next

            sSQL &= vbCrLf & " ORDER BY 1,2"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL = UCase(sSQL)
            End If

        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

    Protected Overrides Function TransferICList() As Boolean

        ' Unions the receipt and issue lines of each month detail table kc_mxMM with their header
        ' kc_dj and customer table dwtx. If any of these three tables fails fn_Check for any
        ' month, the whole transfer sends an empty text and drops the branches built so far. Only
        ' the kinds other than FlowGrid keep lines with jzbz = 1 alone.
        Dim sSQL As String = ""

        '6.3.3不同的收发明细
        sSQL = ""

        Dim n As Integer

        For n = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            If n > CurrentRowItem.BegPeriod Then
                sSQL &= vbCrLf & vbCrLf & " union all " & vbCrLf
            End If

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                ' ICListID = period × 1000000 - id + 1; period 3 with id 25 gives 2999976. Within
                ' a period, larger ids give smaller numbers, and each period keeps its own range
                ' while ids stay below 1000000.
                sSQL &= vbCrLf & "SELECT " & n & " * 1000000 - TO_NUMBER(b.id) + 1"

            ElseIf CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL &= vbCrLf & "SELECT " & n & " * 1000000 - CLng(b.id) + 1"
            Else

                sSQL &= vbCrLf & "SELECT " & n & " * 1000000 - Convert(int,b.id) + 1"

            End If

            sSQL &= vbCrLf & AppendColName("ICListID")

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                ' pzlx '1' uses the kc_ly code with prefix '01'; other types use the kc_yt code
                ' with '02', matching TransferICBussType.
                sSQL &= vbCrLf & ",decode(m.pzlx,'1','01'||m.lydm,'02'||m.ytdm)"
            Else

                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"m.pzlx='1'", "'01'+m.lydm", "'02'+m.ytdm"})

            End If

            sSQL &= vbCrLf & AppendColName("ICTypeCode")
            sSQL &= vbCrLf & ",m.ckpzh" & AppendColName("ICListNo")
            sSQL &= vbCrLf & ",m.pzrq" & AppendColName("ICListDate")

            '来源库区
            sSQL &= vbCrLf & ",m.ckdm" & AppendColName("ICStockCode")
            sSQL &= vbCrLf & ",'' " & AppendColName("ICSendStockCode")

            sSQL &= vbCrLf & ",c.dwmc" & AppendColName("ICCustomName")

            sSQL &= vbCrLf & ",b.dm" & AppendColName("ICItemCode")
            '单价SL
            sSQL &= vbCrLf & ",b.dj" & AppendColName("ICPrice")
            sSQL &= vbCrLf & ",b.sl" & AppendColName("ICQty")
            sSQL &= vbCrLf & ",b.je" & AppendColName("ICAmount")

            sSQL &= vbCrLf & ",b.dj_j" & AppendColName("ICPlanPrice")
            sSQL &= vbCrLf & ",b.je_j" & AppendColName("ICPlanAmount")
            sSQL &= vbCrLf & ",m.note" & AppendColName("ICSummary")

            sSQL &= vbCrLf & ",m.jzy" & AppendColName("ICMaker")

            sSQL &= vbCrLf & ",m.smon"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                ' FlowGrid wraps the inner join in parentheses before the left join and tests smon
                ' in WHERE. The other kinds put the smon test into both join conditions.
                If fn_Check(fn_TBName("kc_dj"), "*") = True And
                fn_Check(fn_TBName("kc_mx" & Format(n, "00"), "b"), "*") = True And
                fn_Check(fn_TBName("dwtx", "c"), "*") = True Then

                    sSQL &= vbCrLf & " FROM (" & fn_TBName("kc_dj") & " m"
                    sSQL &= vbCrLf & "  inner join " & fn_TBName("kc_mx" & Format(n, "00"), "b") & " on m.pzlx = b.pzlx and m.pzh = b.pzh"
                    sSQL &= vbCrLf & ") left join " & fn_TBName("dwtx", "c") & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    sSQL &= vbCrLf & " where m.smon = '" & Format(n, "00") & "'"
                Else
                    Return CurrentTransfer.TranData("")
                End If
            Else

                If fn_Check(fn_TBName("kc_dj"), "*") = True And
                fn_Check(fn_TBName("kc_mx" & Format(n, "00"), "b"), "*") = True And
                fn_Check(fn_TBName("dwtx", "c"), "*") = True Then

                    sSQL &= vbCrLf & " FROM " & fn_TBName("kc_dj") & " m"
                    sSQL &= vbCrLf & " inner join " & fn_TBName("kc_mx" & Format(n, "00"), "b")
                    sSQL &= vbCrLf & " on m.pzlx = b.pzlx and m.pzh = b.pzh "
                    sSQL &= vbCrLf & " and m.smon = '" & Format(n, "00") & "'"
                    sSQL &= vbCrLf & " left join " & fn_TBName("dwtx", "c")
                    sSQL &= vbCrLf & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    sSQL &= vbCrLf & " and m.smon = '" & Format(n, "00") & "'"
                    sSQL &= vbCrLf & " where m.jzbz=1 "
                Else
                    Return CurrentTransfer.TranData("")
                End If
            End If
        Next

        ' Column 16 is m.smon, so rows sort by month, then list number, type code and ID.
        sSQL &= vbCrLf & " Order By 16,3,2,1 "

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

            sSQL = UCase(sSQL)
        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

    '进销存供应商进货明细
    Protected Overrides Function TransferIC_Buy() As Boolean

        Dim sSQL As String = ""

        ' Sends an empty query text; TransferIC_Sale does the same.
        Return CurrentTransfer.TranData(sSQL)

    End Function

    '进销存客户销售明细账(实体资料)
    Protected Overrides Function TransferIC_Sale() As Boolean

        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)

    End Function

#End Region

#Region "工资部分"

    '工资
    Protected Overrides Function TransferWage() As Boolean

        Dim sSQL As String = ""

        ' Runs only when gz_data, gz_class and gz_kx can be queried and NG_GZ has filled vCase;
        ' otherwise the empty text goes to TranData. Each gz_data record is paired with every
        ' gz_kx item of the same month. The CASE then picks the item's value column by seq.
        If fn_Check(fn_TBName("gz_data", "d"), "*") = True And
         fn_Check(fn_TBName("gz_class", "c"), "*") = True And
         fn_Check(fn_TBName("gz_kx", "k"), "*") = True Then

            Dim j As Double

            If NG_GZ() = True Then

                '7.1.2 工资明细(在固定时间内，多表单连接, 工资明细账表)
                sSQL = "select d.mon" & AppendColName("WageMonth")
                sSQL &= vbCrLf & ",d.numb" & AppendColName("UserCode")
                sSQL &= vbCrLf & ",d.name" & AppendColName("UserName")
                sSQL &= vbCrLf & ",c.classname" & AppendColName("UserType")
                sSQL &= vbCrLf & ",1" & AppendColName("HasTax")
                sSQL &= vbCrLf & ",k.mc" & AppendColName("ItemName")


                If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                    sSQL &= vbCrLf & ",decode(k.seq"

                    ' Oracle's decode takes seq/column pairs from vCase: j runs from 0 to UBound/2
                    ' - 1, and the two-digit suffix gives the seq. With vCase
                    ' {"k.seq=3","d.item03","k.seq=7","d.item07","0"}, UBound is 4 and the result
                    ' is decode(k.seq,3,d.item03,7,d.item07,0).
                    For j = 0 To UBound(vCase) / 2 - 1
                        sSQL = sSQL & vbCrLf & "," & Val(Right(vCase(CInt(j * 2 + 1)), 2)) & "," & vCase(CInt(j * 2 + 1))
                    Next
                    '项目值
                    sSQL = sSQL & vbCrLf & ",0)" & AppendColName("ItemValue")
                Else

                    sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), vCase) & AppendColName("ItemValue")
                End If
                sSQL &= vbCrLf & " from " & fn_TBName("gz_data", "d")
                sSQL &= vbCrLf & " ," & fn_TBName("gz_class", "c")
                sSQL &= vbCrLf & " ," & fn_TBName("gz_kx", "k")


                If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                    ' d.mon is converted to a number to match k.mon, while the period filter below
                    ' compares it as text.
                    sSQL &= vbCrLf & " where TO_NUMBER(d.mon)=k.mon"

                ElseIf CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                    sSQL &= vbCrLf & " where CLng(d.mon)=k.mon"
                Else
                    sSQL &= vbCrLf & " where convert(int,d.mon)=k.mon"

                End If

                sSQL &= vbCrLf & " and d.classdm=c.classdm"
                sSQL &= vbCrLf & " and k.id < 81"
                sSQL &= vbCrLf & " and not k.mc is null"

                ' Two-digit padding keeps the text range in numeric order: periods 3 to 5 give
                ' between '03' and '05'.
                sSQL &= vbCrLf & " and d.mon between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"

                '排序
                sSQL &= vbCrLf & " order by 1,2,3,4,5,k.seq"

                If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then
                    sSQL = UCase(sSQL)
                End If

            End If
        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

#End Region

#Region "固定资产"

    '固定资产类别
    Protected Overrides Function TransferFA_Cate() As Boolean

        ' Reads code level widths from gd_jzbz id 1 into sLen, iMaxLen and iMaxLevel, then lists
        ' categories from gd_kp rows with islb 1. Parent and level come from SQLOperator using
        ' sLen. A category counts as detail when no other category code starts with its code.
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Dim i As Integer


        'kp.islb : 0 库存  1 类别
        'gd_zjff.id : 2 平均年限法(一)  1 生成工作量法

        If fn_Check(fn_TBName("gd_jzbz"), "*") = True Then

            sSQL = "select * "
            sSQL &= vbCrLf & " from " & fn_TBName("gd_jzbz", "z")
            sSQL &= vbCrLf & " where z.id = 1"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                sSQL = UCase(sSQL)
            End If

            CurrentRowItem.ItemConn.CommandText = sSQL
            dt = CurrentRowItem.ItemConn.GetDataTable()

            If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then

            Else

                iMaxLen = 0
                iMaxLevel = 1
                sLen = ""

                ' Widths len1 to len10 are read from the last row until the first zero. Example:
                ' len1 2, len2 3, len3 0 give sLen "23", iMaxLevel 2 and iMaxLen 5. With no row,
                ' the fields keep their earlier values.
                For i = 1 To 10

                    If Common.FormatValue(dt.Rows(dt.Rows.Count - 1)("len" & i), iDataFormat.Int) = 0 Then
                        Exit For
                    Else
                        sLen = sLen & Common.FormatValue(dt.Rows(dt.Rows.Count - 1)("len" & i), iDataFormat.Int)
                        iMaxLevel = i

                        iMaxLen = iMaxLen + Common.FormatValue(dt.Rows(dt.Rows.Count - 1)("len" & i), iDataFormat.Int)
                    End If
                Next

            End If

        End If


        '8.1.2 固定资产类别
        If fn_Check(fn_TBName("gd_jzbz"), "*") = True Then

            sSQL = "select d.dm" & AppendColName("FACode")
            sSQL &= vbCrLf & ",d.mc" & AppendColName("FAName")
            sSQL &= vbCrLf & "," & SQLOperator.GetParentCode(CurrentRowItem.ExpPara.Item("DBType"), "d.dm", sLen) & AppendColName("FAParent")
            sSQL &= vbCrLf & "," & SQLOperator.GetCodeLevel(CurrentRowItem.ExpPara.Item("DBType"), "d.dm", sLen) & AppendColName("FALevel")

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then

                ' The LIKE prefix count includes the category itself, so a count of 1 means it has
                ' no children. Code 01 with 0101 present counts 2 and is not a detail category.
                sSQL &= vbCrLf & ",(select iif(count(*)>1,0,1) "
            Else

                sSQL &= vbCrLf & ",(select case when count(*)>1 then 0 else 1 end "
            End If

            sSQL &= vbCrLf & " from " & fn_TBName("gd_kp")
            sSQL &= vbCrLf & " where islb = 1"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then

                sSQL &= vbCrLf & " and dm like d.dm||'%')"
            Else

                sSQL &= vbCrLf & " and dm like d.dm+'%')"

            End If

            sSQL &= vbCrLf & AppendColName("FAIsDetail")
            sSQL &= vbCrLf & " from " & fn_TBName("gd_kp", "d")
            sSQL &= vbCrLf & " where d.islb = 1"
            sSQL &= vbCrLf & " order by 1"

        Else
            sSQL = ""
        End If


        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then
            sSQL = UCase(sSQL)
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    '固定资产卡片
    Protected Overrides Function TransferFA_Card() As Boolean

        Dim sSQL As String = ""

        '8.3.1 固定资产卡片-

        If fn_Check(fn_TBName("gd_jzbz"), "*") = True And
            fn_Check(fn_TBName("gd_zjff"), "*") = True Then
            ' Lists asset cards from gd_kp rows with islb 0, joined to gd_zjff on c.zj = z.id for
            ' the depreciation method name. The category is the parent code computed with sLen, so
            ' TransferFA_Cate must run first in this instance; before that, sLen is empty. FAYear
            ' is yj_years × 12. FARate is yjcz / yz and 0 when yz is 0: yz 10000 with yjcz 500
            ' gives 0.05.
            sSQL = "select " & SQLOperator.GetParentCode(CurrentRowItem.ExpPara.Item("DBType"), "c.dm", sLen) & AppendColName("FACate")
            sSQL &= vbCrLf & ",c.dm" & AppendColName("FACardNO")
            sSQL &= vbCrLf & ",c.bm" & AppendColName("FACode")
            sSQL &= vbCrLf & ",c.mc" & AppendColName("FAName")
            sSQL &= vbCrLf & ",c.gg" & AppendColName("FAModel")
            sSQL &= vbCrLf & ",c.dw" & AppendColName("FAUnit")
            sSQL &= vbCrLf & ",c.num" & AppendColName("FAQty")
            sSQL &= vbCrLf & ",c.dt2" & AppendColName("FADate")
            sSQL &= vbCrLf & ",z.mc" & AppendColName("FADeprMethod")
            sSQL &= vbCrLf & ",c.yj_years*12" & AppendColName("FAYear")
            sSQL &= vbCrLf & ",c.yz" & AppendColName("FAOrgValue")
            sSQL &= vbCrLf & ",c.ljzj" & AppendColName("FASumDepr")

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.Oracle Then
                sSQL = sSQL & vbCrLf & ",decode(c.yz,0,0,c.yjcz/c.yz)"
            Else
                sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), {"c.yz=0", "0", "c.yjcz/c.yz"})
            End If
            sSQL = sSQL & vbCrLf & AppendColName("FARate")
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_kp", "c")
            sSQL = sSQL & vbCrLf & " ," & fn_TBName("gd_zjff", "z")
            sSQL = sSQL & vbCrLf & " where c.zj = z.id"
            sSQL = sSQL & vbCrLf & " and c.islb = 0"
            sSQL = sSQL & vbCrLf & " order by 1,2"

        Else
            sSQL = ""
        End If

        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then
            sSQL = UCase(sSQL)
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    '固定资产折旧明细
    Protected Overrides Function TransferFA_Depreciation() As Boolean

        Dim sSQL As String = ""

        '8.4.3 固定资产资产折旧
        If fn_Check(fn_TBName("gd_mx"), "*") = True Then

            ' Lists gd_mx rows with gdyy 11 whose MON lies in the period range, ordered by period
            ' and card number. MON is compared as a number here, unlike the text comparison in
            ' TransferWage.
            sSQL = "select MON" & AppendColName("FAPeriod")
            sSQL &= vbCrLf & ",DT" & AppendColName("FADate")
            sSQL &= vbCrLf & ",DM" & AppendColName("FACardNo")
            sSQL &= vbCrLf & ",ZJ_YZ" & AppendColName("FABegOrgValue")
            sSQL &= vbCrLf & ",ZJ_YZJL" & AppendColName("FACurRate")
            sSQL &= vbCrLf & ",ZJ" & AppendColName("FACurDepr")
            sSQL &= vbCrLf & ",''" & AppendColName("FAGroup")
            sSQL &= vbCrLf & ",''" & AppendColName("FAGroupNum")

            ' gd_mx is named through fn_TBName, so it gets the owner prefix on Oracle.
            sSQL &= vbCrLf & " from " & fn_TBName("gd_mx")
            sSQL &= vbCrLf & " where gdyy=11"
            sSQL &= vbCrLf & " and MON between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            sSQL &= vbCrLf & " order by 1,3"

            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.FlowGrid Then
                sSQL = UCase(sSQL)
            End If
        Else
            sSQL = ""

        End If


        Return CurrentTransfer.TranData(sSQL)

    End Function

#End Region

#Region "检测TABLE或字段是否有效"
    ''' <summary>
    ''' Tests whether a table, optionally with an alias, can be queried, by running "select sField
    ''' from sTable" on the current item's provider. It counts as valid when Execute returns an
    ''' empty string. Callers pass "*" with names from fn_TBName, such as "USER012019.kc_dm" on
    ''' Oracle.
    ''' </summary>
    Private Function fn_Check(sTable As String, sField As String) As Boolean

        Dim bRes As Boolean = False
        Dim sSQL As String

        sSQL = " select " & sField & " from " & sTable

        CurrentRowItem.ItemConn.CommandText = sSQL

        bRes = CurrentRowItem.ItemConn.Execute = ""

        Return bRes

    End Function
#End Region

End Class
