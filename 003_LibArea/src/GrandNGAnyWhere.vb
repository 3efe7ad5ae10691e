' Reads a bookkeeping database kept on SQL Anywhere, SQL Server, Sybase, Oracle or Access and
' hands each result set to the shared transfer object as SQL text. Discovery comes first:
' InstallResults and AutoGet turn an installed configuration into a value|engine parameter,
' GetAccounts lists account sets through one of three loaders and reads each set's start and
' current periods, and GetYears and GetPeriods describe the chosen set. The Transfer overrides
' then build engine-specific SQL against the current row item's connection. They use fn_TBName for
' Oracle schema prefixes, N2Z and the base GetSQL helpers for null and CASE syntax, and upper-case
' the whole text for Access. Some steps share instance fields: the schema of the row being loaded
' for period reads, the wage item CASE list, and the fixed-asset code segment lengths that
' TransferFA_Cate computes before TransferFA_Card uses them.
Option Strict Off
Imports Core
Imports Core.Common
Imports Core.SQLOperator
Imports Core.Enums
Imports Std
Imports Extend
''' <summary>
''' The overrides supply the base class's hooks. CurrentMainConfig holds the connection settings
''' chosen during discovery, and CurrentRowItem holds the account set being transferred. Almost
''' every transfer query here runs on CurrentRowItem.ItemConn.
''' </summary>
Public Class GrandNGAnyWhere
    Inherits LibFinCollect

    ''' <summary>
    ''' Alternating condition and value strings, built by NG_GZ and read by TransferWage, ending
    ''' with a default "0". For item sequences 1 and 3 it holds k.seq=1, d.item01, k.seq=3,
    ''' d.item03, 0.
    ''' </summary>
    Private vCase() As String
    ''' <summary>
    ''' Sum of the non-zero code segment lengths read by TransferFA_Cate; lengths 2, 2 and 3 give 7.
    ''' </summary>
    Private iMaxLen As Integer
    ''' <summary>
    ''' Number of non-zero code segments found by TransferFA_Cate, starting at 1; lengths 2, 2 and 3
    ''' give 3.
    ''' </summary>
    Private iMaxLevel As Integer
    ''' <summary>
    ''' Segment lengths from gd_jzbz, written digit after digit such as "223" and passed to
    ''' GetParentCode and GetCodeLevel. TransferFA_Card reads whatever TransferFA_Cate left here, so
    ''' the category step has to run first, or the card step works with the initial value.
    ''' </summary>
    Private sLen As String = ""
    ''' <summary>
    ''' Schema of the account row being loaded, read by OnGetKingDeeOption on Oracle.
    ''' </summary>
    Private sLoadSchema As String = ""

#Region "初始化标准核算对象"

    ''' <summary>
    ''' Sets SQL Anywhere as the default engine and adds a file filter so a search picks data files
    ''' named user*.db. It then registers the checker entries, each a numeric code paired with a
    ''' source table name, for the check service.
    ''' </summary>
    Protected Overrides Sub Initial()

        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLAnyWhere
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "user*.db", False))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "z_projkm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "hz"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "slhz"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_dwwl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_gr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "bmhz"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_proj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "hz"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "slhz"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dwtx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_bmry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_gr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_items"))
    End Sub

    ''' <summary>
    ''' Parses the saved search parameter, written as value|engine code by InstallResults. The
    ''' engine is taken from the second part, and only for SQL Anywhere is the first part stored as
    ''' the database. An empty parameter returns False and leaves the configuration unchanged.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim b As Boolean = False
        If CurrentSearchResult.Parameter = "" Then Return b
        Dim sParams = Split(CurrentSearchResult.Parameter, "|")
        Me.CurrentMainConfig.DataBaseType = CInt(sParams(1))

        If CLng(sParams(1)) = DataProvider.DbCate.SQLAnyWhere Then
            Me.CurrentMainConfig.ConnectParamter.DataBase = sParams(0)
        End If

        b = True
        Return b
    End Function


    ''' <summary>
    ''' Looks for one installed configuration and returns at most one search entry, titled by engine
    ''' and valued server|engine code. When nothing is found the list comes back empty.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)

        Dim sEngName As String
        Dim sLocalServer As String
        Dim sRegValue As String

        Dim sTitle As String

        Dim resultData As New System.Collections.Generic.List(Of Std.SearchParameter)
        Dim sSearchParams As New ArrayList()

        sTitle = ""

        '--判断是否安装NG,SE--------'
        Dim sNGPath As String
        ' The uninstall path is reduced to its parent folder: a trailing backslash is dropped,
        ' then the last segment, so X\Y\Z\ becomes X\Y. A path with no backslash at all is treated
        ' as not installed.
        sNGPath = GetUninstallPath("NGPower_ENV", "-f")
        If Right(sNGPath, 1) = "\" Then sNGPath = Microsoft.VisualBasic.Left(sNGPath, Len(sNGPath) - 1)
        If InStr(1, sNGPath, "\") = 0 Then
            sNGPath = ""
        Else
            sNGPath = Microsoft.VisualBasic.Left(sNGPath, Len(sNGPath) - InStr(1, StrReverse(sNGPath), "\"))
        End If
        ' The engine choice comes from the VENDOR and Servername keys of the Database section in
        ' HSDW\NG.INI under that folder. Without that file no entry is returned.
        If System.IO.File.Exists(sNGPath & "\HSDW\NG.INI") = True Then
            sRegValue = ""

            '---获取默认数据库---'
            sEngName = UCase(FileOperator.ReadProFile(sNGPath & "\HSDW\NG.INI", "Database", "VENDOR"))
            sLocalServer = FileOperator.ReadProFile(sNGPath & "\HSDW\NG.INI", "Database", "Servername")

            ' Matching is by substring in the upper-cased vendor, tried in the order MSSQL,
            ' ORACLE, SYC. Any other vendor falls through to the SQL Anywhere case.
            If InStr(1, sEngName, "MSSQL") > 0 Then
                '---默认SQL Server数据库---'
                sRegValue = sLocalServer & "|" & DataProvider.DbCate.SQLServer
                sTitle = "SQL Server"
            ElseIf InStr(1, sEngName, "ORACLE") > 0 Then
                '---默认ORACLE引擎---'
                sRegValue = sLocalServer & "|" & DataProvider.DbCate.MSOracle
                sTitle = "Oracle"
            ElseIf InStr(1, sEngName, "SYC") > 0 Then
                '---默认SYBASE引擎---'
                sRegValue = sLocalServer & "|" & DataProvider.DbCate.Sybase
                sTitle = "Sybase"
            Else
                '---默认ANYWHERE 引擎下的数据---'
                If RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Software\ODBC\ODBC.INI\PUBDATA", "DatabaseName") <> "" Then
                    ' This fallback is offered only when the current user's ODBC data source
                    ' PUBDATA has a non-empty DatabaseName. The value then names PUBDATA rather
                    ' than the INI server.
                    sRegValue = "PUBDATA|" & DataProvider.DbCate.SQLAnyWhere
                    sTitle = "AnyWhere"
                End If

            End If
            ' sTitle stays empty only when the fallback found no data source, and in that case no
            ' entry is added.
            If sTitle <> "" Then
                sTitle = "新中大 NG/SE@(" & sTitle & ")"
                resultData.Add(New Std.SearchParameter(sTitle, sRegValue))
            End If
        End If

        InstallResults = resultData


    End Function


    ''' <summary>
    ''' Chooses the loader by engine. File-based engines read one data file named by the first part
    ''' of the saved parameter; server engines use OnLoadAcct in smart mode and OnLoadAcctMore
    ''' otherwise. Each loaded row becomes a FinRowItem with its own provider and the extra keys
    ''' DBType and mDBName, which the transfer methods read back later. When the loader gives
    ''' Nothing or an empty table, the function returns Nothing, not an empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        GetAccounts = Nothing
        Dim resultData As New System.Collections.Generic.List(Of Std.FinRowItem)
        Dim dtbAccount As DataTable = Nothing
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLAnyWhere Or Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSAccess Then
            dtbAccount = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
        Else

            If MyBase.AccountLoadCate = Std.StdEnum.LoadCate.Smart Then
                dtbAccount = OnLoadAcct()
            Else
                dtbAccount = OnLoadAcctMore()
            End If
        End If

        If CheckEmpty(dtbAccount) = True Then Exit Function

        For i As Integer = 0 To dtbAccount.Rows.Count - 1

            Dim rowItem As New FinRowItem()

            ' Columns are read by name, so every loader must build the same AcctData columns:
            ' ZtBh, ZtName, Database, ServerName, DBType, UID, PWD and DispName.
            Dim connItem As DataProvider = ConnectService.Instance.CreateProvider(dtbAccount.Rows(i)("DBType"), dtbAccount.Rows(i)("Database"), dtbAccount.Rows(i)("ServerName"), dtbAccount.Rows(i)("UID"), dtbAccount.Rows(i)("PWD"))
            rowItem.Code = dtbAccount.Rows(i)("ZtBh")
            rowItem.Name = dtbAccount.Rows(i)("ZtName")
            rowItem.CompanyName = dtbAccount.Rows(i)("DispName")
            rowItem.ExpPara.Add("DBType", dtbAccount.Rows(i)("DBType"))
            ' mDBName is the schema prefix fn_TBName adds on Oracle. DBType drives every engine
            ' branch in the transfer methods.
            rowItem.ExpPara.Add("mDBName", dtbAccount.Rows(i)("Database"))
            rowItem.ItemConn = connItem

            resultData.Add(rowItem)
            ' The schema must be stored before the next call, because on Oracle that call prefixes
            ' z_jzbz with it. The field is overwritten for each row.
            sLoadSchema = CStr(dtbAccount.Rows(i)("Database"))
            ' The start year, start period, current year, current period and year-end flag are
            ' written straight into the row item through ByRef arguments.
            OnGetKingDeeOption(connItem, rowItem.AcctInfo_UseYear, rowItem.AcctInfo_UseMonth, rowItem.AcctInfo_CurrentYear, rowItem.AcctInfo_CurrentMonth, rowItem.YearEnd)

        Next

        Return resultData
    End Function

    ''' <summary>
    ''' Derives the first and current period of an account set from the closing marks yj01 to yj12
    ''' in z_jzbz. It uses the provider passed in rather than the current row item. All outputs
    ''' start at zero and stay there if either query finds nothing.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, ByRef FYearEnd As Integer)
        Dim sSQL As String
        Dim i As Integer
        Dim arrData As DataTable
        arrData = New DataTable()
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        FYearEnd = 0
        Dim sJzbz As String = "z_jzbz"
        ' fn_TBName reads the current row item, not the row being loaded, so on Oracle the schema
        ' is taken from sLoadSchema instead.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSOracle Then sJzbz = sLoadSchema & "." & sJzbz

        sSQL = ""
        ' Twelve selects joined by UNION, one per yjNN column, return the distinct values of every
        ' set closing mark. UNION also removes repeats across months.
        For i = 1 To 12
            If i = 1 Then
                sSQL = "select distinct "
            Else
                sSQL += vbCrLf & " UNION "
                sSQL += vbCrLf & " select distinct "
            End If
            ' Convert style 102 renders a date as yyyy.mm.dd, so characters 1 to 4 are the year
            ' and characters 6 to 7 the month.
            sSQL = sSQL & vbCrLf & GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(i, "00") & ",102)", 1, 4)
            sSQL &= vbCrLf & " from " & sJzbz & " where yj" & Format(i, "00") & " is not null"
        Next

        ' Ordering by the text column puts the earliest year first, and both the start year and
        ' the current year take that first row.
        sSQL = sSQL & vbCrLf & " order by 1"
        db.CommandText = sSQL
        arrData = db.GetDataTable()
        If CheckEmpty(arrData) = True Then Exit Sub
        FStartYear = CInt(FormatValue(arrData.Rows(0)(0), iDataFormat.Num))
        FCurrYear = CInt(FormatValue(arrData.Rows(0)(0), iDataFormat.Num))
        sSQL = ""
        For i = 1 To 12
            If i = 1 Then
                sSQL = "select distinct "
            Else
                sSQL += vbCrLf & " UNION "
                sSQL += vbCrLf & " select distinct "
            End If
            ' Same union, now taking characters 6 to 7, the two-digit month. Zero padding makes
            ' text order match numeric order.
            sSQL = sSQL & vbCrLf & GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(i, "00") & ",102)", 6, 2)
            sSQL += vbCrLf & " from " & sJzbz & " where yj" & Format(i, "00") & " is not null"

        Next

        sSQL = sSQL & vbCrLf & " order by 1"

        arrData = New DataTable()

        db.CommandText = sSQL

        arrData = db.GetDataTable()
        If CheckEmpty(arrData) = True Then Exit Sub

        ' The first month returned is the start period, and the last month decides the current
        ' one.
        FStartPeriod = CInt(FormatValue(arrData.Rows(0)(0), iDataFormat.Num))
        ' With marks on months 01 to 05, the start is 1 and the current period 6. With 01 to 12,
        ' the year-end flag becomes 1 and the current period wraps to 1.
        If FormatValue(arrData.Rows(arrData.Rows.Count - 1)(0), iDataFormat.Num) = 12 Then
            FYearEnd = 1
            FCurrPeriod = 1


        Else
            ' Otherwise the current period is one past the last month returned.
            FCurrPeriod = FormatValue(arrData.Rows(arrData.Rows.Count - 1)(0), iDataFormat.Num) + 1
        End If


    End Sub


    ''' <summary>
    ''' Builds a one-row AcctData table for a file-based account set; an empty argument falls back
    ''' to the configured database path. For SQL Anywhere the row is added whether or not the file
    ''' exists, and only the name differs. For Access the folder must contain KM.DBF, otherwise
    ''' Nothing is returned.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim arrData As New DataTable
        Dim atblData As DataTable
        Dim rowData, rowData2 As DataRow

        OnLoadDataFile = Nothing
        atblData = New DataTable()

        atblData.TableName = "AcctData"
        atblData.Columns.Add("ZtBh")
        atblData.Columns.Add("ZtName")
        atblData.Columns.Add("Database")
        atblData.Columns.Add("ServerName")
        atblData.Columns.Add("DBType")
        atblData.Columns("DBType").DataType = GetType(DbType)
        atblData.Columns.Add("UID")
        atblData.Columns.Add("PWD")
        atblData.Columns.Add("DispName")
        If sFile = "" Then
            sFile = CurrentMainConfig.ConnectParamter.DataBase
        End If

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLAnyWhere Then
            rowData = atblData.NewRow
            rowData("ZtBh") = "0001"

            ' With an existing file, the name is the file name without extension; otherwise it is
            ' the raw string. The display name is the last four characters of the name, so
            ' user0012.db gives 0012.
            If System.IO.File.Exists(sFile) Then
                rowData("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                rowData("ServerName") = sFile
                rowData("Database") = sFile
                rowData("DBType") = CurrentMainConfig.DataBaseType
                rowData("UID") = CurrentMainConfig.ConnectParamter.User
                rowData("PWD") = CurrentMainConfig.ConnectParamter.Password
                rowData("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
                atblData.Rows.Add(rowData)
            Else
                rowData("ZtName") = sFile
                rowData("ServerName") = sFile
                rowData("Database") = sFile
                rowData("DBType") = CurrentMainConfig.DataBaseType
                rowData("UID") = CurrentMainConfig.ConnectParamter.User
                rowData("PWD") = CurrentMainConfig.ConnectParamter.Password
                rowData("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
                atblData.Rows.Add(rowData)

            End If
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSAccess Then
            ' Here sFile is a folder, checked by looking for KM.DBF inside it.
            If System.IO.File.Exists(sFile & "\KM.DBF") = False Then Exit Function
            rowData2 = atblData.NewRow
            rowData2("ZtBh") = "0001"
            rowData2("ZtName") = FileOperator.GetFileNameWOExt(sFile)
            rowData2("ServerName") = FileOperator.GetFileNameWOExt(sFile)
            rowData2("Database") = sFile
            rowData2("DBType") = CurrentMainConfig.DataBaseType
            rowData2("UID") = CurrentMainConfig.ConnectParamter.User
            rowData2("PWD") = CurrentMainConfig.ConnectParamter.Password
            rowData2("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
            atblData.Rows.Add(rowData2)
        End If
        OnLoadDataFile = atblData
    End Function

    ''' <summary>
    ''' Lists every database or schema on the server that looks like an account set, meaning a name
    ''' starting with USER that holds a user table Z_PZ01. It returns one AcctData row per match.
    ''' The table is assigned as the result early, so a server with no matches returns an empty
    ''' table, not Nothing.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim sSQL As String = ""
        Dim arrSQL As New ArrayList
        Dim atblData As New DataTable

        Dim arrData As DataTable
        Dim arrData2 As New DataTable

        atblData.TableName = "AcctData"
        atblData.Columns.Add("ZtBh")
        atblData.Columns.Add("ZtName")
        atblData.Columns.Add("Database")
        atblData.Columns.Add("ServerName")
        atblData.Columns.Add("DBType")
        atblData.Columns("DBType").DataType = GetType(DbType)
        atblData.Columns.Add("UID")
        atblData.Columns.Add("PWD")
        atblData.Columns.Add("DispName")

        Dim sAlias As String
        sAlias = ""
        OnLoadAcctMore = atblData
        Dim row As DataRow
        Dim i As Integer
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer Or CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase Then
            ' SQL Server and Sybase are queried through master. The first query finds all database
            ' names starting with USER. The second query has one union all branch per database,
            ' which returns the name only if that database's sysobjects holds user table Z_PZ01.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

            sSQL = " Select name "
            sSQL += " from sysdatabases "
            sSQL += " Where upper(name)  like 'USER%'"
            sSQL += " Order by name "
            CurrentMainConfig.MainConn.CommandText = sSQL
            arrData2 = CurrentMainConfig.MainConn.GetDataTable()
            sSQL = ""
            For i = 0 To arrData2.Rows.Count - 1
                If sSQL <> "" Then
                    sSQL &= vbCrLf & " union all "
                End If
                Dim sDBName As String = CStr(FormatValue(arrData2.Rows(i)(0), iDataFormat.Str))
                ' The name is written both as a string literal, with quotes doubled, and as a
                ' bracketed identifier, with closing brackets doubled, so each branch stays
                ' well-formed whatever the name contains.
                sSQL = sSQL & " select '" & Replace(sDBName, "'", "''") & "' n1"
                sSQL = sSQL & " from [" & Replace(sDBName, "]", "]]") & "].dbo.sysobjects "
                sSQL &= " where upper(name) ='Z_PZ01' and type ='U'"
            Next
            If sSQL <> "" Then
                sSQL &= " order by 1"
            End If
            ' No USER databases means no union branches, and the function ends with the empty
            ' table.
            If sSQL = "" Then
                Exit Function
            End If
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSOracle Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.MSOracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            ' On Oracle, one dictionary query finds the owners matching USER% that own Z_PZ01, so
            ' each such schema is one account set.
            sSQL = " select distinct OWNER "
            sSQL &= " from SYS.ALL_TABLES"
            sSQL &= " where upper(TABLE_NAME) ='Z_PZ01'"
            sSQL &= " and OWNER like 'USER%'"
            sSQL += " order by OWNER "
        End If
        CurrentMainConfig.MainConn.CommandText = sSQL
        arrData = CurrentMainConfig.MainConn.GetDataTable()
        If CheckEmpty(arrData) = True Then Exit Function
        For i = 0 To arrData.Rows.Count - 1
            row = atblData.NewRow
            ' The code is characters 5 and 6 of the name, the two after the USER prefix; USER0123
            ' gives 01.
            row("ZtBh") = Mid(FormatValue(arrData.Rows(i)(0), iDataFormat.Str), 5, 2)
            row("ZtName") = arrData.Rows(i)(0)
            row("ServerName") = CurrentMainConfig.ConnectParamter.Server
            row("Database") = arrData.Rows(i)(0)
            row("DBType") = CurrentMainConfig.DataBaseType
            row("UID") = CurrentMainConfig.ConnectParamter.User
            row("PWD") = CurrentMainConfig.ConnectParamter.Password
            row("DispName") = arrData.Rows(i)(0)
            atblData.Rows.Add(row)
        Next
        Return atblData

    End Function

    ''' <summary>
    ''' Reads account sets from the unit and year tables of the shared PUBDATA store. Each unit-year
    ''' pair is one set, stored in the database or schema named USER + unit code + year. Returns
    ''' Nothing when the server setting is empty (except on Oracle) or when the query finds no rows.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim ftbAcct As DataTable = Nothing
        Dim atblData As DataTable
        Dim rowData As DataRow
        Dim arrData2 As DataTable = Nothing

        Dim sSQL, sDBName As String
        Dim i As Integer

        OnLoadAcct = ftbAcct

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLAnyWhere Then


            If CurrentMainConfig.ConnectParamter.Server = "" Then
                Exit Function
            End If
            sDBName = CurrentMainConfig.ConnectParamter.Server

            ' For SQL Anywhere the server setting may carry extra parts after a comma, and only
            ' the text before the first comma is used as the database.
            If InStr(1, sDBName, ",") <> 0 Then
                sDBName = Microsoft.VisualBasic.Left(sDBName, InStr(1, sDBName, ",") - 1)
            End If
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sDBName, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSAccess Then

            If CurrentMainConfig.ConnectParamter.Server = "" Then
                Exit Function
            End If
            sDBName = CurrentMainConfig.ConnectParamter.Server
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sDBName, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        Else
            ' Oracle connects even with an empty server setting; the other server engines require
            ' it.
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSOracle Then

                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

            Else
                If CurrentMainConfig.ConnectParamter.Server = "" Then
                    Exit Function
                End If
                sDBName = "PUBDATA"
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            End If
        End If

        ' Columns by position: 0 unit code, 1 code|name(year), 2 unit name, 3 year, 4 the derived
        ' database name. The loop below reads them by index, so this order must stay.
        sSQL = "SELECT u.dwdm"
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSOracle Then
            sSQL &= ",u.dwdm || '|' || u.dwmc || '(' || y.year || ')'"
        Else
            sSQL &= ",u.dwdm + '|' + u.dwmc + '(' + y.year + ')'"
        End If
        sSQL &= ",u.dwmc"
        sSQL &= ",y.year"
        ' Oracle needs || for concatenation and names PUBDATA explicitly, because fn_TBName would
        ' prefix the current row item's schema. Other engines use + and plain table names.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSOracle Then
            ' For unit 001 and year yyyy, the derived name is USER001yyyy, which GetAccounts then
            ' uses as the database or schema of that set.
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
        arrData2 = CurrentMainConfig.MainConn.GetDataTable()

        atblData = New DataTable

        atblData.TableName = "AcctData"
        atblData.Columns.Add("ZtBh")
        atblData.Columns.Add("ZtName")
        atblData.Columns.Add("Database")
        atblData.Columns.Add("ServerName")
        atblData.Columns.Add("DBType")
        atblData.Columns("DBType").DataType = GetType(DbType)
        atblData.Columns.Add("UID")
        atblData.Columns.Add("PWD")
        atblData.Columns.Add("DispName")

        If CheckEmpty(arrData2) = True Then Exit Function

        For i = 0 To arrData2.Rows.Count - 1
            ' Rows with an empty unit code are skipped. ZtName gets the code|name(year) text and
            ' DispName the plain unit name.
            If FormatValue(arrData2.Rows(i)(0), iDataFormat.Str) <> "" Then
                rowData = atblData.NewRow
                rowData("ZtBh") = FormatValue(arrData2.Rows(i)(0), iDataFormat.Str)
                rowData("ZtName") = FormatValue(arrData2.Rows(i)(1), iDataFormat.Str)
                rowData("ServerName") = CurrentMainConfig.ConnectParamter.Server
                rowData("Database") = FormatValue(arrData2.Rows(i)(4), iDataFormat.Str)
                rowData("DBType") = CurrentMainConfig.DataBaseType
                rowData("UID") = CurrentMainConfig.ConnectParamter.User
                rowData("PWD") = CurrentMainConfig.ConnectParamter.Password
                rowData("DispName") = FormatValue(arrData2.Rows(i)(2), iDataFormat.Str)
                atblData.Rows.Add(rowData)
            End If
        Next
        OnLoadAcct = atblData
    End Function

    ''' <summary>
    ''' Qualifies a table name for the current row item. On Oracle it prefixes the schema stored as
    ''' mDBName, and any alias follows after a space, so ("km","k") gives km k, or &lt;schema&gt;.km
    ''' k on Oracle. It reads CurrentRowItem, so it depends on an account row being selected.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        fn_TBName = sTableName

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSOracle Then
            fn_TBName = CurrentRowItem.ExpPara("mDBName") & "." & sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string; the company name shown for each set comes from the DispName column
    ''' copied in GetAccounts.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Finds the first and last year with vouchers across the monthly tables z_pz01 to z_pz12 and
    ''' returns every year between them, gaps included. A first year Y and a last year Y+2 give Y,
    ''' Y+1 and Y+2 even if Y+1 has no vouchers.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        GetYears = Nothing
        Dim iBegYear, iEndYear, i As Integer
        Dim resultData As New System.Collections.Generic.List(Of Integer)
        Dim sSQL As String = ""
        For i = 1 To 12
            If i > 1 Then
                sSQL &= vbCrLf & " union "
            End If
            sSQL = sSQL & vbCrLf & " select distinct year(pzrq) from " & fn_TBName("z_pz" & Format(i, "00"))

        Next
        sSQL &= vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = sSQL
        Dim rst As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        ' With no vouchers, the years of the z_jzbz closing marks are used instead, taken the same
        ' way as in the period reader. When both sources are empty, the function returns Nothing.
        If CheckEmpty(rst) = True Then
            '查询年度'
            sSQL = ""
            For i = 1 To 12
                If i = 1 Then
                    sSQL = "select distinct "
                Else
                    sSQL &= vbCrLf & " UNION "
                    sSQL &= vbCrLf & " select distinct "
                End If
                sSQL = sSQL & vbCrLf & GetSQLSubString(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), "convert(varchar(10),yj" & Format(i, "00") & ",102)", 1, 4)
                sSQL &= vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"
            Next
            sSQL &= vbCrLf & " order by 1"
            CurrentRowItem.ItemConn.CommandText = sSQL
            rst = CurrentRowItem.ItemConn.GetDataTable()
            If CheckEmpty(rst) = False Then


                iBegYear = FormatValue(rst.Rows(0)(0), iDataFormat.Num)
                iEndYear = FormatValue(rst.Rows(rst.Rows.Count - 1)(0), iDataFormat.Num)

            Else
                Exit Function

            End If
        Else
            iBegYear = FormatValue(rst.Rows(0)(0), iDataFormat.Num)
            iEndYear = FormatValue(rst.Rows(rst.Rows.Count - 1)(0), iDataFormat.Num)

        End If


        If iBegYear <= iEndYear Then

            For i = iBegYear To iEndYear
                resultData.Add(i)
            Next
        End If

        GetYears = resultData

    End Function

    ''' <summary>
    ''' Returns the months that carry a closing mark in z_jzbz, one number per distinct month in
    ''' ascending order, or Nothing when no month is marked.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        GetPeriods = Nothing
        Dim i As Integer
        Dim arrData As New DataTable
        Dim resultData As New System.Collections.Generic.List(Of Integer)

        Dim sSQL As String = ""
        For i = 1 To 12
            If i = 1 Then
                sSQL = "select distinct "
            Else
                sSQL &= vbCrLf & " UNION "
                sSQL &= vbCrLf & " select distinct "
            End If
            sSQL = sSQL & vbCrLf & GetSQLSubString(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), "convert(varchar(10),yj" & Format(i, "00") & ",102)", 6, 2)
            sSQL &= vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"
        Next
        sSQL &= vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = sSQL
        arrData = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(arrData) = True Then Exit Function
        For i = 0 To arrData.Rows.Count - 1
            resultData.Add(FormatValue(arrData.Rows(i)(0), iDataFormat.Num))
        Next

        GetPeriods = resultData

    End Function

#End Region

#Region "搬迁账套信息数据"

    ''' <summary>
    ''' Passes the base class's definition SQL to the transfer object and returns its result.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        '----导入系统定义----
        Return Me.CurrentTransfer.TranData(Me.GetDefineData())
    End Function

    ''' <summary>
    ''' Period data comes from the base GetPeriodSQL in its FromDatabase mode with 0 as the second
    ''' argument, sent in a single transfer.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bResult As Boolean = False

        bResult = Me.CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.FromDatabase, 0))


        TransferPeriod = bResult
    End Function

#Region "往来单位，个人信息"

    ''' <summary>
    ''' Flattens four auxiliary lists into one item list tagged by type: C from counterparties in
    ''' dwtx, D from z_bmry, E from z_gr and P from z_items. Each item is level 1, a detail, with no
    ''' parent. Counterparty codes join the area code dqh and the unit code dwdm. Only the first
    ''' branch names its columns, which the union carries for all branches, and the result sorts by
    ''' type and then code.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        sSQL &= vbCrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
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

        ' For Access the whole statement is upper-cased, literals included, as in most transfer
        ' methods here.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns one row per type that has at least one source row, because each branch is a distinct
    ''' select of constants over its table; an empty table yields no row for its type. SQL Anywhere
    ''' gets English type names and the other engines Chinese ones, with the same codes C, D, E and
    ''' P as TransferProject.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.SQLAnyWhere Then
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

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Lists each subject in km once, grouped over a left join to z_projkm so several project links
    ''' do not repeat it. AcctCate is the first character of the code, and AcctDC comes from NG_DC.
    ''' AcctProjCount adds one for each kind of auxiliary tracking. The four type columns name those
    ''' kinds in fixed slots: C in slot 1, E in slot 2, D in slot 3 and P in slot 4.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")
        sSQL &= vbCrLf & ",k.kmmc" & AppendColName("AcctName")
        sSQL &= vbCrLf & "," & GetSQLSubString(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), "k.kmdm", 1, "1") & AppendColName("AcctCate")
        sSQL &= vbCrLf & "," & NG_DC("k") & AppendColName("AcctDC")

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
            ' On Oracle, kmxz 3 or 5 counts as counterparty and 6 as person, a bm that is neither
            ' null nor 0 adds the department, and a matched z_projkm row adds the project through
            ' max(p.dm). A subject with kmxz 3, bm 1 and one project link gives 3, with codes C,
            ' empty, D and P.
            sSQL &= vbCrLf & ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
            sSQL &= vbCrLf & "+decode(k.bm,null,0,0,0,1)"
            sSQL &= vbCrLf & "+decode(max(p.dm),null,0,1)" & AppendColName("AcctProjCount")
            sSQL &= vbCrLf & ",decode(k.kmxz,'3','C','5','C','')" & AppendColName("AcctProjTypeCode1")
            sSQL &= vbCrLf & ",decode(k.kmxz,'6','E','')" & AppendColName("AcctProjTypeCode2")
            sSQL &= vbCrLf & ",decode(k.bm,null,'',0,'','D')" & AppendColName("AcctProjTypeCode3")
            sSQL &= vbCrLf & ",decode(max(p.dm),null,'','P')" & AppendColName("AcctProjTypeCode4")

        Else

            ' GetSQLCase takes alternating condition and result strings, with an optional last
            ' default, as the decode in the Oracle branch shows. Here the counterparty test also
            ' accepts a subject referenced in z_proj; the Oracle branch has no such test.
            sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "1", "0"})
            sSQL &= vbCrLf & "+" & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"k.kmxz='6'", "1", "0"})
            sSQL &= vbCrLf & "+" & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"k.bm<>0", "1", "0"})
            ' Access uses iif over a count and the other engines a case over max; both give 1 when
            ' z_projkm has a row for the subject.
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL &= vbCrLf & "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm", "p")
                sSQL &= vbCrLf & " where p.kmdm=k.kmdm)" & AppendColName("AcctProjCount")
            Else
                sSQL &= vbCrLf & " +(case when (select max(p.dm) from " & fn_TBName("z_projkm", "p") & " where p.kmdm=k.kmdm) is null then 0 else 1 end)" & AppendColName("AcctProjCount")
            End If


            sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "'C'"}) & AppendColName("AcctProjTypeCode1")
            sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"k.kmxz='6'", "'E'"}) & AppendColName("AcctProjTypeCode2")
            sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"k.bm<>0", "'D'"}) & AppendColName("AcctProjTypeCode3")

            ' The P slot is a correlated distinct subquery that yields P when the subject has a
            ' z_projkm row.
            sSQL &= vbCrLf & ",(select distinct 'P' from " & fn_TBName("z_projkm", "p") & " where k.kmdm=p.kmdm)" & AppendColName("AcctProjTypeCode4")
        End If
        sSQL &= vbCrLf & " From " & fn_TBName("km", "k")
        sSQL &= vbCrLf & " left join "
        sSQL &= vbCrLf & fn_TBName("z_projkm", "p")
        sSQL &= vbCrLf & " on k.kmdm=p.kmdm "
        ' Every non-aggregated column used above must appear in this group by, including yefx,
        ' which NG_DC reads.
        sSQL &= vbCrLf & " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"

        sSQL &= vbCrLf & " Order by k.kmdm"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Returns an SQL expression for a subject's balance sign. yefx '1' gives 1 and '2' gives -1;
    ''' otherwise codes starting with 1 or 4 give 1 and all others -1. The optional alias gets a
    ''' dot, so "k" yields k.yefx. The balance queries multiply amounts by this sign.
    ''' </summary>
    Private Function NG_DC(Optional ByVal sAlias As String = "") As String
        If sAlias <> "" Then sAlias = sAlias & "."
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then

            Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else
            Return GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {sAlias & "yefx='1'", "1", sAlias & "yefx='2'", "-1", GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {GetSQLSubString(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), sAlias & "kmdm", 1, "1") & "= '1'", "1", GetSQLSubString(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), sAlias & "kmdm", 1, "1") & "= '4'", "1", "-1"})})

        End If
    End Function

    ''' <summary>
    ''' Reads the selected voucher classification mode from pzlx through the current row's
    ''' connection. Any exception, such as a missing table or a non-numeric value, gives 1.
    ''' TransferVoucher treats 5 as custom type names and passes every other value to NG_PZType.
    ''' </summary>
    Private Function NG_PZTypeID() As Integer
        Try
            Dim strSQL As String
            Dim rstData As New DataTable()
            Dim rst As Object = CreateObject("ADODB.Recordset")
            rst.CursorLocation = 3
            strSQL = "Select type "
            strSQL &= " From " & fn_TBName("pzlx")
            strSQL &= " Where selected = 1"
            CurrentRowItem.ItemConn.CommandText = strSQL
            Return CInt(CurrentRowItem.ItemConn.GetValue())
        Catch ex As Exception
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Builds vCase from the distinct item sequences in gz_kx that have id below 81 and a non-empty
    ''' name, pairing each seq test with its item column. Returns False when no rows come back or
    ''' when any runtime error jumps to L0; TransferWage then sends no wage SQL.
    ''' </summary>
    Private Function NG_GZ() As Boolean
        On Error GoTo L0
        Dim arrData As DataTable
        Dim sSQL As String
        Dim i, k As Integer
        NG_GZ = False
        sSQL = "select distinct seq "
        sSQL &= " from " & fn_TBName("gz_kx")
        sSQL &= " where id < 81"
        sSQL &= " and not mc is null"
        sSQL &= " and mc <> ''"
        sSQL &= " order by seq"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If
        CurrentRowItem.ItemConn.CommandText = sSQL
        arrData = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(arrData) = True Then
            Exit Function
        End If
        ' The array is cut back to one slot before refilling, so items from an earlier account set
        ' are not kept; slot 0 is overwritten by the first item.
        ReDim Preserve vCase(0)
        k = 0
        For i = 0 To arrData.Rows.Count - 1
            k = k + 1
            ' Each item takes two slots, and one extra slot at the end receives the default. With
            ' sequences 1 and 3 the array ends with upper bound 4: k.seq=1, d.item01, k.seq=3,
            ' d.item03, 0.
            ReDim Preserve vCase(k * 2)
            vCase(k * 2 - 2) = "k.seq=" & FormatValue(arrData.Rows(i)(0), iDataFormat.Str)
            ' The column name pads the sequence to two digits, so seq 3 reads column item03.
            vCase(k * 2 - 1) = "d.item" & Format(arrData.Rows(i)(0), "00")
        Next i
        vCase(k * 2) = "0"
        NG_GZ = True
        Exit Function
L0:
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the SQL that labels each voucher's type from pzlx, chosen by classification mode and
    ''' engine. The result is either one fixed label or a mapping of two or four pzlx values with a
    ''' default for any other value. SQL Anywhere gets two-letter codes and the other engines
    ''' Chinese labels. A mode outside the four cases leaves the result empty.
    ''' </summary>
    Private Function NG_PZType(ByVal iPZTypeID As Long) As String
        NG_PZType = ""

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.SQLAnyWhere Then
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
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    ' The Access variants nest iif and refer to pzlx without the p alias.
                    NG_PZType &= " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                Case eNGPzType.xianshou
                    NG_PZType &= " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                Case eNGPzType.xianyin
                    NG_PZType &= " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
            End Select
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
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

    ''' <summary>
    ''' Builds the opening balances at the start period as one union of five parts, all with the
    ''' same seven columns: subject code, four auxiliary codes in the slots TransferAccount uses,
    ''' opening amount and opening quantity. Subject totals come from hz and slhz. Counterparty,
    ''' person, department and project details each fill their own slot. The result sorts by the
    ''' code and then all four slots.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""
        Dim sJJE1 As String = ""
        Dim sSL1 As String = ""
        Dim i As Integer

        ' Months before the start period are added as debit minus credit per month. For start
        ' period 4 this appends jfe01-dfe01, jfe02-dfe02 and jfe03-dfe03; for period 1 it appends
        ' nothing.
        For i = 1 To (CurrentRowItem.BegPeriod - 1)
            sJJE1 &= " + " & N2Z("h.jfe" & Format(i, "00"), "0") & " - " & N2Z("h.dfe" & Format(i, "00"), "0")
            sSL1 &= " + " & N2Z("s.ssl" & Format(i, "00"), "0") & " - " & N2Z("s.fsl" & Format(i, "00"), "0")
        Next
        sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")
        For i = 1 To 4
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
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then

            ' The opening amount is the year-opening balance, signed by its mark jhd, plus jlje
            ' minus dlje and the earlier months, all multiplied by the subject's sign. The
            ' quantity follows the same pattern with sf and the slhz columns, with no direction
            ' sign.
            sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sJJE1 & ") *" & NG_DC("k") & AppendColName("BegBal")
            sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sSL1 & ")" & AppendColName("BegQty")
        Else
            sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * " & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"h.jhd='1'", "1", "-1"}) & " + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sJJE1 & ") *" & NG_DC("k") & AppendColName("BegBal")
            sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * " & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"s.sf=1", "1", "-1"}) & " + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sSL1 & ")" & AppendColName("BegQty")
        End If
        sSQL &= vbCrLf & " from "
        ' Only subjects with an hz row appear, while the quantity table is optional. The
        ' parentheses around the first join keep the nested join accepted by Access.
        sSQL &= vbCrLf & " (" & fn_TBName("km", "k")
        sSQL &= vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
        sSQL &= vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"


        '----数量往来核算--------------------------------------'
        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Counterparty details fill slot 1 with area plus unit code and slot 3 with the department
        ' bmry. Amounts sum debit minus credit of detail rows before the start month, times the
        ' subject sign.
        sSQL &= vbCrLf & " SELECT k.kmdm"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
            sSQL &= vbCrLf & ",d.dqh||d.dwdm"
        Else
            sSQL &= vbCrLf & ",d.dqh+d.dwdm"
        End If
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.bmry"
        sSQL &= vbCrLf & ",''"

        sSQL &= vbCrLf & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL &= vbCrLf & ",0"
        Else
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                ' The quantity counts as positive when the detail has no debit amount and negative
                ' otherwise; Access gets 0.
                sSQL &= vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                sSQL &= vbCrLf & ",sum(" & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"d.j is null", "1", " -1"}) & " * d.sl)"
            End If
        End If

        sSQL &= vbCrLf & " from " & fn_TBName("z_dwwl", "d")
        sSQL &= vbCrLf & "," & fn_TBName("km", "k")
        sSQL &= vbCrLf & " where (k.kmxz='3' or k.kmxz='5')"
        sSQL &= vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
        sSQL &= vbCrLf & " and k.kmdm=d.kmdm"
        sSQL &= vbCrLf & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"

        '----数量个人核算--------------------------------------'
        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Person details from z_grwl fill slot 2 with the person and slot 3 with the department
        ' looked up in z_gr, for kmxz 6 subjects only.
        sSQL &= vbCrLf & " SELECT k.kmdm"

        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.xm"
        sSQL &= vbCrLf & ",e.bmry"
        sSQL &= vbCrLf & ",''"

        sSQL &= vbCrLf & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL &= vbCrLf & ",0"
        Else
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                sSQL &= vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
            Else
                sSQL &= vbCrLf & ",sum(" & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"d.j is null", "1", " -1"}) & " * d.sl)"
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

        '----自定义核算,项目核算--------------------------------------'
        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Department balances from bmhz fill slot 3 for subjects flagged bm=1 that are not
        ' counterparty or person subjects. The opening is built like the subject-level part, from
        ' that table's own columns.
        sSQL &= vbCrLf & " SELECT d.kmdm"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.dm"
        sSQL &= vbCrLf & ",''"

        ' The month sums are rebuilt because this part reads bmhz under alias d instead of hz and
        ' slhz.
        sJJE1 = ""
        sSL1 = ""
        For i = 1 To (CurrentRowItem.BegPeriod - 1)
            sJJE1 &= " + " & N2Z("d.jfe" & Format(i, "00"), "0") & " - " & N2Z("d.dfe" & Format(i, "00"), "0")
            sSL1 &= " + " & N2Z("d.ssl" & Format(i, "00"), "0") & " - " & N2Z("d.fsl" & Format(i, "00"), "0")
        Next

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
            sSQL &= vbCrLf & ",(" & N2Z("d.ncye", "0") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje", "0") & " - " & N2Z("d.dlje", "0") & sJJE1 & ") *" & NG_DC("k") & ""
            sSQL &= vbCrLf & ",(" & N2Z("d.ncjcsl", "0") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl", "0") & " - " & N2Z("d.fljsl", "0") & sSL1 & ")"
        Else

            sSQL &= vbCrLf & ",(" & N2Z("d.ncye", "0") & " * " & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"d.jhd='1'", "1", "-1"}) & " + " & N2Z("d.jlje", "0") & " - " & N2Z("d.dlje", "0") & sJJE1 & ") *" & NG_DC("k")
            sSQL &= vbCrLf & ",(" & N2Z("d.ncjcsl", "0") & " * " & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"k.sf=1", "1", "-1"}) & " + " & N2Z("d.sljsl", "0") & " - " & N2Z("d.fljsl", "0") & sSL1 & ")"
        End If
        sSQL &= vbCrLf & " from " & fn_TBName("bmhz", "d")
        sSQL &= vbCrLf & "," & fn_TBName("km", "k")
        sSQL &= vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSQL &= vbCrLf & " and k.bm=1"
        sSQL &= vbCrLf & " and k.kmdm=d.kmdm"


        '----部门核算无末级-------------------------------------------
        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf

        ' Project details from z_proj fill slot 4 for the remaining subjects without department
        ' tracking. They are summed over entries dated before the first day of the start period in
        ' the selected year.
        sSQL &= vbCrLf & " SELECT k.kmdm"

        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",d.dm"

        sSQL &= vbCrLf & ",sum((" & N2Z("d.j", "0") & " - " & N2Z("d.d", "0") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
            sSQL &= vbCrLf & ",sum(decode(d.j,null,1,-1) * d.sl)"
        Else
            sSQL &= vbCrLf & ",sum(" & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"d.j is null", "1", " -1"}) & " * d.sl)"

        End If
        sSQL &= vbCrLf & " from " & fn_TBName("z_proj", "d")
        sSQL &= vbCrLf & "," & fn_TBName("km", "k")
        sSQL &= vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSQL &= vbCrLf & " and (k.bm<>1 or k.bm is null)"
        ' The cut-off date is written per engine: TO_DATE on Oracle, CDate on Access, and a
        ' literal from GetBegDate elsewhere.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
            sSQL &= vbCrLf & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL &= vbCrLf & " and d.pzrq < CDate('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "')"
        Else
            sSQL &= vbCrLf & " and d.pzrq < '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1) & "'"
        End If

        sSQL &= vbCrLf & " and k.kmdm=d.kmdm"
        sSQL &= vbCrLf & " group by k.kmdm,d.dm"

        sSQL &= vbCrLf & vbCrLf & " Order By 1"

        ' Appends ,2 ,3 ,4 ,5, so the order is by position 1 to 5: the subject and the four
        ' auxiliary slots.
        For i = 1 To 4
            sSQL &= vbCrLf & "," & (i + 1)
        Next

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If


        Return Me.CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' Wraps a field in the engine's null replacement through GetSQLIsNull. The fallback is SQL
    ''' text, so it can be another column, as in N2Z("p.proj", "x.proj").
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return GetSQLIsNull(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' This sends one query per period, each with its own opening balance and that month's
    ''' movement. The function returns False as soon as one TranData call fails.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""
        Dim sJJE, sWBJE, sJJEbg, sWBJEbg As String
        Dim sJJE1, sSL1 As String
        Dim i, k As Integer

        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            sSQL = "SELECT k.kmdm " & AppendColName("Code")
            sSQL &= vbCrLf & "," & i & AppendColName("IntPeriod")

            sWBJE = ""
            sJJE = ""
            sJJE1 = ""
            sSL1 = ""
            sWBJEbg = ""
            sJJEbg = ""

            ' For period 3 the opening adds months 01 and 02. The period's own debit and credit
            ' come from jfe03 and dfe03, and its quantities from ssl03 and fsl03.
            For k = 1 To ((i - 1))
                sJJE1 &= " + " & N2Z("h.jfe" & Format(k, "00"), "0") & " - " & N2Z("h.dfe" & Format(k, "00"), "0")
                sSL1 &= " + " & N2Z("s.ssl" & Format(k, "00"), "0") & " - " & N2Z("s.fsl" & Format(k, "00"), "0")
            Next
            ' Whatever their names suggest, sJJEbg and sJJE hold this period's debit and credit
            ' amounts, and sWBJEbg and sWBJE its in and out quantities. None of them is multiplied
            ' by the NG_DC sign.
            sJJEbg = N2Z("h.jfe" & Format(i, "00"), "0")
            sJJE = N2Z("h.dfe" & Format(i, "00"), "0")
            sWBJEbg = N2Z("s.ssl" & Format(i, "00"), "0")
            sWBJE = N2Z("s.fsl" & Format(i, "00"), "0")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then

                sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sJJE1 & ") *" & NG_DC("k") & AppendColName("BegBal")
                sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sSL1 & ")" & AppendColName("BegQty")

            Else
                sSQL &= vbCrLf & ",(" & N2Z("h.ncye", "0") & " * " & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"h.jhd='1'", "1", "-1"}) & " + " & N2Z("h.jlje", "0") & " - " & N2Z("h.dlje", "0") & sJJE1 & ") *" & NG_DC("k") & AppendColName("BegBal")
                sSQL &= vbCrLf & ",(" & N2Z("s.ncjcsl", "0") & " * " & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"s.sf=1", "1", "-1"}) & " + " & N2Z("s.sljsl", "0") & " - " & N2Z("s.fljsl", "0") & sSL1 & ")" & AppendColName("BegQty")

            End If
            sSQL &= vbCrLf & "," & sJJEbg & AppendColName("DebitBal")
            sSQL &= vbCrLf & "," & sJJE & AppendColName("CreditBal")
            sSQL &= vbCrLf & "," & sWBJEbg & AppendColName("DebitQty")
            sSQL &= vbCrLf & "," & sWBJE & AppendColName("CreditQty")

            sSQL &= vbCrLf & " from "
            sSQL &= vbCrLf & " (" & fn_TBName("km", "k")
            sSQL &= vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
            sSQL &= vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

            sSQL &= vbCrLf & vbCrLf & " Order By 1"

            If Not Me.CurrentTransfer.TranData(sSQL) Then Return False
        Next
        Return True
    End Function
#End Region

#Region "转入凭证数据"

    ''' <summary>
    ''' Unions the monthly voucher tables for the chosen periods, one branch per month reading
    ''' z_pzNN, with the period number as a constant column. Each line gets its type label, group
    ''' number, attachments, subject, four auxiliary codes, summary, amounts, quantities, maker and
    ''' line ids. Outside Access, lines are outer-joined to z_pzxm on number, type, id2 and month.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim iPZType As Integer
        '----凭证表ment--'
        Dim iPeriod As Integer
        Dim sSQL As String = ""
        ' The mode is read once and applies to every month's branch.
        iPZType = NG_PZTypeID() '----判断凭证分类方式

        sSQL = ""
        For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            If iPeriod > CurrentRowItem.BegPeriod Then
                sSQL &= vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            End If

            sSQL &= vbCrLf & " Select NULL" & AppendColName("Flag")
            sSQL &= vbCrLf & ",p.pzrq" & AppendColName("MakeDate")
            sSQL &= vbCrLf & "," & iPeriod & AppendColName("IntPeriod")
            ' Access gets an empty type column and no z_pzxm join, so its linked-id column is the
            ' constant 0.
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then

                sSQL &= vbCrLf & ",''"
            Else
                ' Mode 5 takes the type name from pzlxzdy by code: the Oracle branch joins it as
                ' t, the others use a correlated subquery.
                If (iPZType <> 5) Then
                    sSQL &= vbCrLf & "," & NG_PZType(iPZType)
                Else
                    If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                        sSQL &= vbCrLf & ",t.mc"
                    Else
                        sSQL &= vbCrLf & ",(select mc from " & fn_TBName("pzlxzdy") & " where dm=p.pzlx)"
                    End If
                End If
            End If

            '----凭证字---------------------'
            sSQL &= vbCrLf & AppendColName("VchGroup")
            sSQL &= vbCrLf & " ,p.pzh" & AppendColName("GroupNum")
            sSQL &= vbCrLf & " ,p.fj" & AppendColName("AttachmentCount")
            '----会计科目代码复合字段变换（include科目关联项目信息）-------------------'
            sSQL &= vbCrLf & " ,p.kmdm" & AppendColName("AcctCode")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                sSQL &= vbCrLf & " ,p.dqh || p.dwdm"
            Else
                sSQL &= vbCrLf & " ,p.dqh + p.dwdm"
            End If
            sSQL &= vbCrLf & AppendColName("ProjCode1")
            sSQL &= vbCrLf & " ,p.lxr" & AppendColName("ProjCode2")
            sSQL &= vbCrLf & " ,p.bmry" & AppendColName("ProjCode3")

            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.MSAccess Then
                ' The voucher line's own project wins and the linked project fills in when it is
                ' null. The amounts do the reverse, preferring the z_pzxm values.
                sSQL &= vbCrLf & " ," & N2Z("p.proj", "x.proj")
            Else
                sSQL &= vbCrLf & " ,p.proj"
            End If
            sSQL &= vbCrLf & AppendColName("ProjCode4")

            sSQL &= vbCrLf & " ,p.zy" & AppendColName("Summary")

            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.MSAccess Then
                sSQL &= vbCrLf & " ," & N2Z("x.j", "p.j") & AppendColName("DebitBal")
                sSQL &= vbCrLf & " ," & N2Z("x.d", "p.d") & AppendColName("CreditBal")
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                    ' The quantity goes to the side that carries an amount: a line with a debit
                    ' amount reports it as debit quantity, a line with a credit amount as credit
                    ' quantity.
                    sSQL &= vbCrLf & " ,decode(p.j,null,0,p.sl)" & AppendColName("DebitQty")
                    sSQL &= vbCrLf & " ,decode(p.d,null,0,p.sl)" & AppendColName("CreditQty")
                Else
                    sSQL &= vbCrLf & " ," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"p.j is null", "0", "p.sl"}) & AppendColName("DebitQty")
                    sSQL &= vbCrLf & " ," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"p.d is null", "0", "p.sl"}) & AppendColName("CreditQty")

                End If
            Else

                sSQL &= vbCrLf & " ,p.j" & AppendColName("DebitBal")
                sSQL &= vbCrLf & " ,p.d" & AppendColName("CreditBal")
                sSQL &= vbCrLf & " ," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"p.j is null", "0", "p.sl"}) & AppendColName("DebitQty")
                sSQL &= vbCrLf & " ," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"p.d is null", "0", "p.sl"}) & AppendColName("CreditQty")


            End If
            '----取制单人名称----*'
            sSQL &= vbCrLf & " ,p.zdy" & AppendColName("MakeUser")
            '----取凭证行id-------------------------'
            sSQL &= vbCrLf & " ,p.id"
            '则取@凭证行信息表id----------------*'
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.MSAccess Then
                sSQL &= vbCrLf & " ,x.id"
            Else
                sSQL &= vbCrLf & " ,0"
            End If


            sSQL &= vbCrLf & " From " & fn_TBName("z_pz" & Format(iPeriod, "00"), "p")

            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.MSAccess Then
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                    sSQL &= vbCrLf & "," & fn_TBName("z_pzxm", "x")
                    sSQL &= vbCrLf & "," & fn_TBName("pzlxzdy", "t")
                    ' Oracle writes the outer join with (+) markers, including on the month
                    ' constant, so unmatched lines keep nulls for x. The pzlxzdy join is added on
                    ' Oracle in every mode.
                    sSQL &= vbCrLf & " where p.pzh=x.pzh(+)"
                    sSQL &= vbCrLf & " and p.pzlx=x.pzlx(+)"
                    sSQL &= vbCrLf & " and p.id2=x.id2(+)"
                    sSQL &= vbCrLf & " and x.mon(+)=" & iPeriod
                    sSQL &= vbCrLf & " and p.pzlx=t.dm(+)"
                Else

                    sSQL &= vbCrLf & " left join " & fn_TBName("z_pzxm", "x")
                    sSQL &= vbCrLf & " on p.pzh=x.pzh"
                    sSQL &= vbCrLf & " and p.pzlx=x.pzlx"
                    sSQL &= vbCrLf & " and p.id2=x.id2"
                    sSQL &= vbCrLf & " and x.mon=" & iPeriod
                End If
            End If
        Next

        ' By position: date, type label, group number, then line id and linked id, both
        ' descending. Every branch must keep its 19 columns in this order.
        sSQL &= vbCrLf & " order by 2,4,5,18 desc,19 desc"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

