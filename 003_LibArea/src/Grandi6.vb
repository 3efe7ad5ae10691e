' Reads the account sets of one accounting installation and turns each export area into a single
' SQL statement for the LibFinCollect base class. InstallResults finds the install through the
' registry and its Database.ini, and emits a "server|type" parameter that AutoGet splits back into
' CurrentMainConfig. GetAccounts then builds one FinRowItem per account set, taken from a file
' path, the "NGSoft" user catalogue or a scan of the server, and gives each its own connection
' plus DBType and Database entries in ExpPara. GetYears, GetPeriods and the Transfer methods read
' CurrentRowItem (Code, Year, BegPeriod, EndPeriod, ExpPara) and hand their SQL text to
' CurrentTransfer.TranData. fn_TBName and N2Z adapt table names and null handling to the database
' type, so CurrentRowItem must already hold an account set from GetAccounts before any query
' method runs.
Imports Std
Imports Core
Imports Extend
Imports System.IO
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Security

''' <summary>
''' This reads an i6 installation's data. It locates the install from the registry and Database.ini,
''' lists account sets, and builds one SQL statement per export area, written for I6 (ASA), SQL
''' Server, Sybase or Oracle.
''' </summary>
Public Class Grandi6
    Inherits LibFinCollect
    ''' <summary>
    ''' Schema prefix for fn_TBName. While it is empty, fn_TBName on Oracle falls back to
    ''' CurrentRowItem's Database entry. OnLoadAcct fills it for its catalogue query and then clears
    ''' it, so every later query is qualified with the account set's own schema.
    ''' </summary>
    Private m_DBName As String    '辅助文本

    ''' <summary>
    ''' Sets the defaults the base class starts from and registers the checker lists. Each Checker
    ''' pairs a numeric area code with one table name, and a code repeats once per table. Code 105,
    ''' for example, is listed with seven tables.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' MSSQL stays the type only until AutoGet copies the type from the chosen search result.
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSSQL   '默认数据库
        ' Lets the user pick a *.DB file. A chosen path can reach OnLoadDataFile, which turns an
        ' existing file into a single account-set row named after the file.
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("I6数据文件 (*.DB)", "*.DB", False))

        '总账初始服务
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "fg_acco"))     '--总账--104 科目
        ' These 105 entries name fg_acco and the auxiliary balance tables cu_total, ve_total,
        ' gl_indi, gl_dept and gl_proj, which are the tables joined by the branches of
        ' TransferBalance.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fg_acco"))     '总账----105科目余额表
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_quan"))     '总账----105科目余额表
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_total"))    '总账----105科目余额表
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_total"))    '总账----105科目余额表
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_indi"))     '总账----105科目余额表
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dept"))     '总账----105科目余额表
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_proj"))     '总账----105科目余额表
        ' The 110 entries are fg_acco and gl_acco, the pair that TransferBalanceFull joins for
        ' every period.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fg_acco"))         '总账----110 凭证
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_acco"))         '总账----110 凭证
        ' accper is the table that GetYears, GetPeriods and TransferPeriod read.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "accper"))       '----101会计期间
        ' The five tables listed under 108, and again under 109, are the same five that
        ' TransferProject and TransferProjectType union together.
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
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_trn"))
        '进销存初始服务
        '----201存货分类定义
        '----202存货类型定义
        '----203存货档案设置
        '----204业务类型定义
        '----205仓库档案定义
        '----206库存初始数录入
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "prdclass"))   '----201存货分类定义
        ' The item-side checkers follow the same pattern: one entry per table read by the matching
        ' IC transfer query.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "itemtype"))   '----202存货类型定义
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "itemdata"))    '----203存货档案设置
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "msunit"))    '----203存货档案设置
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "warehouse"))   '----205仓库档案定义
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "transtype"))   '----204业务类型定义
        ' ec_invtory, itemdata and warehouse are the three tables joined in TransferICBal.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ec_invtory"))  '----206库存初始数录入
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "itemdata"))  '----206库存初始数录入
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "warehouse"))  '----206库存初始数录入
        ' The four 207 entries name exactly the tables read by TransferICList: the bill head and
        ' body, itemdata for the plan price and enterprise for the customer name.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billhead"))   '----206库存初始数录入
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billbody"))   '----206库存初始数录入
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "itemdata"))   '----206库存初始数录入
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "enterprise"))   '----206库存初始数录入
    End Sub

    ''' <summary>
    ''' Copies the chosen search result into CurrentMainConfig and returns False on every path. The
    ''' Parameter is the string built by InstallResults, e.g. "NGSOFT|&lt;type&gt;" or
    ''' "&lt;server&gt;|&lt;type&gt;".
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        AutoGet = False

        '格式:"数据库标识|数据库地址"
        If CurrentSearchResult.Parameter = "" Then
            ' An empty Parameter leaves the MSSQL default from Initial and the connection settings
            ' untouched.
            Exit Function
        Else
            ' spParams is late-bound Object, so the text in element 1 is converted at run time
            ' both when assigned to DataBaseType and when compared with the enum value below.
            Dim spParams As Object = Split(CurrentSearchResult.Parameter, "|")
            ' InstallResults wrote the type by concatenating a DbCate value with &, which gives
            ' its numeric text. This line turns that text back into the same enum value.
            Me.CurrentMainConfig.DataBaseType = spParams(1)
            ' Only I6 (ASA) takes the database from the Parameter. For server types only the type is
            ' set here.
            If spParams(1) = DataProvider.DbCate.I6 Then
                ' The database becomes the marker "NGSOFT". GetAccounts later passes the first
                ' part of the Parameter to OnLoadDataFile, which recognises that marker.
                Me.CurrentMainConfig.ConnectParamter.DataBase = spParams(0)
            End If
        End If
        AutoGet = False
    End Function

    ''' <summary>
    ''' Produces at most one search result per machine. The vendor in Database.ini picks the display
    ''' suffix and the type, and the server slot of the parameter is either the "NGSOFT" marker or
    ''' the ServerName from the ini.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        InstallResults = Nothing
        Dim Results As New List(Of SearchParameter)

        Dim CompanyName As String = ""
        Dim dbPath As String
        ' The client key's Root is tried first. The mid-server key is read only when the client
        ' value comes back empty.
        Dim m_root As String = CStr(RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\NG\i6Client", "Root"))
        If m_root = "" Then
            m_root = CStr(RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\NG\i6MidServer", "Root"))
        End If
        ' Database.ini is expected in the DBcnt folder under Root.
        dbPath = m_root & "\DBcnt\Database.ini"
        '检查是否存在
        If System.IO.File.Exists(dbPath) Then
            Dim dbParam As String = ""
            ' Fullname names the ini section that holds ServerName for the server database types.
            Dim mFullName As String = FileOperator.ReadProFile(dbPath, "Database", "Fullname")  '获取账套
            Dim serverName As String = ""
            ' Only the first three letters of the upper-cased Vendor are compared. A Vendor of
            ' "mssql2008" becomes "MSS" and takes the MSSQL branch.
            Dim dbType As String = Left(UCase(FileOperator.ReadProFile(dbPath, "Database", "Vendor")), 3) '数据库类型
            ' CompanyName is set before the vendor test, so it is never empty past this point. An
            ' unrecognised vendor still adds a result, with an empty parameter, which AutoGet then
            ' ignores.
            CompanyName = "i6-URP国际版"
            If dbType = "ASA" Then      'I6
                CompanyName = CompanyName & "@(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.I6) & ")"
                ' The ASA type has no server entry in the ini, so the fixed marker takes the
                ' server slot.
                serverName = "NGSOFT"
                dbParam = serverName & "|" & DataProvider.DbCate.I6
            ElseIf dbType = "MSS" Then   'MSSQL
                CompanyName = CompanyName & "@(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.MSSQL) & ")"
                ' For MSSQL, Sybase and Oracle the server is read from the section named by
                ' Fullname rather than from the Database section.
                serverName = FileOperator.ReadProFile(dbPath, mFullName, "ServerName")
                dbParam = serverName & "|" & DataProvider.DbCate.MSSQL
            ElseIf dbType = "SYB" Then   'SYBASE
                CompanyName = CompanyName & "@(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.SYBASE) & ")"
                serverName = FileOperator.ReadProFile(dbPath, mFullName, "ServerName") 'i6DB_00
                dbParam = serverName & "|" & DataProvider.DbCate.SYBASE
            ElseIf dbType = "ORA" Then   'ORACLE
                CompanyName = CompanyName & "@(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.ORACLE) & ")"
                serverName = FileOperator.ReadProFile(dbPath, mFullName, "ServerName") 'i6DB_00
                dbParam = serverName & "|" & DataProvider.DbCate.ORACLE
            End If

            If CompanyName <> "" Then
                Results.Add(New SearchParameter(CompanyName, dbParam))
            End If
        End If

        InstallResults = Results
    End Function

    ''' <summary>
    ''' Fills the account-set list shown to the user. Whichever loader runs, its table has the same
    ''' eight columns (ZtBh, ZtName, Database, ServerName, DBType, UID, PWD, DispName), and each row
    ''' becomes one FinRowItem with its own provider.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        GetAccounts = Nothing
        Dim Items As New List(Of FinRowItem)
        Dim tmITem As FinRowItem
        Dim tmpTable As DataTable = Nothing

        '区分数据库装入
        If Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.I6 Then
            ' For I6 (ASA) the part of the Parameter before '|', NGSOFT or a file path, is passed to
            ' OnLoadDataFile.
            tmpTable = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
        Else
            ' Normal loading reads the account sets listed in the NGSoft catalogue through
            ' OnLoadAcct. Any other LoadCate scans the server's databases or schemas for an ACCPER
            ' table through OnLoadAcctMore.
            If Me.AccountLoadCate = StdEnum.LoadCate.Normal Then   '正常装账套
                tmpTable = OnLoadAcct()
            Else
                tmpTable = OnLoadAcctMore()
            End If
        End If

        ' When CheckEmpty reports the table empty, the function returns Nothing rather than an
        ' empty list.
        If Core.Common.CheckEmpty(tmpTable) Then
            Exit Function
        End If
        For LoopCounter As Integer = 0 To tmpTable.Rows.Count - 1
            tmITem = New FinRowItem
            tmITem.Code = tmpTable.Rows(LoopCounter).Item("ZtBh")
            tmITem.Name = tmpTable.Rows(LoopCounter).Item("ZtName")
            tmITem.CompanyName = tmpTable.Rows(LoopCounter).Item("DispName")
            ' fn_TBName, N2Z and every SQLOperator call in this class read these two ExpPara
            ' entries, so each query is shaped for the account set's own database type and schema.
            tmITem.ExpPara.Add("DBType", tmpTable.Rows(LoopCounter).Item("DBType"))
            tmITem.ExpPara.Add("Database", tmpTable.Rows(LoopCounter).Item("Database"))

            '建立"ItemConn"
            tmITem.ItemConn = ConnectService.Instance.CreateProvider(tmpTable.Rows(LoopCounter).Item("DBType"), _
                                                                     tmpTable.Rows(LoopCounter).Item("Database"), _
                                                                     tmpTable.Rows(LoopCounter).Item("ServerName"), _
                                                                     tmpTable.Rows(LoopCounter).Item("UID"), _
                                                                     tmpTable.Rows(LoopCounter).Item("PWD"))
            ' Each item owns a separate connection, which GetYears, GetPeriods and the Transfer
            ' methods later use through CurrentRowItem.ItemConn.
            Items.Add(tmITem)
        Next
        GetAccounts = Items
    End Function

    ''' <summary>
    ''' Turns one file path or marker into account-set rows. An empty argument falls back to
    ''' ConnectParamter.DataBase, which AutoGet sets to "NGSOFT" for the I6 type. The marker,
    ''' compared without case, delegates to OnLoadAcct, and any other text yields exactly one row.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim deData As New DataTable
        OnLoadDataFile = Nothing
        Dim dtSys As New DataTable
        dtSys.TableName = "FileData"
        dtSys.Columns.Add("ZtBh")
        dtSys.Columns.Add("ZtName")
        dtSys.Columns.Add("Database")
        dtSys.Columns.Add("ServerName")
        dtSys.Columns.Add("DBType")
        ' This typed DBType column and the rest of the layout repeat in OnLoadAcctMore and
        ' OnLoadAcct, because GetAccounts reads the columns by name whichever loader filled the
        ' table.
        dtSys.Columns("DBType").DataType = GetType(DbType)
        dtSys.Columns.Add("UID")
        dtSys.Columns.Add("PWD")
        dtSys.Columns.Add("DispName")

        '反向记录
        Dim nRow As DataRow
        If sFile = "" Then
            sFile = CurrentMainConfig.ConnectParamter.DataBase
        End If

        ' For the NGSOFT marker the catalogue loader is run, and its table is returned.
        If UCase(sFile) = "NGSOFT" Then         'ngsoft与对象不存在
            OnLoadDataFile = OnLoadAcct()
        Else
            ' For an existing file the row names itself after the file. "C:\data\acct01.DB" gives
            ' ZtBh, ZtName and DispName "acct01", while ServerName and Database keep the full
            ' path.
            If System.IO.File.Exists(sFile) Then     'MDB文件存在
                nRow = dtSys.NewRow
                nRow.Item("ZtBh") = FileOperator.GetFileNameWOExt(sFile)
                nRow.Item("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                nRow.Item("ServerName") = sFile
                nRow.Item("Database") = sFile
                nRow.Item("DBType") = CurrentMainConfig.DataBaseType
                nRow.Item("UID") = CurrentMainConfig.ConnectParamter.User
                nRow.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                nRow.Item("DispName") = FileOperator.GetFileNameWOExt(sFile)
                dtSys.Rows.Add(nRow)
            Else    'MDB文件不存在
                ' When no such file exists, the raw text fills all name and location columns
                ' unchanged, so a server or database name typed by hand still becomes one
                ' selectable account set.
                nRow = dtSys.NewRow
                nRow.Item("ZtBh") = sFile
                nRow.Item("ZtName") = sFile
                nRow.Item("ServerName") = sFile
                nRow.Item("Database") = sFile
                nRow.Item("DBType") = CurrentMainConfig.DataBaseType
                nRow.Item("UID") = CurrentMainConfig.ConnectParamter.User
                nRow.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                nRow.Item("DispName") = sFile
                dtSys.Rows.Add(nRow)
            End If
            OnLoadDataFile = dtSys
        End If
    End Function

    ''' <summary>
    ''' Finds account sets by scanning the server rather than the catalogue. A database (MSSQL,
    ''' Sybase) or an owner (Oracle) counts as one when it holds a table named ACCPER. Each hit
    ''' becomes a row whose code, name, Database and display name are all that name.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim arr As New ArrayList
        Dim dt As New DataTable
        Dim sSql As String
        Dim dt1 As DataTable
        Dim dtCompName As New DataTable
        Dim getUnionSql As String = ""
        dt.TableName = "AcctMoreData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(DbType)
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")
        dt.Columns.Add("DispName")
        sSql = ""
        ' The typed, empty table is assigned first, so the early Exit Function below returns zero
        ' rows rather than Nothing.
        OnLoadAcctMore = dt
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSSQL Or CurrentMainConfig.DataBaseType = DataProvider.DbCate.SYBASE Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            getUnionSql = " Select name "
            getUnionSql = getUnionSql + " from sysdatabases "
            ' The system databases are excluded by upper-cased name, so case differences in their
            ' names make no difference.
            getUnionSql = getUnionSql + " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            getUnionSql = getUnionSql + " Order by name "
            CurrentMainConfig.MainConn.CommandText = getUnionSql
            dtCompName = CurrentMainConfig.MainConn.GetDataTable
            getUnionSql = ""
            ' Builds one UNION ALL branch per candidate database. For databases A and B the result
            ' reads "select 'A' n1 from [A].dbo.sysobjects where ... union all select 'B' n1 from
            ' [B].dbo.sysobjects where ... order by 1", returning only the names whose sysobjects
            ' list a user table ACCPER.
            For i As Integer = 0 To dtCompName.Rows.Count - 1
                If getUnionSql <> "" Then
                    getUnionSql = getUnionSql + vbNewLine + " union all "
                End If
                ' The name appears twice with different escaping: SqlQuote doubles single quotes
                ' for the literal, and Replace doubles ']' for the bracketed identifier, so a name
                ' a]b becomes [a]]b].
                getUnionSql = getUnionSql & " select '" & SqlQuote(Core.Common.FormatValue(dtCompName.Rows(i).Item(0))) & "' n1"
                getUnionSql = getUnionSql & " from [" & Replace(Core.Common.FormatValue(dtCompName.Rows(i).Item(0)), "]", "]]") & "].dbo.sysobjects "
                getUnionSql = getUnionSql & " where upper(name) ='ACCPER' and type ='U'"
            Next
            If getUnionSql <> "" Then
                getUnionSql = getUnionSql & " order by 1"
            End If
            ' No user databases means no branches, so the method ends with the empty table.
            If getUnionSql = "" Then
                Exit Function
            End If
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.ORACLE Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.ORACLE, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            getUnionSql = " select distinct OWNER "
            getUnionSql = getUnionSql & " from SYS.ALL_TABLES"
            getUnionSql = getUnionSql & " where upper(TABLE_NAME) ='ACCPER'"
            getUnionSql = getUnionSql + " order by OWNER "
            CurrentMainConfig.MainConn.CommandText = getUnionSql
            dt1 = CurrentMainConfig.MainConn.GetDataTable
        End If
        ' The assembled text runs on MainConn, and column 0 of each returned row is the database
        ' or owner name.
        CurrentMainConfig.MainConn.CommandText = getUnionSql
        dt1 = CurrentMainConfig.MainConn.GetDataTable
        If dt1.Rows.Count > 0 Then
            For i As Integer = 0 To dt1.Rows.Count - 1
                Dim drNew As DataRow = dt.NewRow
                drNew.Item("ZtBh") = dt1.Rows(i).Item(0)
                drNew.Item("ZtName") = dt1.Rows(i).Item(0)
                drNew.Item("ServerName") = CurrentMainConfig.ConnectParamter.Server
                drNew.Item("Database") = dt1.Rows(i).Item(0)
                drNew.Item("DBType") = CurrentMainConfig.DataBaseType
                drNew.Item("UID") = CurrentMainConfig.ConnectParamter.User
                drNew.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                drNew.Item("DispName") = dt1.Rows(i).Item(0)
                dt.Rows.Add(drNew)
            Next
        Else
            ' When nothing is found the user sees a message, and the empty table is still
            ' returned.
            Core.Common.MsgBox("无新中大帐套！", MsgBoxStyle.Information, "")
        End If
        OnLoadAcctMore = dt
    End Function

    ''' <summary>
    ''' Reads the account-set catalogue from the NGSoft database: every user code joined to its year
    ''' entries, giving code, name and the database that holds its data. Rows with a blank code are
    ''' skipped. An empty result returns Nothing.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        Dim deData As New DataTable
        OnLoadAcct = Nothing

        Dim sAcctCode As String, sAcctName As String, sDatabase As String
        Dim drCorp As DataRow
        ' Both branches open MainConn on the "NGSoft" catalogue database with the configured
        ' server and credentials.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.ORACLE Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.ORACLE, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        Else
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        End If

        ' m_DBName is set only here: "NGSoft" on Oracle and empty elsewhere. fn_TBName reads it to
        ' prefix the catalogue table names with the schema.
        m_DBName = IIf(CurrentMainConfig.DataBaseType = DataProvider.DbCate.ORACLE, "NGSoft", "")       '2013-2-26 增加字段“DBName”
        Dim sSql As String
        sSql = "SELECT distinct u.ucode"
        sSql += ",u.uname"
        sSql += ",u.dbname"
        ' fn_TBName turns this into "ngusers u", or on Oracle into "NGSoft.ngusers u", while
        ' m_DBName is set.
        sSql += " FROM " & fn_TBName("ngusers", "u")
        sSql += "," & fn_TBName("ngyeardb", "y")
        sSql += " WHERE u.ucode = y.ucode "
        ' The join with ngyeardb yields one row per user code and year. DISTINCT lists a code
        ' with several years only once.
        sSql += " ORDER BY u.ucode"
        CurrentMainConfig.MainConn.CommandText = sSql
        deData = CurrentMainConfig.MainConn.GetDataTable
        ' Cleared straight after the catalogue query so that later fn_TBName calls on Oracle
        ' qualify tables with the account set's own Database value.
        m_DBName = ""

        '生成返回值
        Dim dtSys As New DataTable
        dtSys.TableName = "CorpData"
        dtSys.Columns.Add("ZtBh")
        dtSys.Columns.Add("ZtName")
        dtSys.Columns.Add("Database")
        dtSys.Columns.Add("ServerName")
        dtSys.Columns.Add("DBType")
        dtSys.Columns("DBType").DataType = GetType(DbType)
        dtSys.Columns.Add("UID")
        dtSys.Columns.Add("PWD")
        dtSys.Columns.Add("DispName")
        ' Returns Nothing here, where OnLoadAcctMore returns an empty table.
        If Core.Common.CheckEmpty(deData) Then
            Exit Function
        End If

        For nRow As Integer = 0 To deData.Rows.Count - 1
            If Core.Common.FormatValue(deData.Rows(nRow).Item(0)) <> "" Then
                sAcctCode = CStr(Core.Common.FormatValue(deData.Rows(nRow).Item(0)))
                sAcctName = CStr(Core.Common.FormatValue(deData.Rows(nRow).Item(1)))
                sDatabase = CStr(Core.Common.FormatValue(deData.Rows(nRow).Item(2)))
                drCorp = dtSys.NewRow
                drCorp.Item("ZtBh") = sAcctCode
                drCorp.Item("ZtName") = sAcctName
                drCorp.Item("ServerName") = CurrentMainConfig.ConnectParamter.Server
                ' The catalogue's dbname becomes the account set's Database. On Oracle it is
                ' therefore the schema that fn_TBName puts before every table name.
                drCorp.Item("Database") = sDatabase
                drCorp.Item("DBType") = CurrentMainConfig.DataBaseType
                drCorp.Item("UID") = CurrentMainConfig.ConnectParamter.User
                drCorp.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                drCorp.Item("DispName") = sAcctName
                dtSys.Rows.Add(drCorp)
            End If
        Next

        OnLoadAcct = dtSys
    End Function
    '2013-2-25增加  i6数据格式部分
    '获取数据库名
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' On Oracle tables are qualified with the schema, so fn_TBName("ngusers", "u") gives
        ' "NGSoft.ngusers u" in the catalogue query, and the account set's database is the schema
        ' of its own tables. Elsewhere it gives "ngusers u".
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.ORACLE Then
            ' Outside OnLoadAcct this reads CurrentRowItem, so it needs an account set already
            ' chosen from GetAccounts. With Database "ACC01", fn_TBName("accper") gives
            ' "ACC01.accper".
            If m_DBName = "" Then
                fn_TBName = CStr(CurrentRowItem.ExpPara.Item("Database")) & "." & sTableName
            Else
                fn_TBName = m_DBName & "." & sTableName
            End If
        Else
            fn_TBName = sTableName
        End If
        ' The alias follows after a single space without AS, a form that both Oracle and the other
        ' databases accept for table aliases.
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    '单引号转义
    Private Function SqlQuote(ByVal sValue As String) As String
        ' Doubles each single quote so the value can sit inside a quoted SQL literal: O'Neil
        ' becomes O''Neil. The ocode filters pass through it, while years and periods are
        ' concatenated directly.
        Return Replace(sValue, "'", "''")
    End Function

    ''' <summary>
    ''' Returns an empty string on every call.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        '默认不获取:
        Return ""
    End Function

    ''' <summary>
    ''' Reads the distinct non-empty years in accper, sorted. It then returns every year from the
    ''' first to the last, including years with no accper rows: rows 2010 and 2012 give 2010, 2011,
    ''' 2012. An empty result returns Nothing.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        GetYears = Nothing
        Dim loopcounter, totalcounter As Integer
        Dim Years As New List(Of Integer)
        Dim sSQL As String = "select distinct uyear "
        sSQL += vbNewLine & " from " & fn_TBName("accper")
        ' Rows with an empty year are skipped; Oracle reads '' as NULL. The rows come back
        ' sorted, so the first is the lowest year and the last the highest.
        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.ORACLE Then
            sSQL += vbNewLine & " where uyear is not null"
        Else
            sSQL += vbNewLine & " where uyear<>''"
        End If
        sSQL += vbNewLine & " order by 1"

        '2014-01-27 modify for oracle 
        Dim dt As DataTable
        CurrentRowItem.ItemConn.CommandText = sSQL
        dt = CurrentRowItem.ItemConn.GetDataTable
        If Core.Common.CheckEmpty(dt) Then
            Exit Function
        End If
        ' The first and last values are converted to Integer here. Four-digit years sort the same
        ' as text and as numbers, so these two are the lowest and highest years.
        loopcounter = dt.Rows(0).Item(0)
        totalcounter = dt.Rows(dt.Rows.Count - 1).Item(0)
        For nCount As Integer = loopcounter To totalcounter
            Years.Add(nCount) '添加会计年度到列表中
        Next
        GetYears = Years
    End Function

    ''' <summary>
    ''' Lists the accper values recorded for BegYear, in the database's sort order. An empty result
    ''' returns Nothing rather than an empty list.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        GetPeriods = Nothing
        Dim sSQL As String = Nothing   'sql语句
        Dim dt As DataTable = Nothing   'DataTable
        Dim Periods As New List(Of Integer) '会计期间列表
        '获取会计期间列表
        sSQL = "select accper "
        sSQL += " from " & fn_TBName("accper")
        ' Periods are read for BegYear, and the year is quoted, as the transfer methods quote it.
        sSQL += " where uyear= '" & CurrentRowItem.BegYear & "'"
        sSQL += " order by accper"
        CurrentRowItem.ItemConn.CommandText = sSQL
        dt = CurrentRowItem.ItemConn.GetDataTable
        If Core.Common.CheckEmpty(dt) Then
            Exit Function
        End If
        '将会计期间添加到列表
        For nCount As Integer = 0 To dt.Rows().Count - 1
            Periods.Add(dt.Rows(nCount).Item(0))
        Next
        GetPeriods = Periods '返回会计期间列表
    End Function

    ''' <summary>
    ''' The rows come from GetDefineData and go straight to TranData, which reports whether the
    ''' transfer succeeded.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        '8.系统定义的基本信息
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' One row per period of CurrentRowItem.Year, giving the period number with its begin and end
    ''' dates under the names AppendColName supplies.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        Dim sSql As String = ""
        sSql = "SELECT accper" & AppendColName("IntPeriod")
        sSql += vbNewLine & ",begindt" & AppendColName("StartPeriod")
        sSql += vbNewLine & ",enddt " & AppendColName("EndPeriod")
        '2013-2-26 修改
        sSql += vbNewLine & " FROM " & fn_TBName("accper")
        sSql += vbNewLine & " Where uyear = '" & CurrentRowItem.Year & "'"
        '2014-01-27 modify for oracle
        sSql += vbNewLine & " ORDER BY accper"
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Builds a flat list of auxiliary items: customers C, suppliers S, employees E, departments D
    ''' and projects P. Every row has an empty parent, level 1 and the detail flag 1. The aliases
    ''' sit only in the first SELECT because a UNION takes its column names from there. Rows are
    ''' ordered by type letter, then by code.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        '核算项目
        Dim sSql As String = ""
        sSql += vbNewLine & " SELECT 'C'" & AppendColName("ProjTypeCode")   '客户类型核算编号
        sSql += vbNewLine & ",compno" & AppendColName("ProjCode")           '客户归集
        sSql += vbNewLine & ",compname" & AppendColName("ProjName")
        sSql += vbNewLine & ",''" & AppendColName("ProjParentCode")
        sSql += vbNewLine & ",1" & AppendColName("ProjLevel")
        sSql += vbNewLine & ",1" & AppendColName("ProjIsDetail")
        '2013-2-26 修改
        sSql += vbNewLine & " FROM " & fn_TBName("customfile")
        ' Each branch keeps only the rows of the current account set by matching ocode with
        ' CurrentRowItem.Code.
        sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        '供应商
        sSql += vbNewLine & " union all"
        sSql += vbNewLine & " SELECT 'S'"
        sSql += vbNewLine & ",compno"
        sSql += vbNewLine & ",compname"
        sSql += vbNewLine & ",''"
        sSql += vbNewLine & ",1"
        sSql += vbNewLine & ",1"
        '2013-2-26 修改
        sSql += vbNewLine & " FROM " & fn_TBName("supplyfile")
        sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        '职员
        sSql += vbNewLine & " union all"
        sSql += vbNewLine & " SELECT 'E'"
        sSql += vbNewLine & ",empno"
        sSql += vbNewLine & ",lastname"
        sSql += vbNewLine & ",''"
        sSql += vbNewLine & ",1"
        sSql += vbNewLine & ",1"
        '2013-2-26 修改
        sSql += vbNewLine & " from " & fn_TBName("employee")
        sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        '部门
        sSql += vbNewLine & " union all"
        sSql += vbNewLine & " SELECT 'D'"
        sSql += vbNewLine & ",deptno"
        sSql += vbNewLine & ",deptname"
        sSql += vbNewLine & ",''"
        sSql += vbNewLine & ",1"
        sSql += vbNewLine & ",1"
        '2013-2-26 修改
        sSql += vbNewLine & " from " & fn_TBName("dept")
        sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        '项目
        sSql += vbNewLine & " union all"
        sSql += vbNewLine & " SELECT 'P'"
        sSql += vbNewLine & ",proj_code"
        sSql += vbNewLine & ",proj_name"
        sSql += vbNewLine & ",''"
        sSql += vbNewLine & ",1"
        sSql += vbNewLine & ",1"
        '2013-2-26 修改
        sSql += vbNewLine & " from " & fn_TBName("fg_item")
        sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " order by 1,2"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Lists the auxiliary types that actually occur. Each branch selects a constant pair with
    ''' DISTINCT from a table filtered by ocode, so a type appears once when the set has at least
    ''' one row of it and not at all otherwise. A set with no supplier rows, for example, gets no
    ''' 'S'.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""
        '核算项目类
        If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.I6 Then
            sSql = ""
            sSql += vbNewLine & " SELECT distinct 'C','Customer'"  '客户类型核算编号
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("customfile")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'S','Supplier'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("supplyfile")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'E','Employee'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("employee")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'D','Department'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("dept")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'P','Project'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("fg_item")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " order by 1"
        Else
            sSql = ""
            sSql += vbNewLine & " SELECT distinct 'C','客户核算'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("customfile")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'S','供应商核算'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("supplyfile")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'E','人员核算'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("employee")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'D','部门核算'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("dept")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " union all"
            sSql += vbNewLine & " SELECT distinct 'P','项目核算'"
            '2013-2-26 修改
            sSql += vbNewLine & " from " & fn_TBName("fg_item")
            sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

            sSql += vbNewLine & " order by 1"
        End If
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Exports the chart of accounts by position, without AppendColName. The columns are code,
    ''' name, a level taken from ac_code, a balance direction (1 when ac_bala is '1', otherwise -1),
    ''' the count of auxiliary flags, and five columns holding 'C', 'S', 'E', 'D', 'P' or NULL.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        '会计科目
        TransferAccount = False
        Dim sSql As String = ""
        sSql = "SELECT ac_code"
        sSql += vbNewLine & ",ac_name"
        sSql += vbNewLine & "," & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), "ac_code", 1, 1)  'AccountLevel
        sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_bala='1'", "1", "-1") 'nvl(贷)2
        ' The five 0/1 cases are added into one count. An account with ac_char '3' and ac_dept '1'
        ' gives 1+0+0+1+0 = 2. Because ac_char holds one value, at most one of C, S and E counts.
        sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='3'", "1", "0") '往来类型3
        sSql += vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='4'", "1", "0")
        sSql += vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='5'", "1", "0")
        sSql += vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_dept='1'", "1", "0")
        sSql += vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_proj='1'", "1", "0") '项目核算连接符

        ' These five columns hold the type letter of each active flag, in the same order as the
        ' count terms above, so the count equals the number of non-NULL letters.
        sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='3'", "'C'", "NULL") '默认核算类型
        sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='4'", "'S'", "NULL")
        sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='5'", "'E'", "NULL")
        sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_dept='1'", "'D'", "NULL")
        sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_proj='1'", "'P'", "NULL")

        '2013-2-26 修改
        sSql += vbNewLine & " From " & fn_TBName("fg_acco")
        sSql += vbNewLine & " where ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"

        sSql += vbNewLine & " Order by ac_code"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Returns one statement of opening balances. The first branch gives account-level totals from
    ''' gl_acco with the five auxiliary slots NULL. The five UNION ALL branches then give
    ''' per-customer, supplier, individual, department and project balances from their own tables,
    ''' each code placed in its slot. Every amount is signed by the account's direction.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        '总账余额表
        TransferBalance = False

        Dim sSql As String = ""
        sSql = "SELECT g.ac_code " & AppendColName("AcctCode")
        ' Adds five NULL placeholders named AcctProjTypeCode1 to 5. The later branches fill the
        ' same positions with codes or ''.
        For nCount As Integer = 1 To 5
            sSql += vbNewLine & ",NULL"
            Select Case nCount
                Case 1
                    sSql += vbNewLine & AppendColName("AcctProjTypeCode1")
                Case 2
                    sSql += vbNewLine & AppendColName("AcctProjTypeCode2")
                Case 3
                    sSql += vbNewLine & AppendColName("AcctProjTypeCode3")
                Case 4
                    sSql += vbNewLine & AppendColName("AcctProjTypeCode4")
                Case 5
                    sSql += vbNewLine & AppendColName("AcctProjTypeCode5")
            End Select
        Next


        Dim sBalSql As String = ""
        ' Sums the movements of the periods before BegPeriod. With BegPeriod 3 this adds
        ' N2Z(b.de_ap01) - N2Z(b.cr_ap01) + N2Z(b.de_ap02) - N2Z(b.cr_ap02). With BegPeriod 1 it
        ' adds nothing.
        For nPeriod As Integer = 1 To CurrentRowItem.BegPeriod - 1
            ' ToString("00") pads the period to two digits, so period 3 addresses the column
            ' de_ap03.
            sBalSql += " + " & N2Z("b.de_ap" & nPeriod.ToString("00")) & " - " & N2Z("b.cr_ap" & nPeriod.ToString("00"))
        Next

        sSql += vbNewLine & ",sum((" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sBalSql & "))"
        ' Multiplying by the CASE keeps the sign for ac_bala '1' and negates it otherwise, so a
        ' balance of 500 on an account with another direction exports as -500.
        sSql += vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "g.ac_bala='1'", "1", "-1")
        sSql += AppendColName("BegBal")

        sSql += vbNewLine & ",0" & AppendColName("BegQty")
        sSql += vbNewLine & " From " & fn_TBName("fg_acco", "g")
        sSql += vbNewLine & " left join " & fn_TBName("gl_acco", "b")
        sSql += vbNewLine & " on b.ocode = g.ocode "
        ' This is an exact match, so each account takes only its own balance rows, as in
        ' TransferBalanceFull.
        sSql += vbNewLine & " and b.ac_code = g.ac_code "

        sSql += vbNewLine & " where b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += vbNewLine & " and g.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        ' ac_bala is grouped as well because the sign expression uses it outside the SUM.
        sSql += vbNewLine & " group by g.ac_code,g.ac_bala"
        '客户期初数
        sSql += vbNewLine & vbNewLine & " union all" & vbNewLine

        sSql += vbNewLine & " SELECT b.ac_code "
        ' The customer code fills slot 1 and the other four slots get ''. The following branches
        ' move their code to slot 2 (supplier), 3 (individual), 4 (department) and, for projects,
        ' 4 and 5 (department and project).
        sSql += vbNewLine & ",b.compno,'','','',''"

        sBalSql = ""
        For nPeriod As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sBalSql += " + " & N2Z("b.den_ap" & Format(nPeriod, "00")) & " - " & N2Z("b.crn_ap" & Format(nPeriod, "00"))
        Next

        ' The customer and supplier tables keep their amounts in baln_init, den_sum, crn_sum and
        ' den_apNN/crn_apNN rather than the bf_bala, de_ and cr_ columns of the other tables.
        sSql += vbNewLine & ",(" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sBalSql & ")"
        sSql += vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "g.ac_bala='1'", "1", "-1")

        sSql += vbNewLine & ",0"
        sSql += vbNewLine & " From " & fn_TBName("cu_total", "b")
        sSql += vbNewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += vbNewLine & " where b.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += vbNewLine & " and g.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.ac_code = g.ac_code"
        '供应商期初数
        sSql += vbNewLine & vbNewLine & " union all" & vbNewLine

        sSql += vbNewLine & " SELECT b.ac_code "
        sSql += vbNewLine & ",'',b.compno,'','',''"

        sBalSql = ""
        For nPeriod As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sBalSql += " + " & N2Z("b.den_ap" & Format(nPeriod, "00")) & " - " & N2Z("b.crn_ap" & Format(nPeriod, "00"))
        Next
        sSql += vbNewLine & ",(" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sBalSql & ")"
        sSql += vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "g.ac_bala='1'", "1", "-1")

        sSql += vbNewLine & ",0"
        sSql += vbNewLine & " From " & fn_TBName("ve_total", "b")
        sSql += vbNewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += vbNewLine & " where b.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += vbNewLine & " and g.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.ac_code = g.ac_code"
        '个人期初数
        sSql += vbNewLine & vbNewLine & " union all" & vbNewLine
        sSql += vbNewLine & " SELECT b.ac_code "
        sSql += vbNewLine & ",'','',b.indivi,'',''"

        sBalSql = ""
        For nPeriod As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sBalSql += " + " & N2Z("b.de_ap" & Format(nPeriod, "00")) & " - " & N2Z("b.cr_ap" & Format(nPeriod, "00"))
        Next

        sSql += vbNewLine & ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sBalSql & ")"
        sSql += vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "g.ac_bala='1'", "1", "-1")

        sSql += vbNewLine & ",0"
        sSql += vbNewLine & " From " & fn_TBName("gl_indi", "b")
        sSql += vbNewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += vbNewLine & " where b.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += vbNewLine & " and g.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.ac_code = g.ac_code"

        '部门期初
        sSql += vbNewLine & vbNewLine & " union all" & vbNewLine

        sSql += vbNewLine & " SELECT b.ac_code "
        sSql += vbNewLine & ",'','','',b.deptno,''"

        sBalSql = ""
        For nPeriod As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sBalSql += " + " & N2Z("b.de_ap" & Format(nPeriod, "00")) & " - " & N2Z("b.cr_ap" & Format(nPeriod, "00"))
        Next

        sSql += vbNewLine & ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sBalSql & ")"
        sSql += vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "g.ac_bala='1'", "1", "-1")

        sSql += vbNewLine & ",0"
        sSql += vbNewLine & " From " & fn_TBName("gl_dept", "b")
        sSql += vbNewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += vbNewLine & " where b.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += vbNewLine & " and g.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.ac_code = g.ac_code"

        '项目期初
        sSql += vbNewLine & vbNewLine & " union all" & vbNewLine

        sSql += vbNewLine & " SELECT b.ac_code "
        sSql += vbNewLine & ",'','','',b.deptno,b.proj_code"

        sBalSql = ""
        For nPeriod As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sBalSql += " + " & N2Z("b.de_ap" & Format(nPeriod, "00")) & " - " & N2Z("b.cr_ap" & Format(nPeriod, "00"))
        Next

        sSql += vbNewLine & ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sBalSql & ")"
        sSql += vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "g.ac_bala='1'", "1", "-1")

        sSql += vbNewLine & ",0"
        sSql += vbNewLine & " From " & fn_TBName("gl_proj", "b")
        sSql += vbNewLine & " ," & fn_TBName("fg_acco", "g")
        sSql += vbNewLine & " where b.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        sSql += vbNewLine & " and g.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and b.ac_code = g.ac_code"
        sSql += vbNewLine & " Order By 1"

        ' VB evaluates + before &, so nCount + 1 is added first and the loop appends ",2,3,4,5,6".
        ' The sort therefore runs by account and then by all five auxiliary slots.
        For nCount As Integer = 1 To 5
            sSql += vbNewLine & "," & nCount + 1
        Next
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Wraps a column in the null-to-default expression SQLOperator builds for the current account
    ''' set's DBType. The default is "0", so NULL amounts count as zero in the balance sums. It
    ''' needs CurrentRowItem to be set.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        '空转换为零函数
        N2Z = SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara.Item("DBType"), sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Runs a count(*) over the gl_projtr rows whose tr_id is 0 on the account set's connection.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean
        Dim sSql As String
        Dim dt As DataTable = Nothing
        sSql = "select count(*) " & " from " & fn_TBName("gl_projtr") & " where tr_id=0"

        CurrentRowItem.ItemConn.CommandText = sSql
        dt = CurrentRowItem.ItemConn.GetDataTable
        If dt.Rows.Count > 0 Then
            Return True '新版
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Exports balances and movements period by period. For each period it sends one query with the
    ''' account, the period, the opening balance, the period's debit and credit, and zero
    ''' quantities. Periods 2 to 4 mean three TranData calls. When BegPeriod exceeds EndPeriod, no
    ''' query runs and the result is True.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        '全期科目发生额及余额表
        TransferBalanceFull = False

        '结果表
        Dim sSql As String = ""
        Dim sBalSql As String
        Dim sDebitBal As String, sCreditBal As String

        ' One query is sent per period, each passed to TranData separately. The function returns
        ' False as soon as one of those calls fails.
        For nPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSql = "SELECT b.ac_code " & AppendColName("Code")
            sSql += vbNewLine & "," & nPeriod & AppendColName("IntPeriod")

            sBalSql = ""
            sDebitBal = ""
            sCreditBal = ""
            ' The opening balance of a period adds every earlier period starting at period 1.
            ' With nPeriod 3, periods 01 and 02 are added. For nPeriod = 1
            ' the loop adds nothing.
            For nPeriod2 As Integer = 1 To nPeriod - 1
                sBalSql += " + " & N2Z("b.de_ap" & Format(nPeriod2, "00")) & " - " & N2Z("b.cr_ap" & Format(nPeriod2, "00"))
            Next
            ' The period's own movement columns: nPeriod 5 reads N2Z(b.de_ap05) and
            ' N2Z(b.cr_ap05).
            sDebitBal = N2Z("b.de_ap" & Format(nPeriod, "00"))
            sCreditBal = N2Z("b.cr_ap" & Format(nPeriod, "00"))

            sSql += vbNewLine & ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sBalSql & ")"
            ' Only the opening balance is signed by ac_bala. The debit and credit columns are
            ' exported as stored.
            sSql += vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "g.ac_bala='1'", "1", "-1")
            sSql += AppendColName("BegBal")
            sSql += vbNewLine & " ,0 " & AppendColName("BegQty")
            sSql += vbNewLine & ",(" & sDebitBal & ")" & AppendColName("DebitBal")
            sSql += vbNewLine & ",(" & sCreditBal & ")" & AppendColName("CreditBal")

            sSql += vbNewLine & ",0" & AppendColName("DebitQty")
            sSql += vbNewLine & ",0" & AppendColName("CreditQty")

            sSql += vbNewLine & " From " & fn_TBName("gl_acco", "b")
            sSql += vbNewLine & " ," & fn_TBName("fg_acco", "g")
            sSql += vbNewLine & " where b.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
            sSql += vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
            sSql += vbNewLine & " and g.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
            sSql += vbNewLine & " and b.ac_code = g.ac_code"

            sSql += vbNewLine & " Order by 1 "

            If Not CurrentTransfer.TranData(sSql) Then
                Exit Function
            End If
        Next
        TransferBalanceFull = True
    End Function

    ''' <summary>
    ''' Builds one statement over the per-period voucher tables, e.g. gl_trn01 to gl_trn03 for
    ''' periods 1 to 3, joined as UNION ALL. Each voucher line is outer-joined to its gl_projtr
    ''' split rows. A line without a split yields one row with its own values, and a line with
    ''' splits yields one row per split, using the split's auxiliary codes, summary and amounts.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSql As String = ""
        For nPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' UNION ALL goes only between period branches, so the first branch starts the
            ' statement.
            If nPeriod > CurrentRowItem.BegPeriod Then
                sSql += vbNewLine & vbNewLine & " UNION ALL " & vbNewLine
            End If
            sSql += vbNewLine & " Select null" & AppendColName("Flag")    '标记
            sSql += vbNewLine & ",a.tr_date" & AppendColName("MakeDate")
            sSql += vbNewLine & "," & nPeriod & AppendColName("IntPeriod")
            ' The voucher group is the type name looked up in gl_trtype by the line's tr_type, as
            ' a scalar subquery.
            sSql += vbNewLine & ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) " & AppendColName("VchGroup")
            sSql += vbNewLine & ",a.tr_num" & AppendColName("GroupNum")
            sSql += vbNewLine & ",a.tr_bills" & AppendColName("AttachmentCount")
            sSql += vbNewLine & ",a.ac_code" & AppendColName("AcctCode")
            '项目编号
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_custom", "p.tr_custom") & AppendColName("ProjCode1")
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor") & AppendColName("ProjCode2")
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi") & AppendColName("ProjCode3")
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_dept", "p.tr_dept") & AppendColName("ProjCode4")
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_proj", "p.tr_proj") & AppendColName("ProjCode5")
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_note", "p.tr_note") & AppendColName("Summary")
            ' A zero line amount stays 0. Otherwise a split's non-zero amount wins over the line
            ' amount. With a.tr_de 100 and p.tr_de 40 the row shows 40; with no split row it shows
            ' 100.
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_de=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null or p.tr_de=0", "a.tr_de", "p.tr_de")) & AppendColName("DebitBal")
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_cr=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null or p.tr_cr=0", "a.tr_cr", "p.tr_cr")) & AppendColName("CreditBal")
            ' Quantity is 0 when the side's amount is NULL or 0. Both quantity columns read the
            ' same quantity field, so a line with both debit and credit non-zero reports that
            ' quantity on both sides.
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_de is null or a.tr_de=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) & AppendColName("DebitQty")
            sSql += vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_cr is null or a.tr_cr=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) & AppendColName("CreditQty")
            sSql += vbNewLine & ",a.producer" & AppendColName("MakeUser")

            ' These unaliased id columns are positions 19 and 20, which the final ORDER BY uses to
            ' keep lines and splits in a stable order.
            sSql += vbNewLine & ",a.id,p.id " ' 排序 一致排序


            ' The per-period table name is padded like the balance columns, so period 7 reads
            ' gl_trn07.
            sSql += vbNewLine & " From " & fn_TBName("gl_trn" & Format(nPeriod, "00"), "a")
            '2013-2-26 修改
            '判断并连接gl_projtr表 
            If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.MSSQL Then
                sSql += vbNewLine & " left join (select gl_projtr.* from gl_projtr left join fg_item on gl_projtr.tr_proj=fg_item.proj_code where fg_item.projclass<>'CashFlow' and fg_item.ocode='" & SqlQuote(CurrentRowItem.Code) & "') p "
                sSql += vbNewLine & " on p.trn_id = a.id"
                sSql += vbNewLine & " and p.open_num = a.open_num"

                sSql += vbNewLine & " where a.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
                sSql += vbNewLine & " and a.uyear = '" & CurrentRowItem.Year & "'"
            Else
                sSql += vbNewLine & ", " & fn_TBName("gl_projtr", "p")
                sSql += vbNewLine & " where a.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
                sSql += vbNewLine & " and a.uyear = '" & CurrentRowItem.Year & "'"
                If CurrentRowItem.ExpPara.Item("DBType") = DataProvider.DbCate.ORACLE Then       '2013-2-26 修改
                    sSql += vbNewLine & " and a.id=p.trn_id(+)"
                    sSql += vbNewLine & " and a.open_num= p.open_num(+) "
                Else
                    sSql += vbNewLine & " and a.id*=p.trn_id"
                    sSql += vbNewLine & " and a.open_num *= p.open_num"
                End If

            End If
        Next
        ' Counting the SELECT list, column 2 is MakeDate, 4 is VchGroup and 5 is GroupNum, so rows
        ' sort by date, voucher group and number, then by line id and split id.
        sSql += vbNewLine & " Order by 2,4,5"
        sSql += vbNewLine & "," & 19
        sSql += vbNewLine & "," & 20
        TransferVoucher = CurrentTransfer.TranData(sSql)
    End Function

    '============供应连销存部分========

    Protected Overrides Function TransferICCate() As Boolean
        ' Exports item categories as a flat list: every prdclass row with an empty parent, level 1
        ' and detail flag 1, read without an ocode filter.
        TransferICCate = False
        Dim sSql As String = ""
        sSql = "SELECT prdclass" & AppendColName("ICCode")
        sSql += vbNewLine & ",prdname" & AppendColName("ICName")
        sSql += vbNewLine & ",''" & AppendColName("ICParent")
        sSql += vbNewLine & ",1" & AppendColName("ICLevel")
        sSql += vbNewLine & ",1" & AppendColName("ICIsDetail")
        '2013-2-26 修改
        sSql += vbNewLine & " From " & fn_TBName("prdclass")
        sSql += vbNewLine & " Order by 1"
        TransferICCate = CurrentTransfer.TranData(sSql)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        TransferICType = False
        Dim sSql As String = ""
        sSql = ""
        sSql = "SELECT itemtype" & AppendColName("ICTypeCode")
        sSql += vbNewLine & ",typename" & AppendColName("ICTypeName")
        '2013-2-26 修改
        sSql += vbNewLine & " From " & fn_TBName("itemtype")
        sSql += vbNewLine & " Order by 1"
        TransferICType = CurrentTransfer.TranData(sSql)
    End Function
    ''' <summary>
    ''' Exports the item master. The unit name comes from msunit through a scalar subquery, sale and
    ''' purchase prices are 0, and primtdno is mapped to the export's PriceFlag codes.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        TransferICItem = False
        Dim sSql As String = ""
        sSql = "SELECT i.itemno" & AppendColName("ICItemCode")
        sSql += vbNewLine & ",i.itemname" & AppendColName("ICItemName")
        sSql += vbNewLine & ",i.prdclass" & AppendColName("ICCateCode")
        sSql += vbNewLine & ",i.itemtype" & AppendColName("ICTypeCode")
        sSql += vbNewLine & ",i.descript" & AppendColName("ICItemModel")
        sSql += vbNewLine & ",(select msname from " & fn_TBName("msunit") & " where msunit=i.msunit)" & AppendColName("ICItemUnit")
        sSql += vbNewLine & ",i.planprc" & AppendColName("PlanPrice")
        sSql += vbNewLine & ",0" & AppendColName("SalePrice")
        sSql += vbNewLine & ",0" & AppendColName("BuyPrice")
        ' The mapping runs 1→1, 2→2, 4→3, 5→4, 6→5 and 7→6. Every other value, including 3 and
        ' NULL, falls to 2.
        sSql += vbNewLine & ",case "
        sSql += vbNewLine & " when primtdno = 1 then 1"
        sSql += vbNewLine & " when primtdno = 2 then 2"
        sSql += vbNewLine & " when primtdno = 4 then 3"
        sSql += vbNewLine & " when primtdno = 5 then 4"
        sSql += vbNewLine & " when primtdno = 6 then 5"
        sSql += vbNewLine & " when primtdno = 7 then 6"
        sSql += vbNewLine & " else 2 "
        sSql += vbNewLine & " end" & AppendColName("PriceFlag")
        '2013-2-26 修改
        sSql += vbNewLine & " FROM " & fn_TBName("itemdata", "i")
        sSql += vbNewLine & " Order by 1 "
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Only warehouses with whtype above 0 that belong to the current account set are exported.
    ''' TransferICBal applies the same filter.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        TransferICStock = False
        Dim sSql As String = ""
        '仓库
        sSql = "SELECT warehouse" & AppendColName("ICStockCode")
        sSql += vbNewLine & ",whname" & AppendColName("ICStockName")

        '2013-2-26 修改
        sSql += vbNewLine & " FROM " & fn_TBName("warehouse")
        sSql += vbNewLine & " where whtype > 0"
        sSql += vbNewLine & " and ocode='" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " Order by 1"
        Return CurrentTransfer.TranData(sSql)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        TransferICBussType = False
        Dim sSql As String = ""

        sSql = "Select transtype" & AppendColName("ICBussCode")
        sSql += vbNewLine & ",transname" & AppendColName("ICBussName")
        ' A transqual of 1 gives flag 0. Every other value, NULL included, gives 1.
        sSql += vbNewLine & ",case "
        sSql += vbNewLine & "   when transqual = 1 then 0"
        sSql += vbNewLine & "   else 1"
        sSql += vbNewLine & " end" & AppendColName("ICBussTypeFlag")

        '2013-2-26 修改
        sSql += vbNewLine & " from " & fn_TBName("transtype")
        sSql += vbNewLine & " order by 1"
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Builds one UNION ALL branch per period, each grouping ec_invtory rows by item. Rows before
    ''' the period give the opening figures, rows of the period give receipts and issues, and all
    ''' rows up to the period give the closing figures, so End = Beg + Rec - Send. In1 10 and in2 5,
    ''' out2 3 at period 2 give Beg 10, Rec 5, Send 3 and End 12. The cumulative columns are 0.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        TransferICBal = False
        Dim sSql As String = ""

        For nPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If nPeriod > CurrentRowItem.BegPeriod Then
                sSql += vbNewLine & vbNewLine & " union all " & vbNewLine
            End If
            sSql += vbNewLine & " SELECT " & nPeriod & AppendColName("ICBalPeriod")
            sSql += vbNewLine & ",b.itemno" & AppendColName("ICItemCode")

            sSql += vbNewLine & ",sum(case when b.accper < " & nPeriod & " then " & N2Z("b.inqty") & " else 0 end)"
            sSql += vbNewLine & "-sum(case when b.accper < " & nPeriod & " then " & N2Z("b.outqty") & " else 0 end)" & AppendColName("ICBegQty")
            sSql += vbNewLine & ",sum(case when b.accper < " & nPeriod & " then " & N2Z("b.incost") & " else 0 end)"
            sSql += vbNewLine & "-sum(case when b.accper < " & nPeriod & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICBegBal")

            sSql += vbNewLine & ",0" & AppendColName("ICSumRecQty")
            sSql += vbNewLine & ",0" & AppendColName("ICSumRecBal")
            sSql += vbNewLine & ",0" & AppendColName("ICSumSendQty")
            sSql += vbNewLine & ",0" & AppendColName("ICSumSendBal")

            sSql += vbNewLine & ",sum(case when b.accper = " & nPeriod & " then " & N2Z("b.inqty") & "   else 0 end)" & AppendColName("ICRecQty")
            sSql += vbNewLine & ",sum(case when b.accper = " & nPeriod & " then " & N2Z("b.incost") & "  else 0 end)" & AppendColName("ICRecBal")
            sSql += vbNewLine & ",sum(case when b.accper = " & nPeriod & " then " & N2Z("b.outqty") & "  else 0 end)" & AppendColName("ICSendQty")
            sSql += vbNewLine & ",sum(case when b.accper = " & nPeriod & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICSendBal")

            sSql += vbNewLine & ",sum(" & N2Z("b.inqty") & " - " & N2Z("b.outqty") & ")" & AppendColName("ICEndQty")
            sSql += vbNewLine & ",sum(" & N2Z("b.incost") & "- " & N2Z("b.outcost") & ")" & AppendColName("ICEndBal")

            '费用价
            sSql += vbNewLine & ",sum(case when i.primtdno= 1 and b.accper < " & nPeriod & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICBegDiff")
            sSql += vbNewLine & ",0" & AppendColName("ICSumRecDiff")
            sSql += vbNewLine & ",0" & AppendColName("ICSumSendDiff")
            sSql += vbNewLine & ",sum(case when i.primtdno= 1 and b.accper = " & nPeriod & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") else 0 end)" & AppendColName("ICRecDiff")
            sSql += vbNewLine & ",sum(case when i.primtdno= 1 and b.accper = " & nPeriod & " then (" & N2Z("b.outcost") & "- " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICSendDiff")
            sSql += vbNewLine & ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICEndDiff")
            '2013-2-26 修改
            sSql += vbNewLine & " FROM " & fn_TBName("ec_invtory", "b")
            sSql += vbNewLine & "," & fn_TBName("itemdata", "i")
            sSql += vbNewLine & "," & fn_TBName("warehouse", "w")
            sSql += vbNewLine & " where b.uyear ='" & CurrentRowItem.Year & "'"
            ' Capping accper at the branch's period keeps later movements out of the closing sums.
            sSql += vbNewLine & " and b.accper <= " & nPeriod
            sSql += vbNewLine & " and b.itemno = i.itemno"
            sSql += vbNewLine & " and b.warehouse = w.warehouse"
            sSql += vbNewLine & " and w.whtype >0 "
            sSql += vbNewLine & " and w.ocode='" & SqlQuote(CurrentRowItem.Code) & "'"
            sSql += vbNewLine & " group by b.itemno"
        Next
        ' Rows sort by period and then by item code.
        sSql += vbNewLine & " ORDER BY 1,2"

        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Exports stock bills line by line: the header joined to its body lines and the item's plan
    ''' price. The customer name is looked up in enterprise, and the rows are limited to the account
    ''' set, the year and the chosen period range.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        TransferICList = False

        Dim sSql As String = ""
        sSql = "SELECT NULL" & AppendColName("ICListID")
        sSql += vbNewLine & ",m.transno" & AppendColName("ICTypeCode")
        sSql += vbNewLine & ",m.billno" & AppendColName("ICListNo")
        sSql += vbNewLine & ",m.transdt" & AppendColName("ICListDate")
        sSql += vbNewLine & ",m.warehouse" & AppendColName("ICStockCode")
        sSql += vbNewLine & ",'' " & AppendColName("ICSendStockCode")
        '2013-2-26 修改
        sSql += vbNewLine & ",(select compname from " & fn_TBName("enterprise") & " where compno = m.compno )" & AppendColName("ICCustomName")
        sSql += vbNewLine & ",b.itemno" & AppendColName("ICItemCode")
        sSql += vbNewLine & ",b.prc" & AppendColName("ICPrice")
        sSql += vbNewLine & ",b.qty" & AppendColName("ICQty")
        sSql += vbNewLine & ",b.mony" & AppendColName("ICAmount")
        sSql += vbNewLine & ",i.planprc" & AppendColName("ICPlanPrice")
        sSql += vbNewLine & ",b.plnmony" & AppendColName("ICPlanAmount")
        sSql += vbNewLine & ",m.descript" & AppendColName("ICSummary")
        sSql += vbNewLine & ",m.filinpsn" & AppendColName("ICMaker")
        ' lineid is unaliased column 16, which the ORDER BY uses. Column 1 is the constant NULL,
        ' so in practice the rows sort by line id.
        sSql += vbNewLine & ",b.lineid"
        '2013-2-26 修改
        sSql += vbNewLine & " FROM " & fn_TBName("ec_billhead", "m")
        sSql += vbNewLine & "," & fn_TBName("ec_billbody", "b")
        sSql += vbNewLine & "," & fn_TBName("itemdata", "i")
        sSql += vbNewLine & " where m.ocode = '" & SqlQuote(CurrentRowItem.Code) & "'"
        sSql += vbNewLine & " and m.uyear = '" & CurrentRowItem.Year & "'"
        ' BETWEEN includes both ends, so periods 2 to 4 select bills of periods 2, 3 and 4.
        sSql += vbNewLine & " and m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSql += vbNewLine & " and m.transid = b.transid"
        sSql += vbNewLine & " and b.itemno = i.itemno"
        sSql += vbNewLine & " Order By 1,16"

        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        TransferIC_Buy = False
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        TransferIC_Sale = False
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        TransferWage = False
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function
    '================供应固定资产部分========
    Protected Overrides Function TransferFA_Cate() As Boolean
        TransferFA_Cate = False
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        TransferFA_Card = False
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSql As String = ""

        Return CurrentTransfer.TranData(sSql)
    End Function
End Class
