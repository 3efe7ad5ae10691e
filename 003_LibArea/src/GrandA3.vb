' Reads accounting, inventory and fixed-asset data out of another finance system's database and
' hands it, mostly as SQL SELECT text, to CurrentTransfer.TranData. InstallResults locates an
' installed database through the registry and an ini file and encodes it as a "value|type"
' parameter. AutoGet and GetAccounts then turn the chosen parameter into FinRowItem entries
' through OnLoadDataFile, OnLoadAcct or OnLoadAcctMore, each entry carrying its own ItemConn and
' its database type in ExpPara("DBType"). GetYears and GetPeriods query CurrentRowItem.ItemConn
' directly, while the Transfer methods build queries from CurrentRowItem's periods and pick
' dialect-specific SQL by its DBType. Table names go through fn_TBName, which on Oracle prefixes a
' schema taken from m_DBName or, when that is empty, from CurrentRowItem.Name, so an
' account-loading method must have set m_DBName before those queries run.
Imports Core
Imports Extend
Imports Std
Public Class GrandA3
    Inherits LibFinCollect
    ''' <summary>
    ''' Schema prefix read by fn_TBName on Oracle. OnLoadAcct sets it to its fixed schema name on
    ''' Oracle and to "" otherwise; the Oracle branch of OnLoadAcctMore clears it so the selected
    ''' row's Name is used instead.
    ''' </summary>
    Private m_DBName As String
    ''' <summary>
    ''' 初始化配置
    ''' </summary>
    Protected Overrides Sub Initial()
        '基本信息
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer

        '导入文件
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("A3数据文件 (*.DB)", "*.DB", False))

        '总账
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "fg_acco"))
        ' Each Checker pairs a number with a source table name. The 105 entries list exactly the
        ' ten tables TransferBalance joins and the 110 entries the two that TransferBalanceFull
        ' reads. The 108 and 109 entries each list the five auxiliary tables of TransferProject
        ' and TransferProjectType, so one table can be registered several times.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "fg_acco"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_quan"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "cu_total"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "cu_quan"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "ve_quan"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "ve_total"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_indi"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_dept"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_dequan"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_proj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "fg_acco"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "gl_quan"))
        ' accper is the period table that GetPeriods and TransferPeriod read.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, "accper"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "customfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "supplyfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "employee"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "dept"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "fg_item"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "customfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "supplyfile"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "employee"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "dept"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "fg_item"))
        ' gl_trtype supplies the voucher group name that TransferVoucher looks up for each line.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "gl_trtype"))
        '进销存
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "ICBal"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "ICVch"))
        ' The 201 to 205 entries name the tables read by the single-table inventory methods:
        ' prdclass for TransferICCate, itemtype for TransferICType, itemdata and msunit for
        ' TransferICItem, warehouse for TransferICStock and transtype for TransferICBussType.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, "prdclass"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, "itemtype"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "itemdata"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "msunit"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, "warehouse"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "transtype"))

        ' The 206 group names the three tables TransferICBal joins, and the 207 group below names
        ' the four that TransferICList joins.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "ec_invtory"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "itemdata"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "warehouse"))

        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "billhead"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "billbody"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "itemdata"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "enterprise"))

        '固定资产
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, "fa_class"))
        ' With fa_class above, these name the tables behind TransferFA_Cate, TransferFA_Card and
        ' TransferFA_Depreciation.
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "fa_card"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "fa_change"))
    End Sub

    ''' <summary>
    ''' Applies the "value|type" parameter that InstallResults stored for the chosen search result.
    ''' The parameter must contain at least one "|", because element 1 is read without a check. An
    ''' empty parameter leaves the config untouched, and every path reports False.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        AutoGet = False
        If CurrentSearchResult.Parameter = "" Then Exit Function
        Dim aryDataParamter
        aryDataParamter = Split(CurrentSearchResult.Parameter, "|")
        ' Element 1 is the numeric DbCate text appended by InstallResults, and it is converted
        ' implicitly on assignment, so "srv|n" sets the type to category n.
        Me.CurrentMainConfig.DataBaseType = aryDataParamter(1)

        ' Only for vBaseDB is element 0 kept as the database. OnLoadDataFile falls back to that
        ' value when the search parameter it receives is empty.
        If CLng(aryDataParamter(1)) = DataProvider.DbCate.vBaseDB Then
            Me.CurrentMainConfig.ConnectParamter.DataBase = aryDataParamter(0)
        End If

        Return False
    End Function
