' Connects a ledger and inventory database to the LibFinCollect framework and turns its tables
' into SQL text for CurrentTransfer.TranData. InstallResults reads a root folder from the registry
' and an ini file under it, and builds a "server|DbCate" search parameter. AutoGet and GetAccounts
' split that parameter again. GetAccounts resolves it through OnLoadDataFile or OnLoadAcct into
' account-set rows, and each row gets its own provider, ItemConn. GetYears, GetPeriods and the
' Transfer methods then query that ItemConn. They filter by SqlCode and by CurrentRowItem's year
' and periods, and pick the SQL dialect from ExpPara("DBType") and from
' CurrentMainConfig.DataBaseType through fn_TBName and m_DBName.
Imports Core
Imports Core.DataProvider
Imports Core.SQLOperator
Imports Std

Public Class Grandi6AnyWhere
    Inherits LibFinCollect

    ''' <summary>
    ''' Holds the schema prefix that fn_TBName puts before table names on Oracle. OnLoadAcct sets it
    ''' to a fixed schema name when DataBaseType is DbCate.Oracle and to "" otherwise, so OnLoadAcct
    ''' should run before any Oracle query is built.
    ''' </summary>
    Private m_DBName As String '根据DBType，所选择不同的账套库（数据库）

    ''' <summary>
    ''' Registers the defaults for this source: DbCate.I6 as the database type, a *.DB file filter
    ''' for picking a data file, and the checkers. Each Checker pairs a numeric code with one table
    ''' name. A code can appear with several tables, and a table with several codes.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' This is only the starting type. AutoGet replaces it with the type carried in the chosen
        ' search parameter.
        Me.CurrentMainConfig.DataBaseType = DbCate.I6
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("I6数据文件 (*.DB)", "*.DB", False))

        '总帐检查器
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "fg_acco"))
        ' Code 105 is paired here with seven tables: fg_acco, gl_quan, cu_total, ve_total,
        ' gl_indi, gl_dept and gl_proj. Six of these are read by TransferBalance, together with
        ' gl_acco under code 110.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fg_acco"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_quan"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_total"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_total"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_indi"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dept"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_proj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fg_acco"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_acco"))
        ' accper is the period table that GetYears, GetPeriods and TransferPeriod read.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "accper"))
        ' Codes 108 and 109 each cover the same five tables, customfile, supplyfile, employee,
        ' dept and fg_item. These are the five sources that TransferProject and
        ' TransferProjectType join with UNION ALL.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "customfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "supplyfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "employee"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dept"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "fg_item"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "customfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "supplyfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "employee"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "dept"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "fg_item"))
        ' Registers the bare name gl_trn. TransferVoucher reads the per-period tables gl_trn01,
        ' gl_trn02 and so on, built from this name.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_trn"))

        '供应链检查器
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "prdclass"))
        ' The inventory checkers follow the IC transfers. 201 prdclass feeds TransferICCate, 202
        ' itemtype TransferICType, and 203 itemdata with msunit TransferICItem. 204 transtype
        ' feeds TransferICBussType and 205 warehouse TransferICStock. 206 covers the three tables
        ' joined in TransferICBal, and 207 the four tables of TransferICList.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "itemtype"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "itemdata"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "msunit"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "warehouse"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "transtype"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ec_invtory"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "itemdata"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "warehouse"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billhead"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billbody"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "itemdata"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "enterprise"))
    End Sub

    ''' <summary>
    ''' Applies a stored search parameter of the form "&lt;server or file&gt;|&lt;numeric
    ''' DbCate&gt;", as InstallResults builds it. With an empty parameter it returns at once and
    ''' changes nothing. Otherwise it sets DataBaseType from the second field and, for DbCate.I6,
    ''' copies the first field into ConnectParamter.DataBase, which OnLoadDataFile falls back on.
    ''' The return value stays False on both paths.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        AutoGet = False
        If Me.CurrentSearchResult.Parameter = "" Then
            Exit Function
        End If
        Dim sPara As Object
        ' The parameter must contain "|". Without it, Split yields a single element and sPara(1)
        ' on the next line throws.
        sPara = Split(Me.CurrentSearchResult.Parameter, "|")
        ' sPara(1) is the digit text of a DbCate value. InstallResults concatenates the enum into
        ' a string, so for example the digits of DbCate.I6 arrive here and are converted back to
        ' the numeric type by implicit conversion.
        Me.CurrentMainConfig.DataBaseType = sPara(1)

        ' For DbCate.I6 the first field becomes the database setting. When it holds the server
        ' name that InstallResults writes, OnLoadDataFile later sends the lookup to OnLoadAcct.
        If CLng(sPara(1)) = DbCate.I6 Then
            Me.CurrentMainConfig.ConnectParamter.DataBase = sPara(0)
        End If
    End Function

    ''' <summary>
    ''' Looks for the installation root under HKEY_LOCAL_MACHINE, first under the client key and
    ''' then under the middle-tier server key, and reads DBcnt\Database.ini under that root. It
    ''' returns a list with at most one entry, and the list is empty when the ini file does not
    ''' exist.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        InstallResults = Nothing
        Dim alResults As New List(Of SearchParameter)
        Dim sDBKey As String = ""
        Dim sRoot As String
        sRoot = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\i6Client", "Root")
        ' The server key is only tried when the client lookup returns an empty string.
        If sRoot = "" Then
            sRoot = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\i6MidServer", "Root")

        End If
        ' Example: a root of D:\App gives D:\App\DBcnt\Database.ini. If both lookups are empty the
        ' path becomes "\DBcnt\Database.ini", and File.Exists checks that path instead.
        sDBKey = sRoot & "\DBcnt\Database.ini"
        If System.IO.File.Exists(sDBKey) = True Then
            Dim sDBDisplay As String
            sDBDisplay = "i6-URP国际版"

            Dim sSvrName, sDBName, sDBType, sVendor As String
            sSvrName = "" : sDBName = "" : sDBType = "" : sVendor = ""
            sDBName = Extend.FileOperator.ReadProFile(sDBKey, "Database", "Fullname")
            sSvrName = ""
            ' Only the first three letters of the upper-cased Vendor entry in the [Database]
            ' section are compared. For example, "asa" followed by any version text becomes "ASA".
            sVendor = Left(UCase(Extend.FileOperator.ReadProFile(sDBKey, "Database", "Vendor")), 3)
            ' Only "ASA" fills in a server name and a parameter. For any other vendor, sDBType
            ' stays "" while the display text is still added below, so that entry carries an empty
            ' parameter and AutoGet returns on it without changes.
            Select Case sVendor
                Case "ASA"
                    ' The display text becomes the base label, then "@(", then the framework's
                    ' display name for DbCate.I6, then ")".
                    sDBDisplay += "@" & "(" & GetDatabaseDisplayName(DbCate.I6) & ")"
                    sSvrName = "NGSOFT"
                    ' Builds the "<server>|<DbCate digits>" parameter that AutoGet and GetAccounts
                    ' split on "|". The fixed server name stored here is the value that
                    ' OnLoadDataFile routes to OnLoadAcct.
                    sDBType = (sSvrName & "|" & DbCate.I6) 'DBType
            End Select
            If sDBDisplay <> "" Then
                alResults.Add(New Std.SearchParameter(sDBDisplay, sDBType))
            End If
        End If
        Return alResults
    End Function


    ''' <summary>
    ''' Builds the list of account sets to choose from. For DbCate.I6 it passes the first field of
    ''' the search parameter to OnLoadDataFile. Each returned row becomes a FinRowItem with its own
    ''' connection. For any other database type, or when the table is Nothing or empty, it returns
    ''' Nothing instead of an empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of FinRowItem)
        GetAccounts = Nothing
        Dim alResults As New List(Of FinRowItem)
        Dim dt As DataTable = Nothing
        If Me.CurrentMainConfig.DataBaseType = DbCate.I6 Then
            dt = OnLoadDataFile(Split(Me.CurrentSearchResult.Parameter, "|")(0))
        End If
        If Common.CheckEmpty(dt) Then Exit Function

        For i As Integer = 0 To dt.Rows.Count - 1
            Dim row As New FinRowItem
            row.Code = dt.Rows(i).Item("ZtBh")
            row.Name = dt.Rows(i).Item("ZtName")
            row.CompanyName = dt.Rows(i).Item("DispName")
            ' ExpPara("DBType") is the key every Transfer method reads to choose the SQL dialect
            ' for GetSQLCase, GetSQLIsNull, GetSQLSubString and the outer-join style in
            ' TransferVoucher. It has to be set on every row.
            row.ExpPara.Add("DBType", dt.Rows(i).Item("DBType"))

            ' Each account set gets its own provider, built from that row's DBType, Database,
            ' ServerName, UID and PWD. GetYears, GetPeriods and the Transfer methods run on this
            ' ItemConn, not on MainConn.
            row.ItemConn = Core.ConnectService.Instance.CreateProvider(dt.Rows(i).Item("DBType"), dt.Rows(i).Item("Database"), dt.Rows(i).Item("ServerName"), dt.Rows(i).Item("UID"), dt.Rows(i).Item("PWD"))
            alResults.Add(row)
        Next
        Return alResults
    End Function

    ''' <summary>
    ''' Turns a file path or server name into a DataTable with the column layout GetAccounts reads
    ''' by name: ZtBh, ZtName, Database, ServerName, DBType, UID, PWD and DispName. An empty
    ''' argument falls back to ConnectParamter.DataBase. The fixed server name hands off to
    ''' OnLoadAcct, which can return Nothing. An existing file, or any other text, gives exactly one
    ''' row.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtResult As New DataTable

        OnLoadDataFile = Nothing
        Dim dtAcct As DataTable
        dtAcct = New DataTable
        dtAcct.TableName = "FileData"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        ' The DataType of DBType is set right after the column is added and before any row exists,
        ' because a DataTable does not allow a column's type to change once it holds data.
        dtAcct.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtAcct.Columns.Add("UID")
        dtAcct.Columns.Add("PWD")
        dtAcct.Columns.Add("DispName")


        If sFile = "" Then sFile = Me.CurrentMainConfig.ConnectParamter.DataBase
        ' UCase makes the match case-insensitive. This value names the central server written by
        ' InstallResults rather than a data file, so the account sets are read from its user
        ' tables.
        If UCase(sFile) = "NGSOFT" Then
            OnLoadDataFile = OnLoadAcct()
            Exit Function
        End If

        If System.IO.File.Exists(sFile) Then
            Dim newrow As DataRow = dtAcct.NewRow

            ' For an existing file, code, name and display text come from GetFileNameWOExt of the
            ' path. ServerName and Database keep the full path, which CreateProvider later
            ' receives. User and password come from ConnectParamter.
            newrow("ZtBh") = Extend.FileOperator.GetFileNameWOExt(sFile)
            newrow("ZtName") = Extend.FileOperator.GetFileNameWOExt(sFile)
            newrow("ServerName") = sFile
            newrow("Database") = sFile
            newrow("DBType") = Me.CurrentMainConfig.DataBaseType
            newrow("UID") = Me.CurrentMainConfig.ConnectParamter.User
            newrow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
            newrow("DispName") = Extend.FileOperator.GetFileNameWOExt(sFile)

            dtAcct.Rows.Add(newrow)
        Else
            ' When no file exists at that path, the raw string is used unchanged in every text
            ' column. GetAccounts still builds a provider for this row.
            Dim newrow As DataRow = dtAcct.NewRow

            newrow("ZtBh") = sFile
            newrow("ZtName") = sFile
            newrow("ServerName") = sFile
            newrow("Database") = sFile
            newrow("DBType") = Me.CurrentMainConfig.DataBaseType
            newrow("UID") = Me.CurrentMainConfig.ConnectParamter.User
            newrow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
            newrow("DispName") = sFile

            dtAcct.Rows.Add(newrow)
        End If


        OnLoadDataFile = dtAcct
    End Function

    ''' <summary>
    ''' Builds an account-set table with the same column layout as OnLoadDataFile. It runs the text
    ''' in sSql on MainConn and takes column 0 of each result row as code, name, database and
    ''' display text. Server, user, password and type come from the current configuration. When the
    ''' result has no rows it shows an information message and returns the table without rows.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable

        Dim mydt As DataTable
        Dim dtAcct As New DataTable
        Dim dtResult As New DataTable
        Dim alAccts As New ArrayList
        Dim sAcct As String
        Dim dtView As DataTable
        Dim sSql As String = ""
        dtAcct.TableName = "AcctMoreData"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtAcct.Columns.Add("UID")
        dtAcct.Columns.Add("PWD")
        dtAcct.Columns.Add("DispName")

        '取新中大帐套
        '读取有效的中大帐套
        sAcct = ""

        ' dtView and dtAcct refer to the same DataTable object, so the rows added to dtAcct below
        ' are part of the table returned at the end.
        dtView = dtAcct
        Me.CurrentMainConfig.MainConn.CommandText = sSql
        mydt = Me.CurrentMainConfig.MainConn.GetDataTable()
        If mydt.Rows.Count > 0 Then
            For i As Integer = 0 To mydt.Rows.Count - 1
                Dim newrow As DataRow = dtAcct.NewRow
                newrow("ZtBh") = mydt.Rows(i).Item(0)
                newrow("ZtName") = mydt.Rows(i).Item(0)
                newrow("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
                newrow("Database") = mydt.Rows(i).Item(0)
                newrow("DBType") = Me.CurrentMainConfig.DataBaseType
                newrow("UID") = Me.CurrentMainConfig.ConnectParamter.User
                newrow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                newrow("DispName") = mydt.Rows(i).Item(0)

                dtAcct.Rows.Add(newrow)
            Next
        Else
            Common.MsgBox("无新中大帐套！", MsgBoxStyle.Information, "")
        End If
        Return dtView
    End Function

    ''' <summary>
    ''' Lists account sets from the central server. It first points MainConn at a fixed database on
    ''' ConnectParamter's server with the configured user and password. It then joins ngusers to
    ''' ngyeardb and reads distinct user code, name and database name. Each non-blank code becomes a
    ''' row in a "CorpData" table. When the query returns nothing, the result is Nothing rather than
    ''' an empty table.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim dt, dtView As DataTable '中大总账库帐套列表
        Dim sZtBh, sZtName, sFilter, sDBName As String
        Dim dtAcct As New DataTable
        OnLoadAcct = Nothing
        dtView = Nothing

        ' Both branches pass the same arguments, because the first branch runs only when
        ' DataBaseType is already DbCate.Oracle.
        If Me.CurrentMainConfig.DataBaseType = DbCate.Oracle Then
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DbCate.Oracle, "NGSoft", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        Else
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "NGSoft", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        End If

        ' This sets m_DBName before the first fn_TBName call below, so Oracle table names in this
        ' query and in every later query get the schema prefix.
        m_DBName = IIf(Me.CurrentMainConfig.DataBaseType = DbCate.Oracle, "NGSoft", "")

        sFilter = "SELECT distinct u.ucode"
        sFilter = sFilter & ",u.uname"
        sFilter = sFilter & ",u.dbname"
        ' fn_TBName gives "ngusers u" on non-Oracle types and "<m_DBName>.ngusers u" on Oracle.
        ' The join with ngyeardb keeps only users that have at least one year database row.
        sFilter = sFilter & " FROM " & fn_TBName("ngusers", "u")
        sFilter = sFilter & "," & fn_TBName("ngyeardb", "y")
        ' DISTINCT: an account set with several ngyeardb rows appears once, not once per year.
        sFilter = sFilter & " WHERE u.ucode = y.ucode "
        sFilter = sFilter & " ORDER BY u.ucode"
        Me.CurrentMainConfig.MainConn.CommandText = sFilter
        ' The result columns are read by position below: 0 is ucode, 1 is uname and 2 is dbname.
        dt = Me.CurrentMainConfig.MainConn.GetDataTable

        dtAcct = New DataTable
        dtAcct.TableName = "CorpData"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtAcct.Columns.Add("UID")
        dtAcct.Columns.Add("PWD")
        dtAcct.Columns.Add("DispName")

        ' An empty or missing result leaves the return value Nothing, not the prepared empty
        ' table. GetAccounts treats both the same way through CheckEmpty.
        If Common.CheckEmpty(dt) Then Exit Function

        For i As Integer = 0 To dt.Rows.Count - 1
            ' Rows whose formatted code is an empty string are skipped, so the output can have
            ' fewer rows than the query returned.
            If Common.FormatValue(dt.Rows(i).Item(0)) <> "" Then
                Dim newrow As DataRow = dtAcct.NewRow
                sZtBh = Common.FormatValue(dt.Rows(i).Item(0))
                sZtName = Common.FormatValue(dt.Rows(i).Item(1))
                sDBName = Common.FormatValue(dt.Rows(i).Item(2))

                newrow("ZtBh") = sZtBh
                newrow("ZtName") = sZtName
                ' Every account set shares the configured server, user and password, and only
                ' Database differs: it is each user's own dbname.
                newrow("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
                newrow("Database") = sDBName
                newrow("DBType") = Me.CurrentMainConfig.DataBaseType
                newrow("UID") = Me.CurrentMainConfig.ConnectParamter.User
                newrow("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                newrow("DispName") = sZtName

                dtAcct.Rows.Add(newrow)
            End If


        Next

        OnLoadAcct = dtAcct
    End Function

    ''' <summary>
    ''' Qualifies a table name for the current DataBaseType and can append an alias. Examples:
    ''' ("fg_acco","g") gives "fg_acco g" on SQL Server, and with m_DBName set to S on Oracle it
    ''' gives "S.fg_acco g". An empty alias adds nothing, so ("accper","") gives "accper" or
    ''' "S.accper".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        fn_TBName = IIf(Me.CurrentMainConfig.DataBaseType = DbCate.Oracle, m_DBName & "." & sTableName, sTableName)

        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Doubles each single quote in the current account code so it can be placed inside the '...'
    ''' literals of the ocode filters. For example, A'1 becomes A''1. Every ocode condition in this
    ''' class is built with this function.
    ''' </summary>
    Private Function SqlCode() As String
        Return Replace(CurrentRowItem.Code, "'", "''")
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every integer year from the smallest to the largest distinct non-empty uyear in
    ''' accper, including years that have no accper rows. For example, stored years 2019 and 2021
    ''' give 2019, 2020 and 2021. The query's ORDER BY makes row 0 the minimum and the last row the
    ''' maximum. An empty result returns Nothing.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        GetYears = Nothing
        Dim alResult As New List(Of Integer)

        Dim sSql As String, dt As DataTable = Nothing
        sSql = "select distinct uyear "
        sSql += ControlChars.CrLf & " from " & fn_TBName("accper", "")
        sSql += ControlChars.CrLf & " where uyear<>''"
        sSql += ControlChars.CrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(dt) Then Exit Function
        Dim min As Integer = CInt(dt.Rows(0).Item(0))
        Dim max As Integer = CInt(dt.Rows(dt.Rows.Count - 1).Item(0))
        For i As Integer = min To max Step 1
            alResult.Add(i)
        Next
        Return alResult
    End Function

    ''' <summary>
    ''' Returns the accper values for CurrentRowItem.BegYear in ascending order, one entry per row.
    ''' The year is inserted without quotes, for example "where uyear= 2020", while the other
    ''' queries quote Year. An empty result returns Nothing instead of an empty list.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        GetPeriods = Nothing
        Dim sSql As String
        Dim dt As DataTable = Nothing
        Dim alResult As New List(Of Integer)
        sSql = "select accper "
        sSql += " from " & fn_TBName("accper", "")
        sSql += " where uyear= " & CurrentRowItem.BegYear
        sSql += " order by accper"

        CurrentRowItem.ItemConn.CommandText = sSql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(dt) Then Exit Function

        For i As Integer = 0 To dt.Rows.Count - 1 Step 1
            ' Each cell is an Object, and the implicit conversion to Integer happens when it is
            ' added to the List(Of Integer).
            alResult.Add(dt.Rows(i).Item(0))
        Next

        Return alResult
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    ''' <summary>
    ''' Sends one row per accper of CurrentRowItem.Year, with the period number and its begin and
    ''' end dates under the IntPeriod, StartPeriod and EndPeriod names produced by AppendColName.
    ''' The rows are ordered by period.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        Dim sSql As String
        sSql = ""
        sSql = "SELECT accper" & AppendColName("IntPeriod")
        sSql += ControlChars.NewLine & ",begindt" & AppendColName("StartPeriod")
        sSql += ControlChars.NewLine & ",enddt " & AppendColName("EndPeriod")
        sSql += ControlChars.NewLine & " FROM " & fn_TBName("accper", "")
        sSql += ControlChars.NewLine & " Where uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " ORDER BY accper"
        Return CurrentTransfer.TranData(sSql)
    End Function


    ''' <summary>
    ''' Sends every auxiliary item as a flat list with a one-letter type code. Customers from
    ''' customfile are C, suppliers from supplyfile S, employees E, departments D and fg_item
    ''' projects P. Each item has parent '', level 1 and the detail flag 1. The same letters and
    ''' order are used by TransferProjectType, the type columns of TransferAccount, and the five
    ''' code slots of TransferBalance and TransferVoucher.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSql As String = ""
        ' Only the first SELECT carries AppendColName aliases. In a UNION ALL the output column
        ' names come from the first branch, so the later branches only need matching column counts
        ' and positions.
        sSql += ControlChars.CrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")
        sSql += ControlChars.CrLf & ",compno" & AppendColName("ProjCode")
        sSql += ControlChars.CrLf & ",compname" & AppendColName("ProjName")
        sSql += ControlChars.CrLf & ",''" & AppendColName("ProjParentCode")
        sSql += ControlChars.CrLf & ",1" & AppendColName("ProjLevel")
        sSql += ControlChars.CrLf & ",1" & AppendColName("ProjIsDetail")
        sSql += ControlChars.CrLf & " FROM " & fn_TBName("customfile", "")
        sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
        sSql += ControlChars.CrLf & " union all"
        sSql += ControlChars.CrLf & " SELECT 'S'"
        sSql += ControlChars.CrLf & ",compno"
        sSql += ControlChars.CrLf & ",compname"
        sSql += ControlChars.CrLf & ",''"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & " FROM " & fn_TBName("supplyfile", "")
        sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
        sSql += ControlChars.CrLf & " union all"
        sSql += ControlChars.CrLf & " SELECT 'E'"
        sSql += ControlChars.CrLf & ",empno"
        sSql += ControlChars.CrLf & ",lastname"
        sSql += ControlChars.CrLf & ",''"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & " from " & fn_TBName("employee", "")
        sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
        sSql += ControlChars.CrLf & " union all"
        sSql += ControlChars.CrLf & " SELECT 'D'"
        sSql += ControlChars.CrLf & ",deptno"
        sSql += ControlChars.CrLf & ",deptname"
        sSql += ControlChars.CrLf & ",''"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & " from " & fn_TBName("dept", "")
        sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
        sSql += ControlChars.CrLf & " union all"
        sSql += ControlChars.CrLf & " SELECT 'P'"
        sSql += ControlChars.CrLf & ",proj_code"
        sSql += ControlChars.CrLf & ",proj_name"
        sSql += ControlChars.CrLf & ",''"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & ",1"
        sSql += ControlChars.CrLf & " from " & fn_TBName("fg_item", "")
        sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
        ' Sorts by type letter and then by item code, so the rows come out as C, D, E, P, S
        ' groups.
        sSql += ControlChars.CrLf & " order by 1,2"
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row for each auxiliary type that has at least one row in its table for the current
    ''' account code. Each branch is SELECT DISTINCT over constants, so many rows give one type row
    ''' and zero rows give none. The codes are the same in both branches; only the names differ,
    ''' English for DbCate.I6 and Chinese for other types.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""
        If CurrentRowItem.ExpPara("DBType") = DbCate.I6 Then
            sSql = ""
            sSql += ControlChars.CrLf & " SELECT distinct 'C','Customer'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("customfile", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'S','Supplier'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("supplyfile", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'E','Employee'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("employee", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'D','Department'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("dept", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'P','Project'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("fg_item", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " order by 1"
        Else
            sSql = ""
            sSql += ControlChars.CrLf & " SELECT distinct 'C','客户核算'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("customfile", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'S','供应商核算'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("supplyfile", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'E','人员核算'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("employee", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'D','部门核算'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("dept", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " union all"
            sSql += ControlChars.CrLf & " SELECT distinct 'P','项目核算'"
            sSql += ControlChars.CrLf & " from " & fn_TBName("fg_item", "")
            sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
            sSql += ControlChars.CrLf & " order by 1"
        End If
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row per fg_acco account of the current code. The columns are code, name, first
    ''' character of the code, balance direction and the number of auxiliary dimensions, followed by
    ''' five type columns in the C, S, E, D, P order. Example: ac_bala '1', ac_char '3', ac_dept '1'
    ''' and ac_proj '0' give direction 1, count 2, and type columns 'C', NULL, NULL, 'D', NULL.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT ac_code"
        sSql += ControlChars.CrLf & ",ac_name"
        sSql += ControlChars.CrLf & "," & GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "ac_code", 1, 1)

        ' The direction is 1 when ac_bala is '1' and -1 for every other value, including NULL,
        ' because the CASE falls to its else branch.
        sSql += ControlChars.CrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_bala='1'", "1", "-1")
        ' These five CASE terms are added into one column. ac_char holds one value per row, so at
        ' most one of the three ac_char terms is 1, and the count runs from 0 to 3.
        sSql += ControlChars.CrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "1", "0")
        sSql += ControlChars.CrLf & "+" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "1", "0")
        sSql += ControlChars.CrLf & "+" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "1", "0")


        sSql += ControlChars.CrLf & "+" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "1", "0")
        sSql += ControlChars.CrLf & "+" & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "1", "0")

        ' One column per type, always in the order C, S, E, D, P, so each letter sits in the slot
        ' that matches ProjCode1 to ProjCode5 in TransferVoucher.
        sSql += ControlChars.CrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "'C'", "NULL")
        sSql += ControlChars.CrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "'S'", "NULL")
        sSql += ControlChars.CrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "'E'", "NULL")
        sSql += ControlChars.CrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "'D'", "NULL")
        sSql += ControlChars.CrLf & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "'P'", "NULL")
        sSql += ControlChars.CrLf & " From " & fn_TBName("fg_acco", "")
        sSql += ControlChars.CrLf & " where ocode = '" & SqlCode() & "'"
        sSql += ControlChars.CrLf & " Order by ac_code"
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends opening balances for the start of BegPeriod in CurrentRowItem.Year. The first branch
    ''' gives one summed row per account from gl_acco, with empty auxiliary slots. The five branches
    ''' after it give detail rows from cu_total, ve_total, gl_indi, gl_dept and gl_proj, with the
    ''' code in slot 1, 2, 3, 4, or 4 and 5. Each balance is the opening amount plus de_sum minus
    ''' cr_sum, plus the debit and credit of periods 1 to BegPeriod-1. It is multiplied by 1 or -1
    ''' according to ac_bala.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT g.ac_code " & AppendColName("AcctCode")
        ' Writes ",NULL AcctProjTypeCode1" through ",NULL AcctProjTypeCode5". Account-level rows
        ' carry no auxiliary code, and these five aliases name the slots for every branch below.
        For i As Integer = 1 To 5 Step 1

            sSql += ControlChars.NewLine & ",NULL"
            Select Case i
                Case 1
                    sSql += ControlChars.NewLine & AppendColName("AcctProjTypeCode1")
                Case 2
                    sSql += ControlChars.NewLine & AppendColName("AcctProjTypeCode2")
                Case 3
                    sSql += ControlChars.NewLine & AppendColName("AcctProjTypeCode3")
                Case 4
                    sSql += ControlChars.NewLine & AppendColName("AcctProjTypeCode4")
                Case 5
                    sSql += ControlChars.NewLine & AppendColName("AcctProjTypeCode5")
            End Select
        Next
        Dim sSQLBal As String
        sSQLBal = ""

        ' Format "00" pads the period number, so i=1 gives de_ap01. Example: BegPeriod 3 gives " +
        ' de_ap01 - cr_ap01 + de_ap02 - cr_ap02". For BegPeriod 1 the loop does not run and only
        ' the opening amount with de_sum and cr_sum remains.
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSQLBal = sSQLBal & " + " & N2Z("b.de_ap" & i.ToString("00")) & " - " & N2Z("b.cr_ap" & i.ToString("00"))
        Next
        ' Every field is wrapped by N2Z, so a NULL period column counts as 0 instead of making the
        ' whole sum NULL.
        sSQLBal = "(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSQLBal & ")"
        ' The account-level balance is summed over all matching gl_acco rows, because this branch
        ' is grouped by account code and direction. The branches below are not grouped and give
        ' one row per detail row.
        sSql &= ControlChars.NewLine & ",sum(" & sSQLBal & ")" & _
                            ControlChars.NewLine & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") & AppendColName("BegBal")
        sSql += ControlChars.NewLine & ",0" & AppendColName("BegQty")

        sSql += ControlChars.NewLine & " From " & fn_TBName("fg_acco", "g")
        sSql += ControlChars.NewLine & " left join " & fn_TBName("gl_acco", "b")
        sSql += ControlChars.NewLine & " on b.ocode = g.ocode "
        ' Exact match: each fg_acco code takes only its own gl_acco rows, as in
        ' TransferBalanceFull.
        sSql += ControlChars.NewLine & " and b.ac_code = g.ac_code "
        ' This condition is placed on the left-joined gl_acco table, so accounts without a gl_acco
        ' row for the year do not appear in this branch.
        sSql += ControlChars.NewLine & " where b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " and g.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " group by g.ac_code,g.ac_bala"

        sSql += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSql += ControlChars.NewLine & " SELECT b.ac_code "
        ' Customer rows put compno into slot 1 and leave slots 2 to 5 empty.
        sSql += ControlChars.NewLine & ",b.compno,'','','',''"

        sSQLBal = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSQLBal = sSQLBal & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next
        ' The customer and supplier tables use baln_init, den_ and crn_ columns instead of
        ' bf_bala, de_ and cr_, but the formula has the same shape.
        sSQLBal = "(" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sSQLBal & ")"

        sSql &= ControlChars.NewLine & "," & sSQLBal & _
                          ControlChars.NewLine & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        sSql += ControlChars.NewLine & ",0"

        sSql += ControlChars.NewLine & " From " & fn_TBName("cu_total", "b")
        sSql += ControlChars.NewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += ControlChars.NewLine & " where b.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " and g.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.ac_code = g.ac_code"


        sSql += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSql += ControlChars.NewLine & " SELECT b.ac_code "
        ' Supplier rows put compno into slot 2.
        sSql += ControlChars.NewLine & ",'',b.compno,'','',''"

        sSQLBal = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSQLBal = sSQLBal & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next
        sSQLBal = "(" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sSQLBal & ")"

        sSql &= ControlChars.NewLine & "," & sSQLBal & _
                            ControlChars.NewLine & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        sSql += ControlChars.NewLine & ",0"


        sSql += ControlChars.NewLine & " From " & fn_TBName("ve_total", "b")
        sSql += ControlChars.NewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += ControlChars.NewLine & " where b.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " and g.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.ac_code = g.ac_code"

        sSql += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSql += ControlChars.NewLine & " SELECT b.ac_code "
        ' Individual rows put indivi into slot 3.
        sSql += ControlChars.NewLine & ",'','',b.indivi,'',''"

        sSQLBal = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSQLBal = sSQLBal & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sSQLBal = "(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSQLBal & ")"

        sSql &= ControlChars.NewLine & "," & sSQLBal & _
                            ControlChars.NewLine & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        sSql += ControlChars.NewLine & ",0"

        sSql += ControlChars.NewLine & " From " & fn_TBName("gl_indi", "b")
        sSql += ControlChars.NewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += ControlChars.NewLine & " where b.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " and g.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.ac_code = g.ac_code"

        sSql += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSql += ControlChars.NewLine & " SELECT b.ac_code "
        ' Department rows put deptno into slot 4.
        sSql += ControlChars.NewLine & ",'','','',b.deptno,''"

        sSQLBal = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSQLBal = sSQLBal & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sSQLBal = "(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSQLBal & ")"

        sSql &= ControlChars.NewLine & "," & sSQLBal & _
                            ControlChars.NewLine & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        sSql += ControlChars.NewLine & ",0"

        sSql += ControlChars.NewLine & " From " & fn_TBName("gl_dept", "b")
        sSql += ControlChars.NewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += ControlChars.NewLine & " where b.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " and g.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.ac_code = g.ac_code"

        sSql += ControlChars.NewLine & ControlChars.NewLine & " union all" & ControlChars.NewLine
        sSql += ControlChars.NewLine & " SELECT b.ac_code "
        ' Project rows carry both deptno and proj_code, in slots 4 and 5.
        sSql += ControlChars.NewLine & ",'','','',b.deptno,b.proj_code"

        sSQLBal = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSQLBal = sSQLBal & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sSQLBal = "(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSQLBal & ")"

        sSql &= ControlChars.NewLine & "," & sSQLBal & _
                            ControlChars.NewLine & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        sSql += ControlChars.NewLine & ",0"

        sSql += ControlChars.NewLine & " From " & fn_TBName("gl_proj", "b")
        sSql += ControlChars.NewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += ControlChars.NewLine & " where b.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " and g.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and b.ac_code = g.ac_code"

        ' The loop adds ",2" through ",6", so the result is "Order By 1,2,3,4,5,6": account code
        ' first, then the five auxiliary slots.
        sSql += ControlChars.NewLine & " Order By 1"
        For i As Integer = 1 To 5
            sSql += ControlChars.NewLine & "," & i + 1
        Next
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Wraps a column in the NULL replacement of the current row's dialect, as produced by
    ''' GetSQLIsNull, with "0" as the default replacement. It reads ExpPara("DBType"), so
    ''' CurrentRowItem must be set before any query that uses it is built.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Runs a count(*) over gl_projtr rows with tr_id=0 on the current ItemConn and returns True
    ''' when the result table has any row.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean
        Dim sSql As String
        Dim dt As DataTable = Nothing
        sSql = "select count(*) " & _
                " from " & fn_TBName("gl_projtr") & _
                " where tr_id=0"
        CurrentRowItem.ItemConn.CommandText = sSql
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If dt.Rows.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod, each through its own TranData call.
    ''' The function returns False as soon as one TranData call fails, and True once the loop ends,
    ''' also when EndPeriod is below BegPeriod and nothing is sent.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        TransferBalanceFull = False
        Dim sSql As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod Step 1
            ' sSql is rebuilt from scratch for each period, so every TranData call receives a
            ' query for a single period.
            sSql = "SELECT b.ac_code " & AppendColName("Code")
            sSql += ControlChars.NewLine & "," & i & AppendColName("IntPeriod")
            Dim sBegBal, sCarryBal, sDeCarryBal As String
            sBegBal = "" : sCarryBal = "" : sDeCarryBal = ""
            ' This running sum starts at period 1, so for i = 1 only bf_bala + de_sum - cr_sum is
            ' used. Example: BegPeriod 2 and i 4 add periods 01, 02 and
            ' 03.
            For j As Integer = 1 To i - 1
                sBegBal &= " + " & N2Z("b.de_ap" & Format(j, "00")) & " - " & N2Z("b.cr_ap" & Format(j, "00"))
            Next


            ' DebitBal and CreditBal are the debit and credit columns of period i alone, for
            ' example de_ap04 and cr_ap04 for i=4. They are not multiplied by the direction sign
            ' that BegBal uses.
            sCarryBal = N2Z("b.de_ap" & Format(i, "00"))
            sDeCarryBal = N2Z("b.cr_ap" & Format(i, "00"))

            ' BegBal uses the same formula as the account-level branch of TransferBalance but
            ' without SUM, so there is one output row per matching gl_acco row.
            sSql &= ControlChars.NewLine & ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sBegBal & ")" & _
                ControlChars.NewLine & " * " & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") & AppendColName("BegBal")
            sSql &= ControlChars.NewLine & " ,0 " & AppendColName("BegQty")
            sSql &= ControlChars.NewLine & ",(" & sCarryBal & ")" & AppendColName("DebitBal")
            sSql &= ControlChars.NewLine & ",(" & sDeCarryBal & ")" & AppendColName("CreditBal")
            sSql &= ControlChars.NewLine & ",0" & AppendColName("DebitQty")
            sSql &= ControlChars.NewLine & ",0" & AppendColName("CreditQty")

            ' The comma join with the where clause below is an inner join, so only accounts with a
            ' gl_acco row for the year and code are sent.
            sSql &= ControlChars.NewLine & " From " & fn_TBName("gl_acco", "b")
            sSql &= ControlChars.NewLine & " ," & fn_TBName("fg_acco", "g")
            sSql &= ControlChars.NewLine & " where b.ocode = '" & SqlCode() & "'"
            sSql &= ControlChars.NewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
            sSql &= ControlChars.NewLine & " and g.ocode = '" & SqlCode() & "'"
            sSql &= ControlChars.NewLine & " and b.ac_code = g.ac_code"
            sSql &= ControlChars.NewLine & " Order by 1 "

            If Not CurrentTransfer.TranData(sSql) Then Return False
        Next


        Return True
    End Function

    ''' <summary>
    ''' Builds one UNION ALL query with one branch per period from BegPeriod to EndPeriod, each
    ''' reading that period's gl_trnNN table. Voucher lines (a) are outer-joined to split rows in
    ''' gl_projtr (p) on id and open_num. When a split row exists, the auxiliary codes, summary and
    ''' amounts come from it; otherwise they come from the line itself. A line with several splits
    ''' gives one output row per split.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSql As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod Step 1
            ' The UNION ALL separator is added only before the second and later branches, so the
            ' text never starts with it.
            If i > CurrentRowItem.BegPeriod Then sSql += ControlChars.NewLine & ControlChars.NewLine & " UNION ALL " & ControlChars.NewLine
            sSql += ControlChars.NewLine & " Select null" & AppendColName("Flag")        '标志
            sSql += ControlChars.NewLine & ",a.tr_date" & AppendColName("MakeDate")    '制单日期
            sSql += ControlChars.NewLine & "," & i & AppendColName("IntPeriod")
            ' The voucher group is the type_name found in gl_trtype for the line's tr_type, read
            ' with a correlated subquery.
            sSql += ControlChars.NewLine & ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) " & AppendColName("VchGroup")
            sSql += ControlChars.NewLine & ",a.tr_num" & AppendColName("GroupNum")       '凭证号
            sSql += ControlChars.NewLine & ",a.tr_bills" & AppendColName("AttachmentCount")
            sSql += ControlChars.NewLine & ",a.ac_code" & AppendColName("AcctCode")     '科目
            ' p.trn_id is null exactly when no split row was joined, and in that case each of the
            ' five codes falls back to the line's own column.
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_custom", "p.tr_custom") & AppendColName("ProjCode1")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor") & AppendColName("ProjCode2")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi") & AppendColName("ProjCode3")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_dept", "p.tr_dept") & AppendColName("ProjCode4")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_proj", "p.tr_proj") & AppendColName("ProjCode5")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_note", "p.tr_note") & AppendColName("Summary")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de=0", "0", GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_de=0", "a.tr_de", "p.tr_de")) & AppendColName("DebitBal")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr=0", "0", GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_cr=0", "a.tr_cr", "p.tr_cr")) & AppendColName("CreditBal")
            ' Quantity is 0 only when the line's amount on that side is NULL or 0. Otherwise it is the
            ' split quantity, or the line quantity when there is no split or the split quantity is
            ' 0.
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de is null or a.tr_de=0", "0", GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) & AppendColName("DebitQty")
            sSql += ControlChars.NewLine & "," & GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr is null or a.tr_cr=0", "0", GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) & AppendColName("CreditQty")
            sSql += ControlChars.NewLine & ",a.producer" & AppendColName("MakeUser")     '制单人
            ' a.id and p.id are output columns 19 and 20, which the ORDER BY uses to keep lines
            ' and their splits in a fixed order.
            sSql += ControlChars.NewLine & ",a.id,p.id "

            ' The table name is built per period, so period 3 reads gl_trn03.
            sSql += ControlChars.NewLine & " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")


            ' SQL Server uses an ANSI LEFT JOIN to a derived table of gl_projtr rows whose fg_item
            ' projclass is not 'CashFlow' for this account code. Oracle uses the (+) outer-join
            ' marker, and the remaining types use the *= outer-join operator. The last two join
            ' gl_projtr without the projclass filter.
            If CurrentRowItem.ExpPara("DBType") = DbCate.SQLServer Then
                sSql += ControlChars.NewLine & " left join (select gl_projtr.* from gl_projtr left join fg_item on gl_projtr.tr_proj=fg_item.proj_code where fg_item.projclass<>'CashFlow' and fg_item.ocode='" & SqlCode() & "') p "
                sSql &= ControlChars.NewLine & " on p.trn_id = a.id"
                sSql &= ControlChars.NewLine & " and p.open_num = a.open_num"
                sSql &= ControlChars.NewLine & " where a.ocode = '" & SqlCode() & "'"
                sSql &= ControlChars.NewLine & " and a.uyear = '" & CurrentRowItem.Year & "'"
            Else
                sSql &= ControlChars.NewLine & ", " & fn_TBName("gl_projtr", "p")

                sSql &= ControlChars.NewLine & " where a.ocode = '" & SqlCode() & "'"
                sSql &= ControlChars.NewLine & " and a.uyear = '" & CurrentRowItem.Year & "'"
                If CurrentRowItem.ExpPara("DBType") = DbCate.Oracle Then
                    sSql &= ControlChars.NewLine & " and a.id=p.trn_id(+)"
                    sSql &= ControlChars.NewLine & " and a.open_num= p.open_num(+) "
                Else
                    sSql &= ControlChars.NewLine & " and a.id*=p.trn_id"
                    sSql &= ControlChars.NewLine & " and a.open_num *= p.open_num"
                End If
            End If

        Next
        ' Column 2 is MakeDate, 4 is VchGroup and 5 is GroupNum, and the two lines below add 19
        ' and 20. The combined result is sorted by date, voucher group, number, line id and split
        ' id.
        sSql &= ControlChars.NewLine & " Order by 2,4,5"
        sSql += ControlChars.NewLine & "," & 19
        sSql += ControlChars.NewLine & "," & 20
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends each prdclass as a top-level leaf category with parent '', level 1 and the detail flag
    ''' 1. No ocode filter is applied.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT prdclass" & AppendColName("ICCode")       '存货类
        sSql += ControlChars.NewLine & ",prdname" & AppendColName("ICName")
        sSql += ControlChars.NewLine & ",''" & AppendColName("ICParent")
        sSql += ControlChars.NewLine & ",1" & AppendColName("ICLevel")
        sSql += ControlChars.NewLine & ",1" & AppendColName("ICIsDetail")
        sSql += ControlChars.NewLine & " From " & fn_TBName("prdclass", "")
        sSql += ControlChars.NewLine & " Order by 1"
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sSql As String = ""
        sSql = ""
        sSql = "SELECT itemtype" & AppendColName("ICTypeCode")     '存货分类
        sSql += ControlChars.NewLine & ",typename" & AppendColName("ICTypeName")
        sSql += ControlChars.NewLine & " From " & fn_TBName("itemtype")
        sSql += ControlChars.NewLine & " Order by 1"
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row per itemdata record. The unit name is looked up in msunit with a correlated
    ''' subquery, and sale and buy prices are fixed at 0. PriceFlag is converted from primtdno by
    ''' the CASE below.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT i.itemno" & AppendColName("ICItemCode")
        sSql += ControlChars.NewLine & ",i.itemname" & AppendColName("ICItemName")
        sSql += ControlChars.NewLine & ",i.prdclass" & AppendColName("ICCateCode")
        sSql += ControlChars.NewLine & ",i.itemtype" & AppendColName("ICTypeCode")
        sSql += ControlChars.NewLine & ",i.descript" & AppendColName("ICItemModel")
        sSql += ControlChars.NewLine & ",(select msname from " & fn_TBName("msunit") & " where msunit=i.msunit)" & AppendColName("ICItemUnit")

        sSql += ControlChars.NewLine & ",i.planprc" & AppendColName("PlanPrice")
        sSql += ControlChars.NewLine & ",0" & AppendColName("SalePrice")
        sSql += ControlChars.NewLine & ",0" & AppendColName("BuyPrice")

        ' primtdno values 1, 2, 4, 5, 6 and 7 map to 1 through 6 in that order. Any other value,
        ' including 3 and NULL, gives 2. For example, 4 gives 3 and 3 gives 2.
        sSql += ControlChars.NewLine & ",case "
        sSql += ControlChars.NewLine & " when primtdno = 1 then 1"
        sSql += ControlChars.NewLine & " when primtdno = 2 then 2"
        sSql += ControlChars.NewLine & " when primtdno = 4 then 3"
        sSql += ControlChars.NewLine & " when primtdno = 5 then 4"
        sSql += ControlChars.NewLine & " when primtdno = 6 then 5"
        sSql += ControlChars.NewLine & " when primtdno = 7 then 6"
        sSql += ControlChars.NewLine & " else 2 "
        sSql += ControlChars.NewLine & " end" & AppendColName("PriceFlag")
        sSql += ControlChars.NewLine & " FROM " & fn_TBName("itemdata", "i")
        sSql += ControlChars.NewLine & " Order by 1 "
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Only warehouses with whtype greater than 0 that belong to the current account code are sent.
    ''' TransferICBal uses the same warehouse filter.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT warehouse" & AppendColName("ICStockCode")
        sSql += ControlChars.NewLine & ",whname" & AppendColName("ICStockName")
        sSql += ControlChars.NewLine & " FROM " & fn_TBName("warehouse")
        sSql += ControlChars.NewLine & " where whtype > 0"
        sSql += ControlChars.NewLine & " and ocode='" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " Order by 1"
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' transqual 1 gives the flag 0, and every other value, including NULL, gives 1.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSql As String = ""
        sSql = "Select transtype" & AppendColName("ICBussCode")
        sSql += ControlChars.NewLine & ",transname" & AppendColName("ICBussName")
        sSql += ControlChars.NewLine & ",case "
        sSql += ControlChars.NewLine & "   when transqual = 1 then 0"
        sSql += ControlChars.NewLine & "   else 1"
        sSql += ControlChars.NewLine & " end" & AppendColName("ICBussTypeFlag")
        sSql += ControlChars.NewLine & " from " & fn_TBName("transtype")
        sSql += ControlChars.NewLine & " order by 1"
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Builds one UNION ALL branch per period i from BegPeriod to EndPeriod, each grouping
    ''' ec_invtory rows of the year with accper &lt;= i by item. Beginning values sum the periods
    ''' before i, receipts and issues sum period i, and ending values sum everything up to i, so End
    ''' = Beg + Rec - Send. Example for i=3: periods 1 and 2 go into Beg, period 3 into Rec and
    ''' Send, and all three into End. The cumulative Sum columns are fixed at 0.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSql As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod Step 1
            If i > CurrentRowItem.BegPeriod Then sSql += ControlChars.NewLine & ControlChars.NewLine & " union all " & ControlChars.NewLine
            sSql += ControlChars.NewLine & " SELECT " & i & AppendColName("ICBalPeriod")
            sSql += ControlChars.NewLine & ",b.itemno" & AppendColName("ICItemCode")
            sSql += ControlChars.NewLine & ",sum(case when b.accper < " & i & " then " & N2Z("b.inqty") & " else 0 end)"
            sSql += ControlChars.NewLine & "-sum(case when b.accper < " & i & " then " & N2Z("b.outqty") & " else 0 end)" & AppendColName("ICBegQty")
            sSql += ControlChars.NewLine & ",sum(case when b.accper < " & i & " then " & N2Z("b.incost") & " else 0 end)"
            sSql += ControlChars.NewLine & "-sum(case when b.accper < " & i & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICBegBal")
            sSql += ControlChars.NewLine & ",0" & AppendColName("ICSumRecQty")
            sSql += ControlChars.NewLine & ",0" & AppendColName("ICSumRecBal")
            sSql += ControlChars.NewLine & ",0" & AppendColName("ICSumSendQty")
            sSql += ControlChars.NewLine & ",0" & AppendColName("ICSumSendBal")
            sSql += ControlChars.NewLine & ",sum(case when b.accper = " & i & " then " & N2Z("b.inqty") & "   else 0 end)" & AppendColName("ICRecQty")
            sSql += ControlChars.NewLine & ",sum(case when b.accper = " & i & " then " & N2Z("b.incost") & "  else 0 end)" & AppendColName("ICRecBal")
            sSql += ControlChars.NewLine & ",sum(case when b.accper = " & i & " then " & N2Z("b.outqty") & "  else 0 end)" & AppendColName("ICSendQty")
            sSql += ControlChars.NewLine & ",sum(case when b.accper = " & i & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICSendBal")
            sSql += ControlChars.NewLine & ",sum(" & N2Z("b.inqty") & " - " & N2Z("b.outqty") & ")" & AppendColName("ICEndQty")
            sSql += ControlChars.NewLine & ",sum(" & N2Z("b.incost") & "- " & N2Z("b.outcost") & ")" & AppendColName("ICEndBal")
            ' The difference columns count only items whose primtdno is 1, using actual cost minus
            ' planned cost for receipts and for issues. Other items get 0 there.
            sSql += ControlChars.NewLine & ",sum(case when i.primtdno= 1 and b.accper < " & i & " then (" & N2Z("b.incost") & " - " & _
                N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & _
                N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICBegDiff")

            sSql += ControlChars.NewLine & ",0" & AppendColName("ICSumRecDiff")
            sSql += ControlChars.NewLine & ",0" & AppendColName("ICSumSendDiff")


            sSql += ControlChars.NewLine & ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.incost") & " - " & _
                N2Z("b.inplncost") & ") else 0 end)" & AppendColName("ICRecDiff")
            sSql += ControlChars.NewLine & ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.outcost") & "- " & _
                N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICSendDiff")
            sSql += ControlChars.NewLine & ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost") & " - " & _
                N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & _
                N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICEndDiff")
            sSql += ControlChars.NewLine & " FROM " & fn_TBName("ec_invtory", "b")
            sSql += ControlChars.NewLine & "," & fn_TBName("itemdata", "i")
            sSql += ControlChars.NewLine & "," & fn_TBName("warehouse", "w")
            sSql += ControlChars.NewLine & " where b.uyear ='" & CurrentRowItem.Year & "'"
            ' This upper bound keeps later periods out of the ending totals. Without it, End would
            ' include movements after period i.
            sSql += ControlChars.NewLine & " and b.accper <= " & i
            sSql += ControlChars.NewLine & " and b.itemno = i.itemno"
            sSql += ControlChars.NewLine & " and b.warehouse = w.warehouse"
            sSql += ControlChars.NewLine & " and w.whtype >0 "
            ' The warehouse join limits the stock to warehouses of the current account code with
            ' whtype above 0, the same set TransferICStock sends.
            sSql += ControlChars.NewLine & " and w.ocode='" & SqlCode() & "'"
            sSql += ControlChars.NewLine & " group by b.itemno"

        Next
        ' The result is sorted by period and then by item code, across all branches.
        sSql += ControlChars.NewLine & " ORDER BY 1,2"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends one row per bill line in ec_billbody, joined to its ec_billhead and to itemdata, for
    ''' the current code, the Year, and heads with accper between BegPeriod and EndPeriod inclusive.
    ''' The customer name is looked up in enterprise by the head's compno. ICListID and
    ''' ICSendStockCode are left NULL and '' for every row.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sSql As String = ""

        sSql = "SELECT NULL" & AppendColName("ICListID")     '流水
        sSql += ControlChars.NewLine & ",m.transno" & AppendColName("ICTypeCode")     '业务类型
        sSql += ControlChars.NewLine & ",m.billno" & AppendColName("ICListNo")     '单号
        sSql += ControlChars.NewLine & ",m.transdt" & AppendColName("ICListDate")     '单据日期
        sSql += ControlChars.NewLine & ",m.warehouse" & AppendColName("ICStockCode")     '仓库
        sSql += ControlChars.NewLine & ",'' " & AppendColName("ICSendStockCode")     '转入仓库编码
        sSql += ControlChars.NewLine & ",(select compname from " & fn_TBName("enterprise") & " where compno = m.compno )" & AppendColName("ICCustomName")     '客户
        sSql += ControlChars.NewLine & ",b.itemno" & AppendColName("ICItemCode")     '商品编码
        sSql += ControlChars.NewLine & ",b.prc" & AppendColName("ICPrice")     '单价
        sSql += ControlChars.NewLine & ",b.qty" & AppendColName("ICQty")     '数量
        sSql += ControlChars.NewLine & ",b.mony" & AppendColName("ICAmount")     '金额
        sSql += ControlChars.NewLine & ",i.planprc" & AppendColName("ICPlanPrice")     '计划单价
        sSql += ControlChars.NewLine & ",b.plnmony" & AppendColName("ICPlanAmount")     '计划金额
        sSql += ControlChars.NewLine & ",m.descript" & AppendColName("ICSummary")     '摘要
        sSql += ControlChars.NewLine & ",m.filinpsn" & AppendColName("ICMaker")     '制单人
        ' b.lineid is output column 16, which the ORDER BY uses. Column 1 is NULL in every row, so
        ' in practice the rows are sorted by line id.
        sSql += ControlChars.NewLine & ",b.lineid"
        sSql += ControlChars.NewLine & " FROM " & fn_TBName("ec_billhead", "m")
        sSql += ControlChars.NewLine & "," & fn_TBName("ec_billbody", "b")
        sSql += ControlChars.NewLine & "," & fn_TBName("itemdata", "i")
        sSql += ControlChars.NewLine & " where m.ocode = '" & SqlCode() & "'"
        sSql += ControlChars.NewLine & " and m.uyear = '" & CurrentRowItem.Year & "'"
        sSql += ControlChars.NewLine & " and m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSql += ControlChars.NewLine & " and m.transid = b.transid"
        sSql += ControlChars.NewLine & " and b.itemno = i.itemno"

        sSql += ControlChars.NewLine & " Order By 1,16"
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSql As String = ""


        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSql As String = ""


        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sSql As String = ""


        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function
End Class