#End Region

#Region "转入 存货资料"

    ''' <summary>
    ''' Sends inventory categories from kc_chlb as a flat list of level-1 detail entries. fn_Check
    ''' probes the table first; when it is missing, TranData receives an empty SQL string.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""

        If Me.fn_Check(fn_TBName("kc_chlb"), "*") Then
            sSQL = "SELECT dm" & AppendColName("ICCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICName")
            sSQL &= vbCrLf & ",''" & AppendColName("ICParent")
            sSQL &= vbCrLf & ",1" & AppendColName("ICLevel")
            sSQL &= vbCrLf & ",1" & AppendColName("ICIsDetail")
            sSQL &= vbCrLf & " From " & fn_TBName("kc_chlb")
            sSQL &= vbCrLf & " Order by dm"
        End If

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Uses the same kc_chlb rows as TransferICCate, here as inventory types.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""
        If Me.fn_Check(fn_TBName("kc_chlb"), "*") Then

            sSQL = "SELECT dm" & AppendColName("ICTypeCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICTypeName")
            sSQL &= vbCrLf & " From " & fn_TBName("kc_chlb")
            sSQL &= vbCrLf & " Order by dm"
        End If
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Lists items from kc_dm rows with ckdm '00' and islb 0, using chlb as both category and type
    ''' code; sale and buy prices are fixed at 0.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""

        If Me.fn_Check(fn_TBName("kc_dm"), "*") Then
            sSQL = "SELECT dm" & AppendColName("ICItemCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICItemName")
            sSQL &= vbCrLf & ",chlb" & AppendColName("ICCateCode")
            sSQL &= vbCrLf & ",chlb" & AppendColName("ICTypeCode")
            sSQL &= vbCrLf & ",gg" & AppendColName("ICItemModel")
            sSQL &= vbCrLf & ",dw" & AppendColName("ICItemUnit")
            sSQL &= vbCrLf & ",dj_j" & AppendColName("PlanPrice")
            sSQL &= vbCrLf & ",0" & AppendColName("SalePrice")
            sSQL &= vbCrLf & ",0" & AppendColName("BuyPrice")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                ' ffid maps to the price flag as 1→1, 2→3, 4→2, 5→4 and 7→6, with any other value
                ' giving 2.
                sSQL &= vbCrLf & ",decode(ffid,1,1,2,3,4,2,5,4,7,6,2)"
            Else
                sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"ffid = 1", "1", "ffid = 2", "3", "ffid = 4", "2", "ffid = 5", "4", "ffid = 7", "6", "2"})
            End If
            sSQL &= vbCrLf & AppendColName("PriceFlag")
            sSQL &= vbCrLf & " FROM " & fn_TBName("kc_dm")
            sSQL &= vbCrLf & " where ckdm='00'"
            sSQL &= vbCrLf & " and islb=0 "
            sSQL &= vbCrLf & " Order by dm "
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL = UCase(sSQL)
            End If

        End If
        Return Me.CurrentTransfer.TranData(sSQL)


    End Function

    ''' <summary>
    ''' Warehouses from kc_ck, leaving out code '00', which the item and balance queries use as
    ''' their ckdm filter.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""
        If Me.fn_Check(fn_TBName("kc_ck"), "*") Then
            sSQL = "SELECT dm" & AppendColName("ICStockCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICStockName")
            sSQL &= vbCrLf & " FROM " & fn_TBName("kc_ck")
            sSQL &= vbCrLf & " Where dm<>'00' "
            sSQL &= vbCrLf & " Order by dm"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL = UCase(sSQL)
            End If
        End If
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Builds business types as two ranges: codes from kc_ly prefixed 01 with flag 0, and codes
    ''' from kc_yt prefixed 02 with flag 1. TransferICList builds its type codes with the same
    ''' prefixes, so the two must agree. Only kc_yt is probed before the query.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""

        If Me.fn_Check(fn_TBName("kc_yt"), "*") Then


            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                sSQL = "Select '01' || dm"
            Else
                sSQL = "Select '01' + dm"
            End If
            sSQL &= vbCrLf & AppendColName("ICBussCode")
            sSQL &= vbCrLf & ",mc" & AppendColName("ICBussName")
            sSQL &= vbCrLf & ",0" & AppendColName("ICBussTypeFlag")
            sSQL &= vbCrLf & " from " & fn_TBName("kc_ly")

            sSQL &= vbCrLf & " union all"

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                sSQL &= vbCrLf & " Select '02' || dm"
            Else
                sSQL &= vbCrLf & " Select '02' + dm"
            End If
            sSQL &= vbCrLf & ",mc"
            sSQL &= vbCrLf & ",1"
            sSQL &= vbCrLf & " from " & fn_TBName("kc_yt")

            sSQL &= vbCrLf & " order by 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL = UCase(sSQL)
            End If
        End If

        Return Me.CurrentTransfer.TranData(sSQL)


    End Function

    ''' <summary>
    ''' Builds one branch per period k for every kc_dm row with ckdm '00' and islb 0. Each branch
    ''' gives opening, movement, closing and, for ffid 1, difference columns, while the cumulative
    ''' columns are fixed at 0. Month columns here have no zero padding, as in ssl3.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        '-----存货余额--------------------------'
        Dim sSQL As String = ""
        Dim i, k As Integer

        If Me.fn_Check(fn_TBName("kc_dm"), "*") Then
            For k = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
                If k > CurrentRowItem.BegPeriod Then
                    sSQL &= vbCrLf & vbCrLf & " union all " & vbCrLf
                End If
                Dim sSL1, sJJE1, sJJE As String
                ' Openings start from the year-opening value plus the sljsl/fljsl or jje/dje
                ' adjustments, and add in minus out for each earlier month. For k=3 the quantity
                ' is ncjcsl+sljsl-fljsl+ssl1-fsl1+ssl2-fsl2. sJJE does the same with the _j
                ' columns.
                sSL1 = N2Z("ncjcsl", "0") & "+" & N2Z("sljsl", "0") & "-" & N2Z("fljsl", "0")
                sJJE1 = N2Z("ncye", "0") & "+" & N2Z("jje", "0") & "-" & N2Z("dje", "0")
                sJJE = N2Z("ncye_j", "0") & "+" & N2Z("jje_j", "0") & "-" & N2Z("dje_j", "0")

                For i = 1 To (k - 1)
                    sSL1 &= "+" & N2Z("ssl" & i, "0") & "-" & N2Z("fsl" & i, "0")
                    sJJE1 &= "+" & N2Z("jje" & i, "0") & "-" & N2Z("dje" & i, "0")
                    sJJE &= "+" & N2Z("jje_j" & i, "0") & "-" & N2Z("dje_j" & i, "0")
                Next
                sSL1 = "(" & sSL1 & ")"
                sJJE1 = "(" & sJJE1 & ")"
                sJJE = "(" & sJJE & ")"

                Dim sCRSL As String = "0"
                Dim sCRJE As String = "0"
                Dim sQBSL As String = "0"
                Dim sQJSL As String = "0"
                Dim sQBJE As String = "0"
                Dim sQJJE As String = "0"
                For i = 1 To k
                    sCRSL = sCRSL & "+" & N2Z("ssl" & i, "0")
                    sQJSL = sQJSL & "+" & N2Z("fsl" & i, "0")

                    sCRJE = sCRJE & "+" & N2Z("jje" & i, "0")
                    sQBJE = sQBJE & "+" & N2Z("dje" & i, "0")

                    sQJJE = sQJJE & "+" & N2Z("jje" & i, "0") & "-" & N2Z("jje_j" & i, "0")
                    sQBSL = sQBSL & "+" & N2Z("dje" & i, "0") & "-" & N2Z("dje_j" & i, "0")
                Next
                sCRSL = "(" & sCRSL & ")"
                sCRJE = "(" & sCRJE & ")"
                sQJSL = "(" & sQJSL & ")"
                sQBJE = "(" & sQBJE & ")"
                sQJJE = "(" & sQJJE & ")"
                sQBSL = "(" & sQBSL & ")"


                sSQL &= vbCrLf & "SELECT " & k & AppendColName("ICBalPeriod")
                sSQL &= vbCrLf & ",dm" & AppendColName("ICItemCode")

                '----起初数量-----------------------------------------'
                sSQL &= vbCrLf & "" & vbCrLf & "," & sSL1 & AppendColName("ICBegQty")
                '----起初金额-----------------------------------------'
                sSQL &= vbCrLf & "" & vbCrLf & "," & sJJE1 & AppendColName("ICBegBal")
                '----------累计数量-----------------------------------------'
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecQty")
                '----------累计金额-----------------------------------------'
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecBal")
                '----------累计数量-----------------------------------------'
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendQty")
                '----------累计金额-----------------------------------------'
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendBal")

                '----本期数量-----------------------------------------'
                sSQL &= vbCrLf & "" & vbCrLf & ",ssl" & k & AppendColName("ICRecQty")
                '----本期金额-----------------------------------------'
                sSQL &= vbCrLf & ",jje" & k & AppendColName("ICRecBal")
                '----------本期数量-----------------------------------------'
                sSQL &= vbCrLf & ",fsl" & k & AppendColName("ICSendQty")
                '----本期金额-----------------------------------------'
                sSQL &= vbCrLf & ",dje" & k & AppendColName("ICSendBal")
                '----结存数量-----------------------------------------'
                sSQL &= vbCrLf & "" & vbCrLf & "," & sSL1 & "+" & N2Z("ssl" & k, "0") & "-" & N2Z("fsl" & k, "0") & AppendColName("ICEndQty")
                '----结存金额-----------------------------------------'
                sSQL &= vbCrLf & "" & vbCrLf & "," & sJJE1 & "+" & N2Z("jje" & k, "0") & "-" & N2Z("dje" & k, "0") & AppendColName("ICEndBal")

                '----差异金额-----------------------------------------'
                If Me.CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                    ' For ffid 1 the difference is the actual amount minus the _j amount. At
                    ' opening it uses the two running totals; for receipts and issues it uses this
                    ' month's jje/jje_j and dje/dje_j. At closing it is the opening difference
                    ' plus the receipt difference minus the issue difference. Other items get 0.
                    sSQL &= vbCrLf & "" & vbCrLf & ",decode(ffid,1," & sJJE1 & "-" & sJJE & ",0)" & AppendColName("ICBegDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                    sSQL &= vbCrLf & "" & vbCrLf & ",decode(ffid,1," & N2Z("jje" & k, "0") & "-" & N2Z("jje_j" & k, "0") & ",0)" & AppendColName("ICRecDiff")
                    sSQL &= vbCrLf & "" & vbCrLf & ",decode(ffid,1," & N2Z("dje" & k, "0") & "-" & N2Z("dje_j" & k, "0") & ",0)" & AppendColName("ICSendDiff")
                    sSQL &= vbCrLf & "" & vbCrLf & ",decode(ffid,1," & sJJE1 & "-" & sJJE & "+(" & N2Z("jje" & k, "0") & "-" & N2Z("jje_j" & k, "0") & ")-(" & N2Z("dje" & k, "0") & "-" & N2Z("dje_j" & k, "0") & "),0)" & AppendColName("ICEndDiff")
                Else
                    ' Same values as the Oracle branch with the test inverted: ffid<>1 gives 0 and
                    ' every other row the difference.
                    sSQL &= vbCrLf & "" & vbCrLf & "," & GetSQLCase(Me.CurrentRowItem.ExpPara("DBType"), New String() {"ffid<>1", "0", sJJE1 & "-" & sJJE}) & AppendColName("ICBegDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                    sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                    sSQL &= vbCrLf & "" & vbCrLf & "," & GetSQLCase(Me.CurrentRowItem.ExpPara("DBType"), New String() {"ffid<>1", "0", N2Z("jje" & k, "0") & "-" & N2Z("jje_j" & k, "0")}) & AppendColName("ICRecDiff")
                    sSQL &= vbCrLf & "" & vbCrLf & "," & GetSQLCase(Me.CurrentRowItem.ExpPara("DBType"), New String() {"ffid<>1", "0", N2Z("dje" & k, "0") & "-" & N2Z("dje_j" & k, "0")}) & AppendColName("ICSendDiff")
                    sSQL &= vbCrLf & "" & vbCrLf & "," & GetSQLCase(Me.CurrentRowItem.ExpPara("DBType"), New String() {"ffid<>1", "0", sJJE1 & "-" & sJJE & "+(" & N2Z("jje" & k, "0") & "-" & N2Z("jje_j" & k, "0") & ")-(" & N2Z("dje" & k, "0") & "-" & N2Z("dje_j" & k, "0") & ")"}) & AppendColName("ICEndDiff")

                End If

                '----查询数据---------------'
                sSQL &= vbCrLf & vbCrLf & " FROM " & fn_TBName("kc_dm")
                sSQL &= vbCrLf & " WHERE ckdm='00' "
                sSQL &= vbCrLf & " and islb=0"

            Next
            sSQL &= vbCrLf & " ORDER BY 1,2"

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL = UCase(sSQL)
            End If
        End If

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Unions the inventory documents of each period. Headers in kc_dj are joined to lines in
    ''' kc_mxNN on type and number, and the counterparty name is added from dwtx. If any of the
    ''' three tables is missing for a period, the method stops at once and sends an empty SQL
    ''' string, dropping the branches already built.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""
        Dim iPeriod As Integer

        sSQL = ""

        For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If iPeriod > CurrentRowItem.BegPeriod Then
                sSQL &= vbCrLf & vbCrLf & " union all " & vbCrLf
            End If

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                sSQL &= vbCrLf & "SELECT " & iPeriod & " * 1000000 - TO_NUMBER(b.id) + 1"
            ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL &= vbCrLf & "SELECT " & iPeriod & " * 1000000 - CLng(b.id) + 1"
            Else
                sSQL &= vbCrLf & "SELECT " & iPeriod & " * 1000000 - Convert(int,b.id) + 1"
            End If '----明细号-------------'
            sSQL &= vbCrLf & AppendColName("ICListID")

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                ' The type code is 01 plus the source code for pzlx '1', and 02 plus the use code
                ' otherwise, matching TransferICBussType.
                sSQL &= vbCrLf & ",decode(m.pzlx,'1','01'||m.lydm,'02'||m.ytdm)"
            Else
                sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"m.pzlx='1'", "'01'+m.lydm", "'02'+m.ytdm"})
            End If
            sSQL &= vbCrLf & AppendColName("ICTypeCode")


            '主表----------------'
            sSQL &= vbCrLf & ",m.ckpzh" & AppendColName("ICListNo")
            sSQL &= vbCrLf & ",m.pzrq" & AppendColName("ICListDate")
            '----出货仓库代码----'
            sSQL &= vbCrLf & ",m.ckdm" & AppendColName("ICStockCode")
            '----入货仓库代码----' 
            sSQL &= vbCrLf & ",'' " & AppendColName("ICSendStockCode")

            '----收发单位名称--'
            sSQL &= vbCrLf & ",c.dwmc" & AppendColName("ICCustomName")
            sSQL &= vbCrLf & ",b.dm" & AppendColName("ICItemCode")

            '----存货单价存贮-'
            sSQL &= vbCrLf & ",b.dj" & AppendColName("ICPrice")
            '----存货数量存贮-'
            sSQL &= vbCrLf & ",b.sl" & AppendColName("ICQty")
            '----存货金额存贮-'
            sSQL &= vbCrLf & ",b.je" & AppendColName("ICAmount")
            '----计算价格存贮-'
            sSQL &= vbCrLf & ",b.dj_j" & AppendColName("ICPlanPrice")
            '----计算金额存贮-'
            sSQL &= vbCrLf & ",b.je_j" & AppendColName("ICPlanAmount")
            '----摘要存贮-'
            sSQL &= vbCrLf & ",m.note" & AppendColName("ICSummary")
            '----制单人存贮-'
            sSQL &= vbCrLf & ",m.jzy" & AppendColName("ICMaker")
            '----实际月份存贮-'
            sSQL &= vbCrLf & ",m.smon"

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                If Me.fn_Check(fn_TBName("kc_dj"), "*") And Me.fn_Check(fn_TBName("kc_mx" & Format(iPeriod, "00"), "b"), "*") And Me.fn_Check(fn_TBName("dwtx", "c"), "*") Then
                    sSQL &= vbCrLf & " FROM (" & fn_TBName("kc_dj") & " m"
                    sSQL &= vbCrLf & "  inner join " & fn_TBName("kc_mx" & Format(iPeriod, "00"), "b") & " on m.pzlx = b.pzlx and m.pzh = b.pzh"
                    sSQL &= vbCrLf & ") left join " & fn_TBName("dwtx", "c") & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    ' Access filters the header month in the where clause. Other engines put the
                    ' month in the join conditions and keep only headers with jzbz=1.
                    sSQL &= vbCrLf & " where m.smon = '" & Format(iPeriod, "00") & "'"
                Else
                    Return Me.CurrentTransfer.TranData("")
                End If
            Else
                If (Me.fn_Check(fn_TBName("kc_dj"), "*") And Me.fn_Check(fn_TBName("kc_mx" & Format(iPeriod, "00"), "b"), "*") And Me.fn_Check(fn_TBName("dwtx", "c"), "*")) Then
                    sSQL &= vbCrLf & " FROM " & fn_TBName("kc_dj") & " m"
                    sSQL &= vbCrLf & " inner join " & fn_TBName("kc_mx" & Format(iPeriod, "00"), "b")
                    sSQL &= vbCrLf & " on m.pzlx = b.pzlx and m.pzh = b.pzh "
                    sSQL &= vbCrLf & " and m.smon = '" & Format(iPeriod, "00") & "'"
                    sSQL &= vbCrLf & " left join " & fn_TBName("dwtx", "c")
                    sSQL &= vbCrLf & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    sSQL &= vbCrLf & " and m.smon = '" & Format(iPeriod, "00") & "'"
                    sSQL &= vbCrLf & " where m.jzbz=1 "

                Else
                    Return Me.CurrentTransfer.TranData("")
                End If
            End If
        Next
        ' By position: month smon, document number, type code, then list id.
        sSQL &= vbCrLf & " Order By 16,3,2,1 "
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If

        Return Me.CurrentTransfer.TranData(sSQL)


    End Function

    ''' <summary>
    ''' No purchase documents are read; the transfer object receives an empty statement.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' No sale documents are read; the transfer object receives an empty statement.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