#Region "查找可用数据库"
    ''' <summary>
    ''' Returns a list with at most one entry describing a locally configured database, found
    ''' through a registry Root value and an ini file beneath it. The result is first set to
    ''' Nothing, but the explicit Return always hands back listResults, so a missing ini file yields
    ''' an empty list rather than Nothing.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        InstallResults = Nothing
        Dim listResults As New List(Of Std.SearchParameter)
        Dim sYear As String, sRoot As String, sDBFileName As String, sDispName As String, sServerName As String, sDataBase As String
        Dim aryI As New ArrayList
        sDispName = ""
        ' The client key is tried first, and the mid-server key only when the client value comes
        ' back empty. If both are empty, the ini path is built from an empty root and starts with
        ' a backslash.
        sRoot = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\A3Client", "Root")
        If sRoot = "" Then
            sRoot = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\A3MidServer", "Root")
        End If
        sDBFileName = sRoot & "\DBcnt\Database.ini"

        If System.IO.File.Exists(sDBFileName) Then
            sDispName = "A3-ERP国际版"
            sDataBase = ""
            ' The Fullname value is then used as the ini section name from which the non-ASA
            ' branches read ServerName.
            sYear = FileOperator.ReadProFile(sDBFileName, "Database", "Fullname")
            sServerName = ""
            ' The first three letters of Vendor, upper-cased, pick the case: a Vendor of "mssql"
            ' becomes "MSS" and selects SQL Server. Each case builds the parameter as server & "|"
            ' & DbCate number, the format AutoGet splits. An unrecognised vendor matches no case,
            ' which leaves the display name without its "@(...)" suffix and sDataBase empty.
            Select Case Left(UCase(FileOperator.ReadProFile(sDBFileName, "Database", "Vendor")), 3)
                Case "ASA"
                    sDispName = sDispName & "@" & "(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.vBaseDB) & ")"
                    ' ASA gets a fixed server marker instead of an ini value. OnLoadDataFile
                    ' treats a first segment equal to this marker, in any letter case, as a
                    ' request to load accounts through OnLoadAcct.
                    sServerName = "NGSOFT"
                    sDataBase = sServerName & "|" & DataProvider.DbCate.vBaseDB
                Case "MSS"
                    sDispName = sDispName & "@" & "(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.SQLServer) & ")"
                    sServerName = FileOperator.ReadProFile(sDBFileName, sYear, "ServerName")
                    sDataBase = sServerName & "|" & DataProvider.DbCate.SQLServer
                Case "SYB"
                    sDispName = sDispName & "@" & "(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.Sybase) & ")"
                    sServerName = FileOperator.ReadProFile(sDBFileName, sYear, "ServerName")
                    sDataBase = sServerName & "|" & DataProvider.DbCate.Sybase
                Case "ORA"
                    sDispName = sDispName & "@" & "(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.Oracle) & ")"
                    sServerName = FileOperator.ReadProFile(sDBFileName, sYear, "ServerName")
                    sDataBase = sServerName & "|" & DataProvider.DbCate.Oracle
            End Select

            ' sDispName is already non-empty whenever this block runs, so an entry is added
            ' whenever the ini file exists. That includes the unrecognised-vendor case, whose
            ' empty parameter makes AutoGet return early.
            If sDispName <> "" Then
                listResults.Add(New Std.SearchParameter(sDispName, sDataBase))
            End If
        End If

        Return listResults
    End Function
#End Region

    ''' <summary>
    ''' 科目获取
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        '默认读取方法
        '根据配置文件设置上次会话数据库连接配置
        GetAccounts = Nothing
        ' Builds one FinRowItem per row of an account table with the columns ZtBh, ZtName,
        ' Database, ServerName, DBType, UID, PWD and DispName, the shape all three loaders
        ' produce. vBaseDB reads a data file. Other types query the server through OnLoadAcct or
        ' OnLoadAcctMore, depending on AccountLoadCate. When Common.CheckEmpty flags the table,
        ' the function returns Nothing rather than an empty list.
        Dim listRowItems As New List(Of Std.FinRowItem)
        Dim tableAccount As DataTable = Nothing
        Dim rowItem As Std.FinRowItem
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.vBaseDB Then
            '当选择文件时，要对文件打开进行读取，变成多数据支持
            tableAccount = OnLoadDataFile(CurrentSearchResult.Parameter)
        Else
            '读取默认数据连接,根据配置文件里的数据连接配置参数
            If AccountLoadCate = Std.StdEnum.LoadCate.SingleAcct Then
                tableAccount = OnLoadAcct()
            Else
                tableAccount = OnLoadAcctMore()
            End If
        End If
        If Common.CheckEmpty(tableAccount) Then Exit Function
        For i As Integer = 0 To tableAccount.Rows.Count - 1
            rowItem = New Std.FinRowItem
            rowItem.Code = tableAccount.Rows(i).Item("ZtBh")
            ' Name matters beyond display: on Oracle, with m_DBName empty, fn_TBName uses
            ' CurrentRowItem.Name as the schema, and OnLoadAcctMore fills ZtName with the owner
            ' name for exactly that case.
            rowItem.Name = tableAccount.Rows(i).Item("ZtName")
            rowItem.CompanyName = tableAccount.Rows(i).Item("DispName")
            rowItem.ExpPara.Add("DBType", tableAccount.Rows(i).Item("DBType")) '将库类别的值传到 ExpPara 中,在 CreateProvider 中，不用传入 rowItem.DataBaseType, 只有获取年份和期间时，需要被调用

            '######################如果要使用数据库连接，必须设置此连接
            rowItem.ItemConn = ConnectService.Instance.CreateProvider(tableAccount.Rows(i).Item("DBType"), tableAccount.Rows(i).Item("Database"), tableAccount.Rows(i).Item("ServerName"), tableAccount.Rows(i).Item("UID"), tableAccount.Rows(i).Item("PWD"))
            listRowItems.Add(rowItem)
        Next
        GetAccounts = listRowItems
    End Function

    ''' <summary>
    ''' Produces the common account table for a file-based source. It holds at most one row, for the
    ''' file named by sFile or, when sFile is empty, by ConnectParamter.DataBase as stored by
    ''' AutoGet. A missing file yields the table with its columns but no rows. The marker case
    ''' instead returns whatever OnLoadAcct returns, and that can be Nothing.
    ''' </summary>
    Private Function OnLoadDataFile(sFile As String) As DataTable
        Dim tableTempAccount As New DataTable
        OnLoadDataFile = Nothing
        Dim tableAcctData As DataTable
        tableAcctData = New DataTable
        tableAcctData.TableName = "AcctData"
        tableAcctData.Columns.Add("ZtBh")
        tableAcctData.Columns.Add("ZtName")
        tableAcctData.Columns.Add("Database")
        tableAcctData.Columns.Add("ServerName")

        '以下新加三列，将数据库类型，UID PWD传到创建数据库之中
        tableAcctData.Columns.Add("DBType")
        ' DataType is set right after Add, while the table still has no rows. ADO.NET refuses to
        ' change a column's type once it holds data, so this must stay ahead of any Rows.Add.
        tableAcctData.Columns("DBType").DataType = GetType(DbType)
        tableAcctData.Columns.Add("UID")
        tableAcctData.Columns.Add("PWD")
        tableAcctData.Columns.Add("DispName") '界面显示出来的名称
        Dim row As DataRow
        If sFile = "" Then sFile = (Me.CurrentMainConfig.ConnectParamter.DataBase)
        ' Splitting a plain path that has no "|" returns the whole path as element 0, so only
        ' marker-prefixed parameters, like those from InstallResults' ASA branch, reach
        ' OnLoadAcct.
        If UCase(Split(sFile, "|")(0)) = "NGSOFT" Then
            OnLoadDataFile = OnLoadAcct()
            Exit Function
        End If
        If System.IO.File.Exists(sFile) Then
            row = tableAcctData.NewRow()
            ' ZtBh takes characters 5 and 6 of the file name without its extension, and DispName
            ' takes its last four characters. A name "XY0512AB" gives ZtBh "12" and DispName
            ' "12AB"; a name shorter than five characters gives an empty ZtBh.
            row("ZtBh") = Mid(FileOperator.GetFileNameWOExt(sFile), 5, 2)
            row("ZtName") = FileOperator.GetFileNameWOExt(sFile)
            ' The full path fills both ServerName and Database, so GetAccounts passes that same
            ' path as both arguments to CreateProvider.
            row("ServerName") = sFile
            row("Database") = sFile

            '以下几行数据，将数据库类型，UID PWD传到创建数据库之中
            row("DBType") = Me.CurrentMainConfig.DataBaseType
            ' User and password are copied into every row because GetAccounts builds each ItemConn
            ' only from row values.
            row("UID") = Me.CurrentMainConfig.ConnectParamter.User
            row("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
            row("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)

            tableAcctData.Rows.Add(row)
        End If
        OnLoadDataFile = tableAcctData
        Exit Function
    End Function

    '非A3 数据文件，直接数据库
    Private Function OnLoadAcctMore() As DataTable
        ' Lists every candidate account on the configured server. For SQL Server and Sybase, that
        ' is each user database holding a user table named ACCPER; for Oracle, each owner of such
        ' a table. Every hit becomes one row whose ZtName, Database and DispName carry that name
        ' and whose ZtBh is empty. The returned table is always the one created here, and it has
        ' no rows when nothing is found.
        Dim sSQL As String = ""
        Dim arylDBName As New ArrayList
        Dim tableAcctData As DataTable
        Dim sZtName As String
        Dim tableData As New DataTable, tableReturn As DataTable, tableDB As New DataTable
        tableAcctData = New DataTable
        tableAcctData.TableName = "AcctData"
        tableAcctData.Columns.Add("ZtBh")
        tableAcctData.Columns.Add("ZtName")
        tableAcctData.Columns.Add("Database")
        tableAcctData.Columns.Add("ServerName")
        '以下新加一列，将数据库类型传到创建数据库之中， 用于在 CreateProvider 中，不用传入 rowItem.DataBaseType, 只有获取年份和期间时，需要被调用
        tableAcctData.Columns.Add("DBType")
        tableAcctData.Columns("DBType").DataType = GetType(DbType)
        tableAcctData.Columns.Add("UID")
        tableAcctData.Columns.Add("PWD")
        tableAcctData.Columns.Add("DispName") '界面显示出来的名称

        sZtName = ""
        tableReturn = tableAcctData

        '判断数据库类型
        If (Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer) Or (Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase) Then '合并对sybase处理
            '获取所有数据库
            If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer Then
                ' MainConn is replaced by a connection to master, which holds sysdatabases on both
                ' SQL Server and Sybase.
                Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.SQLServer, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
            Else 'sybase
                Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.Sybase, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
            End If
            sSQL = " Select name "
            sSQL &= " from sysdatabases "
            ' Six system and sample databases are skipped by their upper-cased name, and every
            ' other database is probed for an ACCPER table below.
            sSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sSQL &= " Order by name "
            Me.CurrentMainConfig.MainConn.CommandText = sSQL
            tableDB = Me.CurrentMainConfig.MainConn.GetDataTable
            sSQL = ""
            For i As Integer = 0 To tableDB.Rows.Count - 1
                If sSQL <> "" Then sSQL &= vbCrLf & " union all "
                ' Each database becomes one SELECT that returns its name only if its sysobjects
                ' lists a user table (type 'U') named ACCPER. The name is escaped twice: quotes
                ' are doubled for the string literal and "]" is doubled for the bracketed
                ' identifier, so a database named o'k]x yields select 'o''k]x' n1 from
                ' [o'k]]x].dbo.sysobjects.
                sSQL &= " select '" & Replace(CStr(Common.FormatValue(tableDB.Rows(i)(0), Enums.iDataFormat.Str, Nothing, -1)), "'", "''") & "' n1"
                sSQL &= " from [" & Replace(CStr(Common.FormatValue(tableDB.Rows(i)(0), Enums.iDataFormat.Str, Nothing, -1)), "]", "]]") & "].dbo.sysobjects "
                sSQL &= " where upper(name) ='ACCPER' and type ='U'"
            Next
            ' With no user databases, sSQL stays empty and the jump returns the empty account
            ' table. Otherwise ORDER BY 1 sorts the whole UNION ALL by database name.
            If sSQL <> "" Then
                sSQL &= " order by 1"
            Else
                GoTo LoadDataFile
            End If
        ElseIf Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            ' The Oracle branch still passes "master" as the database argument. The owners come
            ' from SYS.ALL_TABLES, which lists the tables visible to the connected user.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
            ' Clearing m_DBName makes fn_TBName qualify tables with CurrentRowItem.Name, which for
            ' these rows is the owner name stored in ZtName.
            m_DBName = ""

            sSQL = " select distinct OWNER "
            sSQL &= " from SYS.ALL_TABLES"
            sSQL &= " where upper(TABLE_NAME) ='ACCPER'"
            sSQL &= " order by OWNER "
        End If

        Me.CurrentMainConfig.MainConn.CommandText = sSQL
        tableData = Me.CurrentMainConfig.MainConn.GetDataTable
        ' An empty probe result also ends at LoadDataFile with the empty table.
        If Common.CheckEmpty(tableData) Then GoTo LoadDataFile

        For i As Integer = 0 To tableData.Rows.Count - 1
            Dim rowData As DataRow
            rowData = tableAcctData.NewRow

            ' Multi-account rows have no code, so GetAccounts gives each of their FinRowItems an
            ' empty Code.
            rowData("ZtBh") = ""
            rowData("ZtName") = tableData.Rows(i).Item(0)
            rowData("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
            rowData("Database") = tableData.Rows(i).Item(0)

            rowData("DBType") = Me.CurrentMainConfig.DataBaseType
            rowData("UID") = Me.CurrentMainConfig.ConnectParamter.User
            rowData("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
            rowData("DispName") = tableData.Rows(i).Item(0)
            tableAcctData.Rows.Add(rowData)
        Next
        tableReturn = tableAcctData
LoadDataFile:
        OnLoadAcctMore = tableReturn
    End Function

    ''' <summary>
    ''' Reads the account register from a fixed database on the configured server and emits one row
    ''' per account and year. Rows whose account code is empty are skipped. If the register query
    ''' returns nothing, the function exits before its result is reassigned and so returns Nothing,
    ''' unlike the other two loaders.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim sServerName As String, sDatabase As String, sDispName As String
        Dim tableData As New DataTable, tableAcctData As DataTable = Nothing
        Dim rowData As DataRow
        Dim lngZTH As Long

        OnLoadAcct = tableAcctData

        '获取数据连接
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "NGSoft", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        Else
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "NGSoft", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        End If

        '#######################################################################
        m_DBName = IIf(Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle, "NGSoft", "")
        '#######################################################################

        Dim sSQL As String = "SELECT u.ucode"
        sSQL &= ",u.uname"
        sSQL &= ",y.uyear"
        sSQL &= ",u.dbname"
        ' fn_TBName, here and in the FROM clause, reads m_DBName, which is why m_DBName is
        ' assigned before this SQL text is built. The correlated subquery gives every row its
        ' account's latest year, which is used below to choose the database name.
        sSQL &= ",(select max(uyear) from " & fn_TBName("ngyeardb") & " where ucode = u.ucode) myear" '换年份的时候，有时默认是单年，要处理。
        sSQL &= " FROM " & fn_TBName("ngusers", "u")
        sSQL &= "," & fn_TBName("ngyeardb", "y")
        ' The comma join on ucode yields one row per account per year entry, and an account with
        ' no year row is not listed.
        sSQL &= " WHERE u.ucode = y.ucode "
        sSQL &= " ORDER BY u.ucode,y.uyear"

        Me.CurrentMainConfig.MainConn.CommandText = sSQL
        tableData = Me.CurrentMainConfig.MainConn.GetDataTable
        tableAcctData = New DataTable
        tableAcctData.TableName = "AcctData"
        tableAcctData.Columns.Add("ZtBh")
        tableAcctData.Columns.Add("ZtName")
        tableAcctData.Columns.Add("Database")
        tableAcctData.Columns.Add("ServerName")
        tableAcctData.Columns.Add("DBType") '用于在 CreateProvider 中，不用传入 rowItem.DataBaseType, 只有获取年份和期间时，需要被调用
        tableAcctData.Columns("DBType").DataType = GetType(DbType)
        tableAcctData.Columns.Add("UID")
        tableAcctData.Columns.Add("PWD")
        tableAcctData.Columns.Add("DispName")

        If Common.CheckEmpty(tableData) Then Exit Function
        For i As Integer = 0 To tableData.Rows.Count - 1
            If Common.FormatValue(tableData.Rows(i).Item(0), Enums.iDataFormat.Str, Nothing, -1) <> "" Then
                sServerName = Common.FormatValue(tableData.Rows(i).Item(0), Enums.iDataFormat.Str, Nothing, -1)
                ' The year text is converted implicitly to Long. It is later concatenated into
                ' ZtName and into the database name.
                lngZTH = Common.FormatValue(tableData.Rows(i).Item(2), Enums.iDataFormat.Str, Nothing, -1)
                sDispName = Common.FormatValue(tableData.Rows(i).Item(1), Enums.iDataFormat.Str, Nothing, -1)
                sDatabase = Common.FormatValue(tableData.Rows(i).Item(3), Enums.iDataFormat.Str, Nothing, -1)

                rowData = tableAcctData.NewRow
                rowData("ZtBh") = sServerName
                ' ZtBh is the account code, and ZtName joins code, year and name: code "001", year
                ' 2021 and name "Main" give "001|2021 Main".
                rowData("ZtName") = sServerName & "|" & lngZTH & " " & sDispName
                rowData("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
                ' The latest year uses the stored database name, and older years append the year
                ' to it. With dbname "acc001" and latest year 2023, the 2023 row gets "acc001" and
                ' the 2021 row gets "acc0012021".
                rowData("Database") = IIf(lngZTH = Common.FormatValue(tableData.Rows(i).Item(4), Enums.iDataFormat.Int, Nothing, -1), sDatabase, sDatabase & lngZTH)

                ' 以下几行数据，将数据库类型，UID PWD传到创建数据库之中
                rowData("DBType") = Me.CurrentMainConfig.DataBaseType
                rowData("UID") = Me.CurrentMainConfig.ConnectParamter.User
                rowData("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                rowData("DispName") = sDispName

                tableAcctData.Rows.Add(rowData)
            End If
        Next
        OnLoadAcct = tableAcctData
    End Function
    ''' <summary>
    ''' 获取表名
    ''' </summary>
    ''' <param name="sTableName">表名</param>
    ''' <param name="sAliasName">别名</param>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' On Oracle the name is schema-qualified: fn_TBName("accper", "u") gives "NGSoft.accper u"
        ' after OnLoadAcct, and uses the chosen owner in multi-account mode. The branch follows the
        ' main config's type, not the row's DBType.
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            ' CurrentRowItem must already be set when this path runs, since its Name becomes the
            ' schema.
            If m_DBName = "" Then
                fn_TBName = CurrentRowItem.Name & "." & sTableName
            Else
                fn_TBName = m_DBName & "." & sTableName
            End If
        Else
            fn_TBName = sTableName
        End If
        ' Outside Oracle the name is returned as given, plus any alias: fn_TBName("fg_acco", "b")
        ' gives "fg_acco b", and fn_TBName("gl_def") gives "gl_def".
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName

    End Function


    ''' <summary>
    ''' No company name is read from the source, so every account gets the empty result.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        GetCompanyName = ""
    End Function
    ''' <summary>
    ''' 获取年份
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        '-------默认获取方法,获取年份，注意如果是默认自动获取，要用 currentyear设置

        GetYears = Nothing
        ' Derives the year range from voucher dates in gl_trn01. The date is rendered as text
        ' (to_char on Oracle, convert style 102, yyyy.mm.dd, otherwise) and its first four
        ' characters are kept. Only the first and last distinct years matter: rows 2019 and 2022
        ' produce 2019, 2020, 2021 and 2022, filling in years that have no vouchers. With no
        ' voucher rows, the function returns Nothing.
        Dim listRowItems As New List(Of Integer), lngEndYear As Integer, lngBegYear As Integer
        '从凭证中获取
        Dim sSQL As String
        Dim tableYears As DataTable
        sSQL = "select distinct " & SQLOperator.GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), CStr(IIf(CInt(CurrentRowItem.ExpPara("DBType")) = DataProvider.DbCate.Oracle, "to_char(tr_date,'yyyy.mm.dd')", "convert(varchar(10),tr_date,102)")), 1, 4) '这里为了考虑多库导入
        sSQL &= vbCrLf & " from " & fn_TBName("gl_trn01")
        sSQL &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        tableYears = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(tableYears) Then Exit Function
        ' Text ordering of four-digit years matches numeric order, so the first and last rows are
        ' the earliest and latest years. Each is converted implicitly to Integer.
        lngBegYear = tableYears.Rows(0).Item(0)
        lngEndYear = tableYears.Rows(tableYears.Rows.Count - 1).Item(0)

        For i As Integer = lngBegYear To lngEndYear
            listRowItems.Add(i)
        Next
        GetYears = listRowItems
    End Function
    ''' <summary>
    ''' 获取期间
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        ' Returns the accper numbers for CurrentRowItem.BegYear in ascending order, starting at
        ' the value stored under id 1 in gl_def, which is read through A3_Option. With accper rows
        ' 1 to 12 and a stored value of 3, the list is 3 to 12. No matching rows returns Nothing.
        GetPeriods = Nothing
        Dim sSQL As String
        Dim tablePeriod As DataTable = Nothing
        Dim listRowItems As New List(Of Integer)
        sSQL = "select accper "
        sSQL &= " from " & fn_TBName("accper")
        sSQL &= " where uyear= " & Me.CurrentRowItem.BegYear
        sSQL &= " and accper >=" & Common.FormatValue(A3_Option("1"), Enums.iDataFormat.Int, 0, -1)
        sSQL &= " order by accper"
        CurrentRowItem.ItemConn.CommandText = sSQL
        tablePeriod = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(tablePeriod) Then Exit Function
        For i As Integer = 0 To tablePeriod.Rows.Count - 1
            listRowItems.Add(tablePeriod.Rows(i).Item(0))
        Next
        GetPeriods = listRowItems
    End Function

#Region "Common functions"
    ''' <summary>
    ''' Reads the title column of the gl_def row whose id equals sID, through the current item's
    ''' connection. sID is inserted unquoted, so it must be numeric text. A matching row must exist,
    ''' because Rows(0) is read without a check.
    ''' </summary>
    Private Function A3_Option(sID As String) As String
        Dim sSQL As String
        Dim tableOption As DataTable
        sSQL = "select title from " & fn_TBName("gl_def") & " where id = " & sID
        CurrentRowItem.ItemConn.CommandText = sSQL
        tableOption = CurrentRowItem.ItemConn.GetDataTable
        Return tableOption.Rows(0).Item(0)
    End Function
#End Region

    ''' <summary>
    ''' Hands the result of the inherited GetDefineData to TranData unchanged; no query is built
    ''' here.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        '----无论什么产品转入这一张表，
        Dim sSQL As String
        ' Each source column is followed by AppendColName with a target name, the pattern every
        ' Transfer query uses to label its columns. The year is compared as a quoted literal, as
        ' in uyear = '2021'.
        sSQL = "SELECT accper" & AppendColName("IntPeriod")
        sSQL &= vbCrLf & ",begindt" & AppendColName("StartPeriod")
        sSQL &= vbCrLf & ",enddt " & AppendColName("EndPeriod")
        sSQL &= vbCrLf & " FROM " & fn_TBName("accper")
        sSQL &= vbCrLf & " Where uyear = '" & CurrentRowItem.Year & "'"
        sSQL &= vbCrLf & " ORDER BY accper"
        TransferPeriod = CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Lists every auxiliary item from five tables as a flat list tagged with a type code: C
    ''' customers, S suppliers, E employees, D departments, P projects. Only the first SELECT labels
    ''' its columns, because a UNION ALL takes its column names from its first branch. ORDER BY 1,2
    ''' sorts by type code, then item code. The same five letters are used in TransferAccount and
    ''' TransferProjectType.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        sSQL &= vbCrLf & " SELECT " & "'C'" & AppendColName("ProjTypeCode") '客户核算
        sSQL &= vbCrLf & ",compno" & AppendColName("ProjCode")
        sSQL &= vbCrLf & ",compname" & AppendColName("ProjName")
        ' Every item gets an empty parent, level 1 and detail flag 1, so no hierarchy is passed
        ' on.
        sSQL &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjLevel")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sSQL &= vbCrLf & " FROM " & fn_TBName("customfile")
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT " & "'S'" '供应商核算
        sSQL &= vbCrLf & ",compno"
        sSQL &= vbCrLf & ",compname"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " FROM " & fn_TBName("supplyfile")
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT " & "'E'" '员工核算
        sSQL &= vbCrLf & ",empno"
        sSQL &= vbCrLf & ",lastname"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from " & fn_TBName("employee")
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT " & "'D'" '部门核算
        sSQL &= vbCrLf & ",deptno"
        sSQL &= vbCrLf & ",deptname"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from " & fn_TBName("dept")
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT " & "'P'" '项目核算
        sSQL &= vbCrLf & ",proj_code"
        sSQL &= vbCrLf & ",proj_name"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from " & fn_TBName("fg_item")
        sSQL &= vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        ' Produces the five type codes with their names: English when the row's DBType is vBaseDB,
        ' Chinese otherwise, with the two queries identical apart from that. Each branch is a
        ' SELECT DISTINCT of two constants from a table, so a type appears only when its table has
        ' at least one row; an empty employee table drops the E row.
        Dim sSQL As String = ""
        '////////////---- 获取核算类别
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.vBaseDB Then
            sSQL = ""
            sSQL &= vbCrLf & " SELECT distinct " & "'C'" & AppendColName("ProjTypeCode") '客户核算
            sSQL &= vbCrLf & " ,'Customer'" & AppendColName("ProjTypeName")
            sSQL &= vbCrLf & " from " & fn_TBName("customfile")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'S'" & ",'Supplier'"
            sSQL &= vbCrLf & " from " & fn_TBName("supplyfile")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'E'" & ",'Employee'"
            sSQL &= vbCrLf & " from " & fn_TBName("employee")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'D'" & ",'Department'"
            sSQL &= vbCrLf & " from " & fn_TBName("dept")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'P'" & ",'Project'"
            sSQL &= vbCrLf & " from " & fn_TBName("fg_item")
            sSQL &= vbCrLf & " order by 1"
        Else
            sSQL = ""
            sSQL &= vbCrLf & " SELECT distinct " & "'C'" & AppendColName("ProjTypeCode") '客户核算
            sSQL &= vbCrLf & " ,'客户核算'" & AppendColName("ProjTypeName")
            sSQL &= vbCrLf & " from " & fn_TBName("customfile")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'S'" & ",'供应商核算'"
            sSQL &= vbCrLf & " from " & fn_TBName("supplyfile")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'E'" & ",'人员核算'"
            sSQL &= vbCrLf & " from " & fn_TBName("employee")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'D'" & ",'部门核算'"
            sSQL &= vbCrLf & " from " & fn_TBName("dept")
            sSQL &= vbCrLf & " union all"
            sSQL &= vbCrLf & " SELECT distinct " & "'P'" & ",'项目核算'"
            sSQL &= vbCrLf & " from " & fn_TBName("fg_item")
            sSQL &= vbCrLf & " order by 1"
        End If
        TransferProjectType = CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Maps chart-of-accounts rows from fg_acco. Every CASE is built by SQLOperator.GetSQLCase for
    ''' the row's DBType. AcctCate is the first character of the code, and AcctDC is 1 when ac_bala
    ''' is '1' and -1 otherwise.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT ac_code" & AppendColName("AcctCode")
        sSQL &= vbCrLf & ",ac_name" & AppendColName("AcctName")
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), "ac_code", 1, 1) & AppendColName("AcctCate") '科目类别
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_bala='1'", "1", "-1") & AppendColName("AcctDC")
        ' AcctProjCount adds five 0/1 flags. Because ac_char holds one value per row, at most one
        ' of the customer, supplier and individual flags is set: an account with ac_char '3' and
        ' ac_dept '1' counts 2.
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='3'", "1", "0") '客户
        sSQL &= vbCrLf & "+" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='4'", "1", "0") '供应商
        sSQL &= vbCrLf & "+" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='5'", "1", "0") '个人
        sSQL &= vbCrLf & "+" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_dept='1'", "1", "0") '部门
        sSQL &= vbCrLf & "+" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_proj='1'", "1", "0") & AppendColName("AcctProjCount")

        ' The five code columns carry the matching type letter or NULL in fixed positions. For
        ' that same account, AcctProjTypeCode1 is 'C', AcctProjTypeCode4 is 'D' and the other
        ' three are NULL.
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='3'", "'C'", "NULL") & AppendColName("AcctProjTypeCode1") '客户
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='4'", "'S'", "NULL") & AppendColName("AcctProjTypeCode2") '供应商
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='5'", "'E'", "NULL") & AppendColName("AcctProjTypeCode3") '个人
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_dept='1'", "'D'", "NULL") & AppendColName("AcctProjTypeCode4") '部门
        sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_proj='1'", "'P'", "NULL") & AppendColName("AcctProjTypeCode5") '项目

        sSQL &= vbCrLf & " From " & fn_TBName("fg_acco")
        sSQL &= vbCrLf & " Order by ac_code"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Builds one UNION ALL query of balances as at the start of CurrentRowItem.BegPeriod. It
    ''' starts with a roll-up per account over all accounts whose code begins with it, then adds one
    ''' block each for customer, supplier, individual, department and project detail. By position,
    ''' columns 2 to 6 hold the customer, supplier, individual, department and project code, and
    ''' each block fills only its own columns. Column names come from the first block only.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        '余额表，利用已经生成的余额表
        Dim sSQL As String = ""
        sSQL = "SELECT p.ac_code " & AppendColName("AcctCode")
        Dim sMid As String
        ' The roll-up block has no auxiliary codes, so the five code columns are NULL and the loop
        ' only attaches their names.
        For i As Integer = 1 To 5
            sSQL &= vbCrLf & ",NULL"
            Select Case i
                Case 1
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode1") '客户
                Case 2
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode2") '供应商
                Case 3
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode3") '个人
                Case 4
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode4") '部门
                Case 5
                    sSQL &= vbCrLf & AppendColName("AcctProjTypeCode5") '项目
            End Select
        Next

        sMid = ""
        ' The movement term adds debit minus credit for each period before BegPeriod. With
        ' BegPeriod 3 it adds de_ap01 - cr_ap01 + de_ap02 - cr_ap02; with BegPeriod 1 it is empty.
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        ' For each detail row, bf_bala is added to the movement multiplied by the detail account's
        ' sign (1 when b.ac_bala is '1', else -1), and the summed result is multiplied by the
        ' parent's sign. For bf_bala 100 and a movement of 20, under a credit-side detail and a
        ' debit-side parent, this gives (100 + 20 × -1) × 1 = 80.
        sSQL &= vbCrLf & ",sum(" & N2Z("b.bf_bala")
        sSQL &= vbCrLf & " + (" & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sMid & ")"
        sSQL &= vbCrLf & " * " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & ")"
        sSQL &= vbCrLf & " * " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegBal")

        ' BegQty repeats the formula on gl_quan's acp/pay quantity columns. The left join keeps
        ' accounts that have no quantity row, and N2Z turns their NULLs into 0.
        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & N2Z("s.bf_bala")
        sSQL &= vbCrLf & "+ (" & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sMid & ")"
        sSQL &= vbCrLf & "* " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & ")"
        sSQL &= vbCrLf & " * " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegQty")

        sSQL &= vbCrLf & " From (" & fn_TBName("fg_acco", "b")
        sSQL &= vbCrLf & " left join " & fn_TBName("gl_quan", "s")
        sSQL &= vbCrLf & " on b.ac_code = s.ac_code )"
        ' The LIKE self-join pairs each account p with every account b whose code starts with p's
        ' code, p itself included, so p "1001" collects both "1001" and "100101".
        sSQL &= vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
        'p为上级科目,b为明细科目
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            ' Oracle concatenates with ||, and the other dialects use +.
            sSQL &= vbCrLf & " on b.ac_code Like p.ac_code || '%' "
        Else
            sSQL &= vbCrLf & " on b.ac_code Like p.ac_code + '%' "
        End If
        ' p.ac_bala is grouped as well because the parent's sign is applied outside the SUM.
        sSQL &= vbCrLf & " Group by p.ac_code,p.ac_bala "

        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '1, 客户
        sSQL &= vbCrLf & " SELECT " & "f.ac_code "
        ' Customer block: balances come from cu_total and quantities from cu_quan, matched on
        ' customer and account and limited to accounts with ac_char '3'. Here the account sign
        ' multiplies the whole of the opening value, yearly totals and earlier-period movement. In
        ' the roll-up block, by contrast, bf_bala is added unsigned.
        sSQL &= vbCrLf & ",b.compno,'','','',''"
        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"

        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("s.bf_init") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"

        sSQL &= vbCrLf & "From (" & fn_TBName("cu_total", "b")
        sSQL &= vbCrLf & " left join " & fn_TBName("cu_quan", "s")
        sSQL &= vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code )"
        sSQL &= vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSQL &= vbCrLf & " on f.ac_char='3' and f.ac_code=b.ac_code"
        sSQL &= vbCrLf & " group by f.ac_code,b.compno"

        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '2, 供应商
        sSQL &= vbCrLf & " SELECT " & "f.ac_code "
        ' Supplier block: the same formulas over ve_total and ve_quan, limited to ac_char '4',
        ' with the code in column 3.
        sSQL &= vbCrLf & ",'',b.compno,'','',''"
        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"

        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("s.bf_init") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"

        sSQL &= vbCrLf & " From (" & fn_TBName("ve_total", "b")
        sSQL &= vbCrLf & " left join " & fn_TBName("ve_quan", "s")
        sSQL &= vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code)"
        sSQL &= vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSQL &= vbCrLf & " on f.ac_char='4' and f.ac_code=b.ac_code"
        sSQL &= vbCrLf & " group by f.ac_code,b.compno"

        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '3, 个人
        sSQL &= vbCrLf & " SELECT " & "f.ac_code "
        ' Individual block: gl_indi is comma-joined to accounts with ac_char '5'. It has no
        ' quantity source, so BegQty is the constant 0.
        sSQL &= vbCrLf & ",'','',b.indivi,'',''"
        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"
        sSQL &= vbCrLf & ",0"

        sSQL &= vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sSQL &= vbCrLf & " ," & fn_TBName("gl_indi", "b")
        sSQL &= vbCrLf & " where f.ac_char='5'"
        sSQL &= vbCrLf & " and f.ac_code=b.ac_code"
        sSQL &= vbCrLf & " group by f.ac_code,b.indivi"

        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '4, 部门
        sSQL &= vbCrLf & " SELECT " & "f.ac_code "
        ' Department block: gl_dept balances and gl_dequan quantities, matched on department and
        ' account, for accounts flagged ac_dept '1'.
        sSQL &= vbCrLf & ",'','','',b.deptno,''"
        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"

        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("s.bf_bala") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"
        sSQL &= vbCrLf & " From (" & fn_TBName("gl_dept", "b")
        sSQL &= vbCrLf & " left join " & fn_TBName("gl_dequan", "s")
        sSQL &= vbCrLf & " on b.deptno = s.deptno and b.ac_code = s.ac_code )"
        sSQL &= vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSQL &= vbCrLf & " on f.ac_dept='1' and f.ac_code=b.ac_code"
        sSQL &= vbCrLf & " group by f.ac_code,b.deptno"

        sSQL &= vbCrLf & vbCrLf & " union all" & vbCrLf
        '5, 项目
        sSQL &= vbCrLf & " SELECT " & "f.ac_code "
        ' Project block: gl_proj rows for accounts flagged ac_proj '1'. The department code sits
        ' in column 5 beside the project code in column 6, and the grouping keeps each
        ' department/project pair apart.
        sSQL &= vbCrLf & ",'','','',b.deptno,b.proj_code"
        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sMid &= " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sMid & ")"
        sSQL &= vbCrLf & ")"

        sMid = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            ' Project quantities come from gl_proj itself, using its own quantity columns:
            ' de_quap/cr_quap per period, and bf_qubala with de_qusum/cr_qusum for the year.
            sMid &= " + " & N2Z("b.de_quap" & Format(i, "00")) & " - " & N2Z("b.cr_quap" & Format(i, "00"))
        Next
        sSQL &= vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1")
        sSQL &= vbCrLf & " * (" & N2Z("b.bf_qubala") & " + " & N2Z("b.de_qusum") & " - " & N2Z("b.cr_qusum") & sMid & ")"
        sSQL &= vbCrLf & ")"

        sSQL &= vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sSQL &= vbCrLf & " ," & fn_TBName("gl_proj", "b")
        sSQL &= vbCrLf & " where f.ac_proj='1'"
        sSQL &= vbCrLf & " and f.ac_code=b.ac_code"
        sSQL &= vbCrLf & " group by f.ac_code,b.deptno,b.proj_code"
        sSQL &= vbCrLf & " Order By 1"
        ' The loop appends 2 to 6, giving ORDER BY 1,2,3,4,5,6, so the union is sorted by account
        ' and then by the five code columns.
        For i As Integer = 1 To 5
            sSQL &= vbCrLf & "," & CStr(i + 1)
        Next

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns the null-substitution expression that SQLOperator.GetSQLIsNull builds for the
    ''' current row's DBType, with 0 as the default replacement.
    ''' </summary>
    Private Function N2Z(sField As String, Optional ByVal sDevalutValue As String = "0") As String
        '用于取值无的话，按0来填，否则进行运算时，取null时会认为此行所有数据都是0
        N2Z = SQLOperator.GetSQLIsNull(CInt(CurrentRowItem.ExpPara("DBType")), sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each query gives, per account rolled
    ''' up over its prefix matches as in TransferBalance, the opening balance and quantity for that
    ''' period plus its debit and credit amounts and quantities. sSQL is reassigned at the start of
    ''' each pass, so periods are never unioned. The first failed TranData stops the loop and
    ''' returns False after the earlier periods were already sent, and an empty period range returns
    ''' True without sending anything.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""
        Dim sMid As String '中间变量
        Dim sClientDebitBalFieldName As String
        Dim sClientDebitQtyFieldName As String
        Dim sClientCreditBalFieldName As String
        Dim sClientCreditQtyFieldName As String
        '############################################################################################
        For lngIntPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = "SELECT p.ac_code " & AppendColName("Code")
            sSQL &= vbCrLf & "," & lngIntPeriod & AppendColName("IntPeriod")
            '----------------------------------------- 期初
            sMid = ""
            sClientDebitBalFieldName = ""
            sClientCreditBalFieldName = ""
            ' The running movement starts at period 1, as in TransferBalance. For period 5 it adds
            ' columns 01 to 04; for period 1 it adds nothing.
            For i As Integer = 1 To lngIntPeriod - 1
                sMid &= " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
            Next
            ' The period's own debit and credit columns are saved for the movement sums: for
            ' period 5 they are de_ap05 and cr_ap05, each wrapped by N2Z.
            sClientDebitBalFieldName = N2Z("b.de_ap" & Format(lngIntPeriod, "00"))
            sClientCreditBalFieldName = N2Z("b.cr_ap" & Format(lngIntPeriod, "00"))
            sSQL &= vbCrLf & ",sum(" & N2Z("b.bf_bala")
            sSQL &= vbCrLf & " + (" & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sMid & ")"
            sSQL &= vbCrLf & " * " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
            sSQL &= vbCrLf & ")"
            sSQL &= vbCrLf & " * " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegBal")
            sMid = ""
            sClientDebitQtyFieldName = ""
            sClientCreditQtyFieldName = ""
            For i As Integer = 1 To lngIntPeriod - 1
                sMid &= " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
            Next
            ' Quantities follow the same pattern on gl_quan, using the period's own acp_ap and
            ' pay_ap columns for DebitQty and CreditQty.
            sClientDebitQtyFieldName = N2Z("s.acp_ap" & Format(lngIntPeriod, "00"))
            sClientCreditQtyFieldName = N2Z("s.pay_ap" & Format(lngIntPeriod, "00"))
            sSQL &= vbCrLf & ",sum(" & N2Z("s.bf_bala")
            sSQL &= vbCrLf & "+ (" & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sMid & ")"
            sSQL &= vbCrLf & "* " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
            sSQL &= vbCrLf & ")"
            sSQL &= vbCrLf & " * " & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegQty")
            '----------------------------------------- 本期发生
            sSQL &= vbCrLf & ",sum(" & sClientDebitBalFieldName & ")" & AppendColName("DebitBal")
            ' The period sums run over the matched accounts without the balance-side signs that
            ' BegBal and BegQty apply.
            sSQL &= vbCrLf & ",sum(" & sClientCreditBalFieldName & ")" & AppendColName("CreditBal")
            sSQL &= vbCrLf & ",sum(" & sClientDebitQtyFieldName & ")" & AppendColName("DebitQty")
            sSQL &= vbCrLf & ",sum(" & sClientCreditQtyFieldName & ")" & AppendColName("CreditQty")

            sSQL &= vbCrLf & " From (" & fn_TBName("fg_acco", "b")
            sSQL &= vbCrLf & " left join " & fn_TBName("gl_quan", "s")
            sSQL &= vbCrLf & " on b.ac_code = s.ac_code )"
            sSQL &= vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
            'p为上级科目,b为明细科目
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                sSQL &= vbCrLf & " on b.ac_code Like p.ac_code || '%' "
            Else
                sSQL &= vbCrLf & " on b.ac_code Like p.ac_code + '%' "
            End If
            sSQL &= vbCrLf & " Group by p.ac_code,p.ac_bala "
            sSQL &= vbCrLf & " Order by 1 "

            If Not CurrentTransfer.TranData(sSQL) Then Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Builds one UNION ALL query with a SELECT per period from BegPeriod to EndPeriod, each
    ''' reading that period's voucher table, so period 3 reads gl_trn03. Every branch emits 20
    ''' columns in the same order, with the period number as a constant. The final ORDER BY
    ''' 2,4,5,19,20 sorts by date, voucher group, voucher number, line id, and then the gl_projtr
    ''' row id (0 in the old layout).
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        TransferVoucher = False
        Dim sSQL As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' The separator goes before every branch except the first, so the text never starts
            ' with UNION ALL.
            If i > CurrentRowItem.BegPeriod Then sSQL &= vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            sSQL &= vbCrLf & " Select " & "null" & AppendColName("Flag")
            sSQL &= vbCrLf & ",a.tr_date" & AppendColName("MakeDate")
            ' Each branch labels its rows with its loop period. The voucher group name is then
            ' looked up by a scalar subquery on gl_trtype matching a.tr_type, which gives NULL for
            ' a type with no entry.
            sSQL &= vbCrLf & "," & i & AppendColName("IntPeriod")
            '凭证字
            sSQL &= vbCrLf & ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) " & AppendColName("VchGroup")
            sSQL &= vbCrLf & ",a.tr_num" & AppendColName("GroupNum")
            sSQL &= vbCrLf & ",a.tr_bills" & AppendColName("AttachmentCount")
            sSQL &= vbCrLf & ",a.ac_code" & AppendColName("AcctCode")

            ' A3_IsOldVer runs its query on each pass, so the layout is chosen separately for
            ' every period.
            If A3_IsOldVer() Then
                '老版本直接取凭证表上的辅助核算项目
                sSQL &= vbCrLf & ",a.tr_custom" & AppendColName("ProjCode1")
                sSQL &= vbCrLf & ",a.tr_vendor" & AppendColName("ProjCode2")
                sSQL &= vbCrLf & ",a.tr_indivi" & AppendColName("ProjCode3")
                sSQL &= vbCrLf & ",a.tr_dept" & AppendColName("ProjCode4")
                sSQL &= vbCrLf & ",a.tr_proj" & AppendColName("ProjCode5")
                sSQL &= vbCrLf & ",a.tr_note" & AppendColName("Summary")
                sSQL &= vbCrLf & ",a.tr_de" & AppendColName("DebitBal")
                sSQL &= vbCrLf & ",a.tr_cr" & AppendColName("CreditBal")
                ' Quantity goes to the debit column only when the line has a debit amount, and to
                ' the credit column only when it has a credit amount.
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_de is null", "0", "a.quantity") & AppendColName("DebitQty")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_cr is null", "0", "a.quantity") & AppendColName("CreditQty")
                sSQL &= vbCrLf & ",a.producer" & AppendColName("MakeUser")
                ' The old layout has no split rows, so column 20 is the constant 0.
                sSQL &= vbCrLf & ",a.id,0 "
                sSQL &= vbCrLf & " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
            Else
                ' The new layout left-joins gl_projtr on line id and date, keeping only split rows
                ' with a nonzero amount. A line with such splits yields one row per split,
                ' carrying the split's codes, note, amounts and quantity. A line without them
                ' keeps its own values, because every CASE falls back to a.* when p.trn_id is
                ' null.
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_custom", "p.tr_custom")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_dept", "p.tr_dept")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_proj", "p.tr_proj")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_note", "p.tr_note")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_de", "p.tr_de")
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_cr", "p.tr_cr")
                ' The debit/credit quantity test still looks at the voucher line's own tr_de and
                ' tr_cr, while the quantity comes from the split when one matched.
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_de is null", "0", SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.quantity", "p.quantity"))
                sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_cr is null", "0", SQLOperator.GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.quantity", "p.quantity"))
                sSQL &= vbCrLf & ",a.producer"
                sSQL &= vbCrLf & ",a.id,p.id "
                sSQL &= vbCrLf & " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
                sSQL &= vbCrLf & " left join " & fn_TBName("gl_projtr", "p")
                sSQL &= vbCrLf & " on a.id=p.trn_id and a.tr_date=p.tr_date"
                sSQL &= vbCrLf & " and (p.tr_cr<>0 or p.tr_de<>0)"
            End If

        Next

        sSQL &= vbCrLf & " Order by 2,4,5"
        sSQL &= vbCrLf & "," & 19
        sSQL &= vbCrLf & "," & 20

        TransferVoucher = CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Probes gl_projtr with a count query. It returns True only when Common.CheckEmpty flags the
    ''' result or its first value is blank; any returned count, including 0, gives False.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean
        '旧版没有此表
        Dim sSQL As String
        Dim tableOld As DataTable = Nothing
        sSQL = "select count(*) " & " from " & fn_TBName("gl_projtr") & " where tr_id=0"
        CurrentRowItem.ItemConn.CommandText = sSQL
        tableOld = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(tableOld) Then Return True
        If tableOld.Rows(0).Item(0).ToString = "" Then Return True
        Return False
    End Function

#Region "进销存"
    ''' <summary>
    ''' Product classes are passed on as a flat list, with an empty parent, level 1 and detail flag
    ''' 1 for every class.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT prdclass" & AppendColName("ICCode")
        sSQL &= vbCrLf & ",prdname" & AppendColName("ICName")
        sSQL &= vbCrLf & ",''" & AppendColName("ICParent")
        sSQL &= vbCrLf & ",1" & AppendColName("ICLevel")
        sSQL &= vbCrLf & ",1" & AppendColName("ICIsDetail")
        sSQL &= vbCrLf & " From " & fn_TBName("prdclass")
        sSQL &= vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        sSQL = "SELECT itemtype" & AppendColName("ICTypeCode")
        sSQL &= vbCrLf & ",typename" & AppendColName("ICTypeName")
        sSQL &= vbCrLf & " From " & fn_TBName("itemtype")
        sSQL &= vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Joins each item to the unit row whose msunit matches the item's and whose um_um equals that
    ''' same code. Only items with such a unit row are returned, and the unit name becomes
    ''' ICItemUnit. Sale and purchase prices are fixed at 0.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        '要处理一下材料单位，
        Dim sSQL As String = ""
        sSQL = "SELECT i.itemno" & AppendColName("ICItemCode")
        sSQL &= vbCrLf & ",i.itemname" & AppendColName("ICItemName")
        sSQL &= vbCrLf & ",i.prdclass" & AppendColName("ICCateCode")
        sSQL &= vbCrLf & ",i.itemtype" & AppendColName("ICTypeCode")
        sSQL &= vbCrLf & ",i.descript" & AppendColName("ICItemModel")
        sSQL &= vbCrLf & ",u.msname" & AppendColName("ICItemUnit") '结算单位
        sSQL &= vbCrLf & ",i.planprc" & AppendColName("PlanPrice")
        sSQL &= vbCrLf & ",0" & AppendColName("SalePrice")
        sSQL &= vbCrLf & ",0" & AppendColName("BuyPrice")

        ' primtdno maps to PriceFlag as 1→1, 2→2, 4→3, 5→4, 6→5 and 7→6; any other value, 3 and
        ' NULL included, falls to 2.
        sSQL &= vbCrLf & ",case "
        sSQL &= vbCrLf & " when primtdno = 1 then 1"
        sSQL &= vbCrLf & " when primtdno = 2 then 2"
        sSQL &= vbCrLf & " when primtdno = 4 then 3"
        sSQL &= vbCrLf & " when primtdno = 5 then 4"
        sSQL &= vbCrLf & " when primtdno = 6 then 5"
        sSQL &= vbCrLf & " when primtdno = 7 then 6"
        sSQL &= vbCrLf & " else 2 "
        sSQL &= vbCrLf & " end" & AppendColName("PriceFlag")

        sSQL &= vbCrLf & " FROM " & fn_TBName("itemdata", "i")
        sSQL &= vbCrLf & ", " & fn_TBName("msunit", "u")
        sSQL &= vbCrLf & " where i.msunit=u.msunit"
        sSQL &= vbCrLf & " and u.msunit=u.um_um "
        sSQL &= vbCrLf & " Order by 1 "
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT warehouse" & AppendColName("ICStockCode")
        sSQL &= vbCrLf & ",whname" & AppendColName("ICStockName")
        sSQL &= vbCrLf & " FROM " & fn_TBName("warehouse")
        ' Only warehouses with whtype above 0 are listed. TransferICBal applies the same filter,
        ' so its balances cover the same warehouses.
        sSQL &= vbCrLf & " where whtype > 0"
        sSQL &= vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""
        sSQL = "Select transtype" & AppendColName("ICBussCode")
        sSQL &= vbCrLf & ",transname" & AppendColName("ICBussName")
        ' ICBussTypeFlag is 0 for transqual 1 and 1 for any other value, NULL included.
        sSQL &= vbCrLf & ",case "
        sSQL &= vbCrLf & "   when transqual = 1 then 0"
        sSQL &= vbCrLf & "   else 1"
        sSQL &= vbCrLf & " end" & AppendColName("ICBussTypeFlag")
        sSQL &= vbCrLf & " from " & Me.fn_TBName("transtype")
        sSQL &= vbCrLf & " order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Builds one UNION ALL branch per period from BegPeriod to EndPeriod, each summing per item
    ''' the ec_invtory rows up to and including that period across all qualifying warehouses.
    ''' Opening figures sum rows before the period, receipts and issues sum the period's own rows,
    ''' and closing figures sum every row the WHERE keeps. For an item with period 1 in 10/out 0 and
    ''' period 2 in 5/out 3, the period-2 branch gives opening 10, receipts 5, issues 3 and closing
    ''' 12. An item with no rows by that period is absent from its branch.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        '进销存余额，按 ec_invtory 汇总
        Dim sSQL As String = ""
        Dim lngAccper As Integer
        For lngAccper = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If lngAccper > CurrentRowItem.BegPeriod Then sSQL &= vbCrLf & vbCrLf & " union all " & vbCrLf
            sSQL = sSQL & vbCrLf & " SELECT " & lngAccper & AppendColName("ICBalPeriod")
            sSQL = sSQL & vbCrLf & ",b.itemno" & AppendColName("ICItemCode")
            sSQL = sSQL & vbCrLf & ",sum(case when b.accper < " & lngAccper & " then " & N2Z("b.inqty") & " else 0 end)"
            sSQL = sSQL & vbCrLf & "-sum(case when b.accper < " & lngAccper & " then " & N2Z("b.outqty") & " else 0 end)" & AppendColName("ICBegQty")
            sSQL = sSQL & vbCrLf & ",sum(case when b.accper < " & lngAccper & " then " & N2Z("b.incost") & " else 0 end)"
            sSQL = sSQL & vbCrLf & "-sum(case when b.accper < " & lngAccper & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICBegBal")
            ' The cumulative receipt and issue columns are fixed at 0.
            sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumRecQty")
            sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumRecBal")
            sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumSendQty")
            sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumSendBal")
            sSQL = sSQL & vbCrLf & ",sum(case when b.accper = " & lngAccper & " then " & N2Z("b.inqty") & "   else 0 end)" & AppendColName("ICRecQty")
            sSQL = sSQL & vbCrLf & ",sum(case when b.accper = " & lngAccper & " then " & N2Z("b.incost") & "  else 0 end)" & AppendColName("ICRecBal")
            sSQL = sSQL & vbCrLf & ",sum(case when b.accper = " & lngAccper & " then " & N2Z("b.outqty") & "  else 0 end)" & AppendColName("ICSendQty")
            sSQL = sSQL & vbCrLf & ",sum(case when b.accper = " & lngAccper & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICSendBal")
            sSQL = sSQL & vbCrLf & ",sum(" & N2Z("b.inqty") & " - " & N2Z("b.outqty") & ")" & AppendColName("ICEndQty")
            sSQL = sSQL & vbCrLf & ",sum(" & N2Z("b.incost") & "- " & N2Z("b.outcost") & ")" & AppendColName("ICEndBal")
            ' The difference columns count only items with primtdno 1, as actual cost minus
            ' planned cost. The opening difference covers earlier periods, receipt and issue
            ' differences cover the period itself, and the closing difference covers all kept
            ' rows.
            sSQL = sSQL & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper < " & lngAccper & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICBegDiff")
            sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumRecDiff")
            sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumSendDiff")
            sSQL = sSQL & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & lngAccper & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") else 0 end)" & AppendColName("ICRecDiff")
            sSQL = sSQL & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & lngAccper & " then (" & N2Z("b.outcost") & "- " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICSendDiff")
            sSQL = sSQL & vbCrLf & ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICEndDiff")

            sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("ec_invtory", "b")
            sSQL = sSQL & vbCrLf & "," & fn_TBName("itemdata", "i")
            sSQL = sSQL & vbCrLf & "," & fn_TBName("warehouse", "w")
            sSQL = sSQL & vbCrLf & " where b.accper <= " & lngAccper
            sSQL = sSQL & vbCrLf & " and b.itemno = i.itemno"
            sSQL = sSQL & vbCrLf & " and b.warehouse = w.warehouse"
            sSQL = sSQL & vbCrLf & " and w.whtype >0 "
            ' Grouping by item alone merges every warehouse, and ORDER BY 1,2 sorts the union by
            ' period, then item.
            sSQL = sSQL & vbCrLf & " group by b.itemno"
        Next
        sSQL = sSQL & vbCrLf & " ORDER BY 1,2"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Lists bill lines for periods BegPeriod to EndPeriod inclusive. Each header is left-joined to
    ''' its body lines, the item master and the enterprise table. A header without lines still
    ''' appears once with NULL line columns, and a line whose item or partner is unknown keeps NULL
    ''' names. ORDER BY 1,16 sorts by header id and then by line id, the unnamed last column.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        '单据序时簿
        Dim sSQL As String = ""
        sSQL = "SELECT m.transid" & AppendColName("ICListID")
        sSQL = sSQL & vbCrLf & ",m.transno" & AppendColName("ICTypeCode")
        sSQL = sSQL & vbCrLf & ",m.billno" & AppendColName("ICListNo")
        sSQL = sSQL & vbCrLf & ",m.transdt" & AppendColName("ICListDate")
        sSQL = sSQL & vbCrLf & ",m.warehouse" & AppendColName("ICStockCode")
        sSQL = sSQL & vbCrLf & ",'' " & AppendColName("ICSendStockCode")
        sSQL = sSQL & vbCrLf & ",c.compname" & AppendColName("ICCustomName")
        sSQL = sSQL & vbCrLf & ",b.itemno" & AppendColName("ICItemCode")
        sSQL = sSQL & vbCrLf & ",b.prc" & AppendColName("ICPrice")
        sSQL = sSQL & vbCrLf & ",b.qty" & AppendColName("ICQty")
        sSQL = sSQL & vbCrLf & ",b.mony" & AppendColName("ICAmount")
        sSQL = sSQL & vbCrLf & ",i.planprc" & AppendColName("ICPlanPrice")
        sSQL = sSQL & vbCrLf & ",b.plnmony" & AppendColName("ICPlanAmount")
        sSQL = sSQL & vbCrLf & ",m.descript" & AppendColName("ICSummary")
        sSQL = sSQL & vbCrLf & ",m.filinpsn" & AppendColName("ICMaker")
        sSQL = sSQL & vbCrLf & ",b.lineid"

        sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("billhead", "m")

        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("billbody", "b") & " on m.transid = b.transid "
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("itemdata", "i") & " on b.itemno = i.itemno "
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("enterprise", "c") & " on m.compno = c.compno "

        sSQL = sSQL & vbCrLf & " Where m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL = sSQL & vbCrLf & " Order By 1,16"
        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Hands an empty query text to TranData and returns its result; no purchase query is built
    ''' here.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Hands an empty query text to TranData and returns its result; no sales query is built here.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function
#End Region

    ''' <summary>
    ''' Hands an empty query text to TranData and returns its result; no wage query is built here.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Derives the class tree from code prefixes alone. FAParent is the greatest other code that
    ''' prefixes this one, which among prefixes of one string is the longest. FALevel counts the
    ''' codes that prefix it, itself included, and FAIsDetail is 1 when no other code starts with
    ''' it. With codes 01, 0101 and 010101, class 010101 gets parent 0101, level 3 and detail 1,
    ''' while 01 gets parent NULL, level 1 and detail 0.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        ' The concatenation operator follows the row's DBType: || on Oracle, + elsewhere.
        Dim sCat As String = CStr(IIf(CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle, "||", "+"))
        sSQL = "select c.class_code" & AppendColName("FACode")
        sSQL &= vbCrLf & ",c.class_name" & AppendColName("FAName")
        sSQL &= vbCrLf & ",(select max(class_code) "
        sSQL &= vbCrLf & " from " & fn_TBName("fa_class")
        sSQL &= vbCrLf & " where c.class_code like class_code" & sCat & "'%'"
        sSQL &= vbCrLf & " and class_code <>c.class_code)" & AppendColName("FAParent")
        sSQL &= vbCrLf & ",(select count(*) "
        sSQL &= vbCrLf & " from " & fn_TBName("fa_class")
        sSQL &= vbCrLf & " where c.class_code like class_code" & sCat & "'%')" & AppendColName("FALevel")
        sSQL &= vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sSQL &= vbCrLf & " from " & fn_TBName("fa_class")
        sSQL &= vbCrLf & " where class_code like c.class_code" & sCat & "'%')" & AppendColName("FAIsDetail")
        ' The alias is passed inside the table-name argument. fn_TBName returns the same text,
        ' "fa_class c", as it would with a separate alias, and on Oracle the schema prefix lands
        ' before it.
        sSQL &= vbCrLf & " from " & fn_TBName("fa_class c")
        sSQL &= vbCrLf & " order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns one row per asset card. fa_code serves as both card number and asset code, and the
    ''' depreciation method name comes from a scalar subquery on fa_method, which is NULL when no
    ''' method matches.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""
        sSQL = "select c.class_code" & AppendColName("FACate")
        sSQL &= vbCrLf & ",c.fa_code" & AppendColName("FACardNO")
        sSQL &= vbCrLf & ",c.fa_code" & AppendColName("FACode")
        sSQL &= vbCrLf & ",c.fa_name" & AppendColName("FAName")
        sSQL &= vbCrLf & ",c.spec" & AppendColName("FAModel")
        sSQL &= vbCrLf & ",c.unit" & AppendColName("FAUnit")
        sSQL &= vbCrLf & ",c.quantity" & AppendColName("FAQty")
        sSQL &= vbCrLf & ",c.begindate" & AppendColName("FADate")
        sSQL &= vbCrLf & ",(select meth_name from " & fn_TBName("fa_method") & " where meth_code = c.method)" & AppendColName("FADeprMethod")
        ' depyears is multiplied by 12, so 5 becomes 60.
        sSQL &= vbCrLf & ",c.depyears*12" & AppendColName("FAYear")
        sSQL &= vbCrLf & ",c.cost" & AppendColName("FAOrgValue")
        sSQL &= vbCrLf & ",c.accumu" & AppendColName("FASumDepr")
        sSQL &= vbCrLf & ",c.rate" & AppendColName("FARate")
        sSQL &= vbCrLf & " from " & fn_TBName("fa_card", "c")
        sSQL &= vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Reads depreciation records from fa_change: rows with chan_type 11, a NULL way and mon within
    ''' BegPeriod to EndPeriod, sorted by period and then asset. Voucher group and number are left
    ''' blank.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        sSQL = "select mon" & AppendColName("FAPeriod")
        sSQL &= vbCrLf & ",enterdate" & AppendColName("FADate")
        sSQL &= vbCrLf & ",fa_code" & AppendColName("FACardNo")
        sSQL &= vbCrLf & ",newcost" & AppendColName("FABegOrgValue")
        ' The rate is this period's depreciation over the depreciable amount; 120 / (10000 - 400)
        ' = 0.0125. When newcost equals newremain the rate is NULL.
        sSQL &= vbCrLf & ",newdepvalu/nullif(newcost-newremain,0)" & AppendColName("FACurRate")
        sSQL &= vbCrLf & ",newdepvalu" & AppendColName("FACurDepr")
        sSQL &= vbCrLf & ",''" & AppendColName("FAGroup")
        sSQL &= vbCrLf & ",''" & AppendColName("FAGroupNum")
        sSQL &= vbCrLf & " from " & fn_TBName("fa_change")
        sSQL &= vbCrLf & " where chan_type=11"
        sSQL &= vbCrLf & " and way is null"
        sSQL &= vbCrLf & " and mon between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL &= vbCrLf & " order by 1,3"
        Return CurrentTransfer.TranData(sSQL)
    End Function
End Class