#End Region

#Region "工资数据"

    ''' <summary>
    ''' Produces one row per employee, month and wage item. gz_data rows are crossed with the gz_kx
    ''' items of the same month, and the item value is picked from the data column matching the
    ''' item's seq. The method needs gz_data, gz_class and gz_kx to be present and NG_GZ to succeed;
    ''' otherwise an empty statement is sent.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""
        If (Me.fn_Check(fn_TBName("gz_data", "d"), "*") And Me.fn_Check(fn_TBName("gz_class", "c"), "*") And Me.fn_Check(fn_TBName("gz_kx", "k"), "*")) Then
            If Me.NG_GZ() = True Then
                Dim i As Double
                Dim iMax As Double

                sSQL = "select d.mon" & AppendColName("WageMonth")

                sSQL &= vbCrLf & ",d.numb" & AppendColName("UserCode")
                sSQL &= vbCrLf & ",d.name" & AppendColName("UserName")
                sSQL &= vbCrLf & ",c.classname" & AppendColName("UserType")
                sSQL &= vbCrLf & ",1" & AppendColName("HasTax")
                sSQL &= vbCrLf & ",k.mc" & AppendColName("ItemName")

                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                    sSQL &= vbCrLf & ",decode(k.seq"

                    ' Oracle gets decode(k.seq, n, d.itemNN, ..., 0). Each number is read back
                    ' from the last two characters of its column name, so d.item03 gives 3, and
                    ' iMax, half the upper bound, is the number of items.
                    iMax = UBound(vCase) / 2
                    For i = 0 To iMax - 1
                        sSQL &= vbCrLf & "," & Val(Right(vCase(i * 2 + 1), 2)) & "," & vCase(i * 2 + 1)
                    Next
                    sSQL &= vbCrLf & ",0)" & AppendColName("ItemValue") '项目值

                Else
                    ' Elsewhere vCase is passed whole, and its trailing 0 becomes the default.
                    sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), vCase) & AppendColName("ItemValue")

                End If
                sSQL &= vbCrLf & " from " & fn_TBName("gz_data", "d")
                sSQL &= vbCrLf & " ," & fn_TBName("gz_class", "c")
                sSQL &= vbCrLf & " ," & fn_TBName("gz_kx", "k")
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then

                    ' d.mon is text, converted to a number to match k.mon. The period range below
                    ' compares it as two-digit text, as in '03' to '06'.
                    sSQL &= vbCrLf & " where TO_NUMBER(d.mon)=k.mon"
                Else
                    If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                        sSQL &= vbCrLf & " where CLng(d.mon)=k.mon"
                    Else
                        sSQL &= vbCrLf & " where convert(int,d.mon)=k.mon"
                    End If
                End If
                sSQL &= vbCrLf & " and d.classdm=c.classdm"
                sSQL &= vbCrLf & " and k.id < 81"
                sSQL &= vbCrLf & " and not k.mc is null"
                sSQL &= vbCrLf & " and d.mon between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
                ' Ordered by month, employee code, name, class and tax flag, then item sequence.
                sSQL &= vbCrLf & " order by 1,2,3,4,5,k.seq"

                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                    sSQL = UCase(sSQL)

                End If

            End If
        End If
        Return Me.CurrentTransfer.TranData(sSQL)


    End Function


#End Region

#Region "固定资产数据"

    ''' <summary>
    ''' Works in two steps: read the code segment lengths from gd_jzbz row id 1, then list
    ''' categories from gd_kp rows with islb 1, using those lengths to derive parent and level. The
    ''' lengths are kept in fields for TransferFA_Card.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        Dim rst As New DataTable()

        Dim j As Integer

        If Me.fn_Check(fn_TBName("gd_jzbz"), "*") Then
            sSQL = "select * "
            sSQL &= vbCrLf & " from " & fn_TBName("gd_jzbz", "z")
            sSQL &= vbCrLf & " where z.id = 1"

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL = UCase(sSQL)
            End If

            CurrentRowItem.ItemConn.CommandText = sSQL
            rst = CurrentRowItem.ItemConn.GetDataTable()
            If IsNothing(rst) = False AndAlso rst.Rows.Count <> 0 Then
                iMaxLen = 0
                iMaxLevel = 1
                sLen = ""
                ' len1 to len10 are read from the last returned row until the first zero, so
                ' lengths 2, 2, 3, 0 give sLen "223", iMaxLevel 3 and iMaxLen 7. When no row comes
                ' back, the fields keep their earlier values.
                For j = 1 To 10
                    If FormatValue(rst.Rows(rst.Rows.Count - 1)("len" & j), iDataFormat.Num) = 0 Then
                        Exit For
                    End If
                    sLen = sLen & FormatValue(rst.Rows(rst.Rows.Count - 1)("len" & j), iDataFormat.Num)
                    iMaxLevel = j
                    iMaxLen = iMaxLen + FormatValue(rst.Rows(rst.Rows.Count - 1)("len" & j), iDataFormat.Num)
                Next j
            End If

        End If

        If Me.fn_Check(fn_TBName("gd_jzbz"), "*") Then
            sSQL = "select d.dm" & AppendColName("FACode")
            sSQL &= vbCrLf & ",d.mc" & AppendColName("FAName")
            sSQL &= vbCrLf & "," & GetParentCode(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), "d.dm", sLen, "") & AppendColName("FAParent")
            sSQL &= vbCrLf & "," & GetCodeLevel(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), "d.dm", sLen, "") & AppendColName("FALevel")
            ' A category counts as a detail when at most one category row has its code as a
            ' prefix, which is the row itself. Code 01 with 0101 under it counts 2 and gives 0.
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL &= vbCrLf & ",(select iif(count(*)>1,0,1) "
            Else
                sSQL &= vbCrLf & ",(select case when count(*)>1 then 0 else 1 end "
            End If
            sSQL &= vbCrLf & " from " & fn_TBName("gd_kp")
            sSQL &= vbCrLf & " where islb = 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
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

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Lists cards, meaning gd_kp rows with islb 0, joined to their depreciation method in gd_zjff.
    ''' The category is the parent code of the card code under sLen, and the useful life is yj_years
    ''' × 12 months. The rate is yjcz/yz, or 0 when yz is 0.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""
        If (Me.fn_Check(fn_TBName("gd_jzbz"), "*") And Me.fn_Check(fn_TBName("gd_zjff"), "*")) Then

            sSQL = "select " & GetParentCode(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), "c.dm", sLen, "") & AppendColName("FACate")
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

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSOracle Then
                sSQL &= vbCrLf & ",decode(c.yz,0,0,c.yjcz/c.yz)"
            Else
                sSQL &= vbCrLf & "," & GetSQLCase(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), New String() {"c.yz=0", "0", "c.yjcz/c.yz"})
            End If
            sSQL &= vbCrLf & AppendColName("FARate")
            sSQL &= vbCrLf & " from " & fn_TBName("gd_kp", "c")
            sSQL &= vbCrLf & " ," & fn_TBName("gd_zjff", "z")
            sSQL &= vbCrLf & " where c.zj = z.id"
            sSQL &= vbCrLf & " and c.islb = 0"
            sSQL &= vbCrLf & " order by 1,2"

        Else
            sSQL = ""

        End If
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
            sSQL = UCase(sSQL)
        End If
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Reads gd_mx entries with gdyy 11 in the selected period range, sorted by period and then
    ''' card; both group columns are left empty.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        If Me.fn_Check(fn_TBName("gd_mx"), "*") Then
            sSQL = "select MON" & AppendColName("FAPeriod")
            sSQL &= vbCrLf & ",DT" & AppendColName("FADate")
            sSQL &= vbCrLf & ",DM" & AppendColName("FACardNo")
            sSQL &= vbCrLf & ",ZJ_YZ" & AppendColName("FABegOrgValue")
            sSQL &= vbCrLf & ",ZJ_YZJL" & AppendColName("FACurRate")
            sSQL &= vbCrLf & ",ZJ" & AppendColName("FACurDepr")
            sSQL &= vbCrLf & ",''" & AppendColName("FAGroup")
            sSQL &= vbCrLf & ",''" & AppendColName("FAGroupNum")
            sSQL &= vbCrLf & " from " & fn_TBName("gd_mx")
            sSQL &= vbCrLf & " where gdyy=11"
            sSQL &= vbCrLf & " and MON between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod

            sSQL &= vbCrLf & " order by 1,3"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSAccess Then
                sSQL = UCase(sSQL)
            End If
        Else
            sSQL = ""
        End If
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function
#End Region

    ''' <summary>
    ''' Probes a table by running select &lt;field&gt; from &lt;table&gt; on the current row's
    ''' connection, and counts it as present when Execute returns an empty string. Callers pass
    ''' fn_TBName output, so any alias is part of the table text. The command text is replaced, so
    ''' each later query sets its own before running.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        Dim sSQL As String
        Dim bExist As Boolean = False

        sSQL = " select " & sField & " from " & sTable
        CurrentRowItem.ItemConn.CommandText = sSQL

        bExist = CurrentRowItem.ItemConn.Execute() = ""
        Return bExist

    End Function

#End Region
End Class
