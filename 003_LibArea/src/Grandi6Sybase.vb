' Connects a finance and inventory data source to the Std.LibFinCollect base. Initial registers
' the tables each check code covers, and InstallResults reads an installed INI file to offer one
' source entry as "server|type". GetAccounts then builds one FinRowItem per account through one of
' three loaders, each item with its own provider connection. GetYears, GetPeriods and the Transfer
' methods read CurrentRowItem's ExpPara values and connection, and pass SQL text to
' CurrentTransfer.TranData. fn_TBName qualifies table names on Oracle, either from m_DBName, which
' only OnLoadAcct sets and then clears, or from the current row's Database value.
Imports System.IO
Imports Core
Imports Extend
Imports Std
''' <summary>
''' The tables named in Initial are the same ones the Transfer methods query, so adding a new source
''' table to a transfer usually means registering it here under the matching check code as well.
''' </summary>
Public Class Grandi6Sybase
    Inherits Std.LibFinCollect

#Region "定义变量"

    ''' <summary>
    ''' Owner prefix for fn_TBName on Oracle. OnLoadAcct sets it only around the catalogue query and
    ''' clears it afterwards, so every other query falls back to the current row's Database value.
    ''' </summary>
    Private m_DBName As String

#End Region

#Region "获取定义"
    ''' <summary>
    ''' 获取定义内容
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Initial()
        '版本内核定义

        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Sybase

        '基本档案信息
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "fg_acco")) '科目表
        ' Each Checker pairs a check code with one table name. One table can appear under several
        ' codes, as fg_acco does under 104, 105 and 110, so each code needs its own entry.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "fg_acco")) '余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_quan")) '数量表
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "cu_total")) '客户余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "ve_total")) '供应商余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_indi")) '个人往来余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_dept")) '部门余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_proj")) '项目核算余额表
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "fg_acco")) '凭证类型
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "gl_acco")) '科目余额表

        ' The period table gets a code of its own, and GetYears, GetPeriods and TransferPeriod all
        ' read from that table.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, "accper")) '会计区间

        ' The same five master tables are registered under 108 and again under 109, and
        ' TransferProject and TransferProjectType union exactly these five.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "customfile")) '客户
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "supplyfile")) '供应商
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "employee")) '人员
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "dept")) '部门
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "fg_item")) '项目

        ' These entries repeat the five tables for code 109. Removing one set leaves the other
        ' code without those tables.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "customfile")) '客户
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "supplyfile")) '供应商
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "employee")) '人员
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "dept")) '部门
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "fg_item")) '项目

        '凭证
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "gl_trn")) '凭证


        '进销存
        '基础资料
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, "prdclass")) '存货分类
        ' The inventory checks go to ICChecker, not GLChecker, so they are kept apart from the
        ' ledger checks above.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, "itemtype")) '商品类别 
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "itemdata")) '商品代码
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "msunit")) '单位代码表
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, "warehouse")) '仓库表
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "transtype")) '单据类型
        '期初数据
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "ec_invtory")) '期初出入库记录档
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "itemdata")) '商品代码
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "warehouse")) '仓库表
        '單據資料
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "ec_billhead")) '发票主档
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "ec_billbody")) '出入库单身档
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "itemdata")) '商品代码
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "enterprise")) '发票客户档
    End Sub
#End Region

#Region "重写方法"

    '根据参数自动获取账套选择信息
    Protected Overrides Function AutoGet() As Boolean
        ' Result is never set to True in this method, so the parameters are parsed as a side
        ' effect and the caller always gets False.
        Dim Result As Boolean = False

        '开始获取参数信息
        If CurrentSearchResult.Parameter = "" Then Return Result
        '把用“|”联接的字符串，从参数中取出来
        Dim TempArr As Object
        ' The parameter has the form InstallResults builds, server or file first and the numeric
        ' type second. A string without "|" has no index 1, and the next line then throws.
        TempArr = Split(CurrentSearchResult.Parameter, "|")
        '数据库类别
        CurrentMainConfig.DataBaseType = CInt(TempArr(1))
        '数据库类型
        If CLng(TempArr(1)) = 6 Then CurrentMainConfig.ConnectParamter.DataBase = TempArr(0)

        Result = False
        Return Result
    End Function

    ''' <summary>
    ''' 搜索账套，返回账套名称
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim ItemResult As List(Of Std.SearchParameter) = Nothing
        Dim Result As New List(Of Std.SearchParameter)

        Dim DataBaseFullName As String
        Dim DBFileName As String
        Dim ItemName As String = ""
        ' The install root is read from the local-machine registry, first from the client key and
        ' then from the middle-server key when the first is empty.
        Dim InstPath As String = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\i6Client", "Root")
        If InstPath = "" Then InstPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\i6MidServer", "Root")

        ' With no install root the path becomes "\DBcnt\Database.ini", so File.Exists then checks
        ' the root of the current drive.
        DBFileName = InstPath & "\DBcnt\Database.ini"
        If File.Exists(DBFileName) = True Then

            '\DBCNT\DATABASE.INI

            ItemName = "i6-URP国际版"
            Dim ItemParam As String
            Dim ServerName As String
            Dim DataBaseType As String
            ItemParam = ""
            ' Fullname names the INI section that holds ServerName for the SQL Server, Sybase and
            ' Oracle branches.
            DataBaseFullName = FileOperator.ReadProFile(DBFileName, "Database", "Fullname")

            ServerName = ""
            ' Only the first three letters of the upper-cased Vendor value are compared, so
            ' "Sybase 12" and "SYBASE" both select the SYB branch.
            DataBaseType = Left(UCase(FileOperator.ReadProFile(DBFileName, "Database", "Vendor")), 3)
            If DataBaseType = "ASA" Then
                ItemName &= "@(" & SQLOperator.GetDatabaseDisplayName(Core.DataProvider.DbCate.I6) & ")"
                ' The ASA branch uses a fixed server string and no INI lookup. OnLoadDataFile
                ' compares that same string, ignoring case, to send such sources to OnLoadAcct.
                ServerName = "NGSOFT"
                ' Concatenating the enum gives its numeric value, which AutoGet later reads back
                ' with CInt. A server string that contains "|" would shift the parts that AutoGet
                ' splits.
                ItemParam = ServerName & "|" & Core.DataProvider.DbCate.I6
            ElseIf DataBaseType = "MSS" Then
                ItemName &= "@(" & SQLOperator.GetDatabaseDisplayName(Core.DataProvider.DbCate.SQLServer) & ")"
                ServerName = FileOperator.ReadProFile(DBFileName, DataBaseFullName, "ServerName")
                ItemParam = ServerName & "|" & Core.DataProvider.DbCate.SQLServer
            ElseIf DataBaseType = "SYB" Then
                ItemName &= "@(" & SQLOperator.GetDatabaseDisplayName(Core.DataProvider.DbCate.Sybase) & ")"
                ServerName = FileOperator.ReadProFile(DBFileName, DataBaseFullName, "ServerName")
                ItemParam = ServerName & "|" & Core.DataProvider.DbCate.Sybase
            ElseIf DataBaseType = "ORA" Then
                ItemName &= "@(" & SQLOperator.GetDatabaseDisplayName(Core.DataProvider.DbCate.Oracle) & ")"
                ServerName = FileOperator.ReadProFile(DBFileName, DataBaseFullName, "ServerName")
                ItemParam = ServerName & "|" & Core.DataProvider.DbCate.Oracle
            End If

            If ItemName <> "" Then
                Result.Add(New Std.SearchParameter(ItemName, ItemParam))
            End If

        End If

        ' When the INI file is missing, an empty list is returned rather than Nothing.
        ItemResult = Result

        Return ItemResult
    End Function

    ''' <summary>
    ''' 获取账套列表返回信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim ReturnValue As List(Of Std.FinRowItem) = Nothing
        Dim Result As New List(Of FinRowItem)
        Dim Tbl As DataTable = Nothing

        ' The loader is picked in order. The I6 type always goes through OnLoadDataFile, whatever
        ' AccountLoadCate is, and the other types use OnLoadAcct or OnLoadAcctMore depending on
        ' the load category.
        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.I6 Then
            '数据文件定义
            Tbl = Me.OnLoadDataFile(Split(Me.CurrentSearchResult.Parameter, "|")(0))
        ElseIf Me.AccountLoadCate = StdEnum.LoadCate.Simple Then
            Tbl = Me.OnLoadAcct()
        Else
            Tbl = Me.OnLoadAcctMore
        End If

        ' An empty or missing table leaves ReturnValue as Nothing, so callers get Nothing, not an
        ' empty list.
        If Not Core.Common.CheckEmpty(Tbl) Then
            Dim InRow As FinRowItem

            Dim I As Integer

            For I = 0 To Tbl.Rows.Count - 1
                InRow = New Std.FinRowItem
                ' All three loaders build the same eight columns (ZtBh, ZtName, Database,
                ' ServerName, DBType, UID, PWD and DispName), and this loop reads them by name.
                InRow.Code = Tbl.Rows(I)("ZtBh")
                InRow.Name = Tbl.Rows(I)("ZtName")
                InRow.CompanyName = Tbl.Rows(I)("DispName")

                ' DBType and Database are stored per account because fn_TBName, N2Z and the
                ' GetSQLCase calls read them from CurrentRowItem.ExpPara when building each query.
                InRow.ExpPara.Add("DBType", Tbl.Rows(I)("DBType"))
                InRow.ExpPara.Add("Database", Tbl.Rows(I)("Database"))

                '创建用于动态连接的实体类
                InRow.ItemConn = Core.ConnectService.Instance.CreateProvider(CInt(Tbl.Rows(I)("DBType")), Tbl.Rows(I)("Database"), Tbl.Rows(I)("ServerName"), Tbl.Rows(I)("UID"), Tbl.Rows(I)("PWD"))

                Result.Add(InRow)
            Next

            ReturnValue = Result
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' 加载数据文件信息
    ''' </summary>
    ''' <param name="sFile">账套文件地址</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim DT As New DataTable
        Dim NewDT As DataTable = Nothing
        Dim FResult As DataTable = Nothing
        NewDT = New DataTable
        ' The columns match OnLoadAcct and OnLoadAcctMore so that GetAccounts can read any
        ' loader's table the same way.
        NewDT.TableName = "FileData"

        NewDT.Columns.Add("ZtBh")
        NewDT.Columns.Add("ZtName")
        NewDT.Columns.Add("Database")
        NewDT.Columns.Add("ServerName")
        NewDT.Columns.Add("DBType")
        ' DBType is given a typed column after it is added, while the other seven columns keep the
        ' default string type.
        NewDT.Columns("DBType").DataType = GetType(System.Data.DbType)
        NewDT.Columns.Add("UID")
        NewDT.Columns.Add("PWD")
        NewDT.Columns.Add("DispName")

        ' An empty argument falls back to the configured database name, which AutoGet may have set
        ' from the same parameter.
        If sFile = "" Then
            sFile = CurrentMainConfig.ConnectParamter.DataBase
        End If
        ' The fixed server string from InstallResults' ASA branch hands loading to the catalogue
        ' query. OnLoadAcct's result, which may be Nothing, is returned as it is.
        If UCase(sFile) = "NGSOFT" Then
            FResult = OnLoadAcct()

            Return FResult
        End If

        ' An existing file becomes one account. Code, name and display name are the file name
        ' without extension, so a path ending in acc01.db shows as "acc01", while server and
        ' database both hold the full path.
        If File.Exists(sFile) Then
            Dim NR As DataRow
            '普通数据文件模式
            NR = NewDT.NewRow

            NR("ZtBh") = FileOperator.GetFileNameWOExt(sFile)
            NR("ZtName") = FileOperator.GetFileNameWOExt(sFile)
            NR("ServerName") = sFile
            NR("Database") = sFile
            NR("DBType") = CurrentMainConfig.DataBaseType
            NR("UID") = CurrentMainConfig.ConnectParamter.User
            NR("PWD") = CurrentMainConfig.ConnectParamter.Password
            NR("DispName") = FileOperator.GetFileNameWOExt(sFile)

            NewDT.Rows.Add(NR)
        Else
            '  单数据源模式
            '只选择一个
            Dim NR As DataRow
            ' A string that is not an existing file is used unchanged for every field, giving a
            ' single account whose code, name, database and server all equal that string.
            NR = NewDT.NewRow
            NR("ZtBh") = sFile
            NR("ZtName") = sFile
            NR("ServerName") = sFile
            NR("Database") = sFile
            NR("DBType") = CurrentMainConfig.DataBaseType
            NR("UID") = CurrentMainConfig.ConnectParamter.User
            NR("PWD") = CurrentMainConfig.ConnectParamter.Password
            NR("DispName") = sFile

            NewDT.Rows.Add(NR)
        End If

        FResult = NewDT

        Return FResult
    End Function

    ''' <summary>
    ''' Lists every database on the server that holds a table named ACCPER and returns one account
    ''' row per database, all sharing the configured server and credentials.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim DT As New ArrayList
        Dim NewDT As DataTable = Nothing
        NewDT = New DataTable
        NewDT.TableName = "AcctMoreData"

        Dim ZtBH As String
        Dim DS As DataTable
        Dim FResult As DataTable
        Dim Tbl As New DataTable
        Dim CurrentSQL As String = ""
        Dim R As DataRow
        NewDT.Columns.Add("ZtBh")
        NewDT.Columns.Add("ZtName")
        NewDT.Columns.Add("Database")
        NewDT.Columns.Add("ServerName")
        NewDT.Columns.Add("DBType")
        NewDT.Columns("DBType").DataType = GetType(System.Data.DbType)
        NewDT.Columns.Add("UID")
        NewDT.Columns.Add("PWD")
        NewDT.Columns.Add("DispName")

        ZtBH = ""
        ' FResult starts as the empty table with columns, so an early return still gives callers
        ' the right schema.
        FResult = NewDT

        If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLServer Or Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Sybase Then
            ' For SQL Server and Sybase the main connection is opened on master so that
            ' sysdatabases and each database's sysobjects can be reached from one connection.
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)

            CurrentSQL = " Select name "
            CurrentSQL &= " from sysdatabases "
            ' The names are compared upper-cased, so system databases are excluded whatever their
            ' case.
            CurrentSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            CurrentSQL &= " Order by name "

            Me.CurrentMainConfig.MainConn.CommandText = CurrentSQL
            Tbl = Me.CurrentMainConfig.MainConn.GetDataTable

            CurrentSQL = ""
            ' Each database contributes one SELECT that returns its own name only when its
            ' sysobjects holds a user table named ACCPER. The pieces are joined with UNION ALL, so
            ' the result lists only the databases that hold that table.
            For Dbi As Integer = 0 To Tbl.Rows.Count - 1
                If CurrentSQL <> "" Then CurrentSQL &= vbCrLf & " union all "

                ' The name is used twice with different escaping. SqlText doubles quotes for the
                ' string literal, so O'Hara becomes 'O''Hara', and the next line doubles "]"
                ' inside the bracketed identifier, so a]b becomes [a]]b].
                CurrentSQL &= " select '" & SqlText(CStr(Core.Common.FormatValue(Tbl.Rows(Dbi)(0), Enums.iDataFormat.Str, Nothing, -1))) & "' n1"
                CurrentSQL &= " from [" & Replace(CStr(Core.Common.FormatValue(Tbl.Rows(Dbi)(0), Enums.iDataFormat.Str, Nothing, -1)), "]", "]]") & "].dbo.sysobjects "
                CurrentSQL &= " where upper(name) ='ACCPER' and type ='U'"
            Next

            ' The ORDER BY is added once after the last SELECT, so it sorts the whole union by
            ' database name.
            If CurrentSQL <> "" Then CurrentSQL &= " order by 1"

            ' When sysdatabases returned nothing beyond the excluded names, the empty table is
            ' returned and no union is run.
            If CurrentSQL = "" Then Return FResult

        ElseIf Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
            ' On Oracle the owners of tables named ACCPER are listed, and each owner becomes one
            ' account.
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Core.DataProvider.DbCate.Oracle, "master", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)

            CurrentSQL = " select distinct OWNER "
            CurrentSQL &= " from SYS.ALL_TABLES"
            CurrentSQL &= " where upper(TABLE_NAME) ='ACCPER'"
            CurrentSQL &= " order by OWNER "

            Me.CurrentMainConfig.MainConn.CommandText = CurrentSQL
            DS = Me.CurrentMainConfig.MainConn.GetDataTable()
        End If

        ' The SQL from whichever branch ran is executed here. Its first column, a database name or
        ' an owner, fills code, name, database and display name of each row.
        Me.CurrentMainConfig.MainConn.CommandText = CurrentSQL
        DS = Me.CurrentMainConfig.MainConn.GetDataTable()

        If DS.Rows.Count > 0 Then
            For i As Integer = 0 To DS.Rows.Count - 1
                R = NewDT.NewRow()
                R("ZtBh") = DS.Rows(i)(0)
                R("ZtName") = DS.Rows(i)(0)

                R("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
                R("Database") = DS.Rows(i)(0)
                R("DBType") = Me.CurrentMainConfig.DataBaseType
                R("UID") = Me.CurrentMainConfig.ConnectParamter.User
                R("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                R("DispName") = DS.Rows(i)(0)

                NewDT.Rows.Add(R)
            Next
        Else
            ' When nothing is found the user sees an information box, and the empty table is still
            ' returned.
            Core.Common.MsgBox("无新中大帐套！", MsgBoxStyle.Information, "")
        End If

        FResult = NewDT
        Return FResult

    End Function

    ''' <summary>
    ''' Reads the account list from the catalogue database's user and year tables and returns one
    ''' row per user code. The result has the same eight columns as the other loaders, or is Nothing
    ''' when the catalogue is empty.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim cSql As String
        Dim NewDT As New DataTable
        Dim SDT As DataTable = Nothing

        '创建主连接
        If CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
            '创建主连接
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Core.DataProvider.DbCate.Oracle, "NGSoft", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        Else
            '创建主连接
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "NGSoft", Me.CurrentMainConfig.ConnectParamter.Server, Me.CurrentMainConfig.ConnectParamter.User, Me.CurrentMainConfig.ConnectParamter.Password)
        End If

        ' Catalogue tables get the NGSoft prefix only for Oracle; other types resolve them in the
        ' connection's database. fn_TBName uses m_DBName, which only this method assigns, for the
        ' catalogue query.
        m_DBName = IIf(CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle, "NGSoft", "")

        cSql = "SELECT DISTINCT u.ucode"
        cSql &= ",u.uname"
        cSql &= ",u.dbname"
        ' fn_TBName is called while m_DBName is set, so on Oracle the catalogue tables carry its
        ' prefix and not the current row's database.
        cSql &= " FROM " & fn_TBName("ngusers", "u")
        cSql &= "," & fn_TBName("ngyeardb", "y")
        cSql &= " WHERE u.ucode = y.ucode "
        ' Joining ngyeardb gives one row per user code and year. DISTINCT lists a code with
        ' several years only once, with its database name.
        cSql &= " ORDER BY u.ucode"

        Me.CurrentMainConfig.MainConn.CommandText = cSql
        SDT = Me.CurrentMainConfig.MainConn.GetDataTable()
        ' m_DBName is cleared right after the query so that later fn_TBName calls on Oracle use
        ' CurrentRowItem's Database value.
        m_DBName = ""

        'Ngsoft.dbo.ngyeardb ' id ucode zhcode uyear dbname Marked
        'Ngsoft.dbo.ngusers ' id ucode uname pswd fixdate opening FixNullPro Marked Modifydate

        NewDT.TableName = "CorpData"
        NewDT.Columns.Add("ZtBh")
        NewDT.Columns.Add("ZtName")
        NewDT.Columns.Add("Database")
        NewDT.Columns.Add("ServerName")
        NewDT.Columns.Add("DBType")
        NewDT.Columns("DBType").DataType = GetType(System.Data.DbType)
        NewDT.Columns.Add("UID")
        NewDT.Columns.Add("PWD")
        NewDT.Columns.Add("DispName")

        ' An empty catalogue returns Nothing, not the empty table. GetAccounts handles this
        ' through CheckEmpty, and OnLoadDataFile passes it on as it is.
        If Common.CheckEmpty(SDT) Then Return Nothing

        Dim R As DataRow
        Dim ZtBh, ZtName, DBSource As String
        For i As Integer = 0 To SDT.Rows.Count - 1

            ' Rows whose user code formats to an empty string are skipped, so a blank code never
            ' becomes an account.
            If Core.Common.FormatValue(SDT.Rows(i)(0), Enums.iDataFormat.Str, Nothing, -1) <> "" Then
                ZtBh = Core.Common.FormatValue(SDT.Rows(i)(0), Enums.iDataFormat.Str, Nothing, -1)
                ZtName = Core.Common.FormatValue(SDT.Rows(i)(1), Enums.iDataFormat.Str, Nothing, -1)
                DBSource = Core.Common.FormatValue(SDT.Rows(i)(2), Enums.iDataFormat.Str, Nothing, -1)

                R = NewDT.NewRow
                R("ZtBh") = ZtBh
                R("ZtName") = ZtName
                ' Server and credentials come from the configuration, and only the database name
                ' comes from the catalogue's dbname column.
                R("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
                R("Database") = DBSource
                R("DBType") = CurrentMainConfig.DataBaseType
                R("UID") = Me.CurrentMainConfig.ConnectParamter.User
                R("PWD") = Me.CurrentMainConfig.ConnectParamter.Password
                R("DispName") = ZtName
                NewDT.Rows.Add(R)
            End If
        Next

        Return NewDT
    End Function

    ''' <summary>
    ''' Builds a table reference. On Oracle it is prefixed with m_DBName, or with the current row's
    ''' Database when m_DBName is empty, and on other types the name stays bare. The alias, when
    ''' given, follows after a space: with Database "ACC01", fn_TBName("accper", "b") gives
    ''' "ACC01.accper b" on Oracle and "accper b" elsewhere.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
            If m_DBName = "" Then
                ' This branch reads CurrentRowItem, so on Oracle it needs a current account
                ' whenever m_DBName is empty.
                fn_TBName = CStr(CurrentRowItem.ExpPara("Database")) & "." & sTableName
            Else
                fn_TBName = m_DBName & "." & sTableName
            End If
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    Private Function SqlText(ByVal sValue As String) As String
        ' Doubles each single quote so that a value can sit inside a quoted SQL literal, so
        ' O'Brien becomes O''Brien. It is used only inside quotes, never for identifiers.
        Return Replace(sValue, "'", "''")
    End Function

    ''' <summary>
    ''' 获取帐套的公司名称
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetCompanyName() As String
        ' The override gives no company name and returns an empty string.
        Return ""
    End Function

    ''' <summary>
    '''  获取年份列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim StartYear, EndYear As Integer
        Dim Result As List(Of Integer) = Nothing
        Dim Years As New List(Of Integer)
        ' Reads the distinct year values from the period table through the current account's
        ' connection.
        Dim PeriodSql As String = "select distinct uyear "

        PeriodSql &= vbNewLine & " from " & Me.fn_TBName("accper")
        ' The test for a missing year depends on the stored type. Type 2 uses IS NOT NULL, and
        ' every other type excludes the empty string.
        If CurrentRowItem.ExpPara("DBType") = 2 Then
            PeriodSql &= vbNewLine & " where uyear is not null"
        Else
            PeriodSql &= vbNewLine & " where uyear<>''"
        End If
        PeriodSql &= vbNewLine & " order by 1"

        Me.CurrentRowItem.ItemConn.CommandText = PeriodSql
        Dim PTable As DataTable = Me.CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(PTable) Then Return Nothing

        ' The first and last rows give the lowest and highest years, because the query orders by
        ' the year column.
        StartYear = PTable.Rows(0)(0)
        EndYear = PTable.Rows(PTable.Rows.Count - 1)(0)

        ' Every year between the two is listed, even years with no periods. Stored years 2018 and
        ' 2021 give 2018, 2019, 2020 and 2021.
        For I As Integer = StartYear To EndYear
            Years.Add(I)
        Next

        Result = Years

        Return Result
    End Function

    ''' <summary>
    ''' 获取期间列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim Result As List(Of Integer) = Nothing
        Dim SQL As String
        Dim fPeriods As DataTable = Nothing

        Dim Periods As New List(Of Integer)

        ' Periods are read for BegYear, not Year, so the list reflects the start year of the
        ' selected range.
        SQL = "select accper "
        SQL &= " from " & Me.fn_TBName("accper")
        ' BegYear is quoted, as the transfer methods quote the year.
        SQL &= " where uyear= '" & CurrentRowItem.BegYear & "'"

        SQL &= " order by accper"
        Me.CurrentRowItem.ItemConn.CommandText = SQL
        fPeriods = Me.CurrentRowItem.ItemConn.GetDataTable()

        ' No periods for that year returns Nothing, not an empty list.
        If Common.CheckEmpty(fPeriods) Then Return Nothing

        For I As Integer = 0 To fPeriods.Rows.Count - 1
            ' The periods keep the query's order, so the list ascends by accper.
            Periods.Add(fPeriods.Rows(I)(0))
        Next

        Result = Periods

        Return Result
    End Function

#End Region

#Region "总帐转换信息"
    Protected Overrides Function TransferDefine() As Boolean
        ' The SQL comes from the base class's GetDefineData, and this override only passes it to
        ' the transfer.
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim StSql As String
        Dim ValueResult As Boolean = False

        StSql = ""
        ' AppendColName attaches the target column names, so the transfer receives IntPeriod,
        ' StartPeriod and EndPeriod, not the source names.
        StSql = "SELECT accper" & AppendColName("IntPeriod")
        StSql &= vbNewLine & ",begindt" & AppendColName("StartPeriod")
        StSql &= vbNewLine & ",enddt " & AppendColName("EndPeriod")
        StSql &= vbNewLine & " FROM " & Me.fn_TBName("accper")
        ' The year is quoted as a string literal, the same as in GetPeriods and the other transfer
        ' queries.
        StSql &= vbNewLine & " Where uyear = '" & CurrentRowItem.Year & "'"
        StSql &= vbNewLine & " ORDER BY accper"
        ValueResult = CurrentTransfer.TranData(StSql)

        Return ValueResult
    End Function

    ''' <summary>
    ''' Merges customers, suppliers, employees, departments and projects into one flat list of
    ''' auxiliary items. Each item is tagged with its type letter, has no parent, sits at level 1
    ''' and is marked as detail.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim StSql As String = ""

        ' Only the first SELECT carries the target column names, since a UNION takes its column
        ' names from its first branch.
        StSql &= vbNewLine & " SELECT 'C'" & AppendColName("ProjTypeCode")
        StSql &= vbNewLine & ",compno" & AppendColName("ProjCode")
        StSql &= vbNewLine & ",compname" & AppendColName("ProjName")
        StSql &= vbNewLine & ",''" & AppendColName("ProjParentCode")
        StSql &= vbNewLine & ",1" & AppendColName("ProjLevel")
        StSql &= vbNewLine & ",1" & AppendColName("ProjIsDetail")
        StSql &= vbNewLine & " FROM " & fn_TBName("customfile")
        ' Every branch filters on the current account code, escaped with SqlText.
        StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " union all"
        StSql &= vbNewLine & " SELECT 'S'"
        StSql &= vbNewLine & ",compno"
        StSql &= vbNewLine & ",compname"
        StSql &= vbNewLine & ",''"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & " FROM " & fn_TBName("supplyfile")
        StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " union all"
        StSql &= vbNewLine & " SELECT 'E'"
        StSql &= vbNewLine & ",empno"
        StSql &= vbNewLine & ",lastname"
        StSql &= vbNewLine & ",''"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & " from " & fn_TBName("employee")
        StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " union all"
        StSql &= vbNewLine & " SELECT 'D'"
        StSql &= vbNewLine & ",deptno"
        StSql &= vbNewLine & ",deptname"
        StSql &= vbNewLine & ",''"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & " from " & fn_TBName("dept")
        StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " union all"
        StSql &= vbNewLine & " SELECT 'P'"
        StSql &= vbNewLine & ",proj_code"
        StSql &= vbNewLine & ",proj_name"
        StSql &= vbNewLine & ",''"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & ",1"
        StSql &= vbNewLine & " from " & fn_TBName("fg_item")
        StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        ' The list is ordered by type letter and then item code across all five branches.
        StSql &= vbNewLine & " order by 1,2"

        Return CurrentTransfer.TranData(StSql)
    End Function

    ''' <summary>
    ''' Returns one row per type letter (C, S, E, D and P), and only for the types whose source
    ''' table has rows for the current account. An account with no employee rows gets no 'E' row.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim StSql As String = ""

        ' Type 6 gets English type names, and any other type gets the Chinese names in the else
        ' branch. The letters are the same in both.
        If CurrentRowItem.ExpPara("DBType") = 6 Then
            StSql = ""
            ' DISTINCT on constant values reduces any number of matching rows to one row per
            ' table.
            StSql &= vbNewLine & " SELECT distinct 'C','Customer'"
            StSql &= vbNewLine & " from " & fn_TBName("customfile")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'S','Supplier'"
            StSql &= vbNewLine & " from " & fn_TBName("supplyfile")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'E','Employee'"
            StSql &= vbNewLine & " from " & fn_TBName("employee")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'D','Department'"
            StSql &= vbNewLine & " from " & fn_TBName("dept")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'P','Project'"
            StSql &= vbNewLine & " from " & fn_TBName("fg_item")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " order by 1"
        Else
            StSql = ""
            StSql &= vbNewLine & " SELECT distinct 'C','客户核算'"
            StSql &= vbNewLine & " from " & fn_TBName("customfile")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'S','供应商核算'"
            StSql &= vbNewLine & " from " & fn_TBName("supplyfile")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'E','人员核算'"
            StSql &= vbNewLine & " from " & fn_TBName("employee")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'D','部门核算'"
            StSql &= vbNewLine & " from " & fn_TBName("dept")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " union all"
            StSql &= vbNewLine & " SELECT distinct 'P','项目核算'"
            StSql &= vbNewLine & " from " & fn_TBName("fg_item")
            StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " order by 1"
        End If

        Return CurrentTransfer.TranData(StSql)
    End Function

    ''' <summary>
    ''' Exports the chart of accounts with code, name, the first character of the code, a direction
    ''' of 1 or -1 from ac_bala, a count of auxiliary types, and one type letter column for each of
    ''' the five types.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim StSql As String = ""

        StSql = "SELECT ac_code"
        StSql &= vbNewLine & ",ac_name"
        ' GetSQLSubString gets the row's type so that the substring syntax matches the database.
        StSql &= vbNewLine & "," & Core.SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "ac_code", 1, 1)
        StSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_bala='1'", "1", "-1")
        ' The five CASE terms are added into one count. With ac_char '3' and ac_dept '1' the count
        ' is 2 and the letter columns are 'C', NULL, NULL, 'D', NULL.
        StSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "1", "0")
        StSql &= vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "1", "0")
        StSql &= vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "1", "0")
        StSql &= vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "1", "0")
        StSql &= vbNewLine & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "1", "0")
        ' Because ac_char holds a single value, at most one of the C, S and E columns can be
        ' non-null for an account.
        StSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "'C'", "NULL")
        StSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "'S'", "NULL")
        StSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "'E'", "NULL")
        StSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "'D'", "NULL")
        StSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "'P'", "NULL")

        StSql &= vbNewLine & " From " & fn_TBName("fg_acco")
        StSql &= vbNewLine & " where ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " Order by ac_code"

        Return CurrentTransfer.TranData(StSql)
    End Function

    ''' <summary>
    ''' Builds opening balances for the start period as one UNION ALL. One branch gives account
    ''' totals with five empty type slots, and five branches fill one type slot each (customer,
    ''' supplier, employee, department, and department with project).
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim StSql As String = ""
        Dim Accbal As String = ""

        StSql = "SELECT g.ac_code " & AppendColName("AcctCode")
        ' The five NULL slots of the first branch line up with the five type-code columns that the
        ' later branches fill.
        For k As Integer = 1 To 5
            StSql &= vbNewLine & ",NULL"
            Select Case k
                Case 1
                    StSql &= vbNewLine & AppendColName("AcctProjTypeCode1")
                Case 2
                    StSql &= vbNewLine & AppendColName("AcctProjTypeCode2")
                Case 3
                    StSql &= vbNewLine & AppendColName("AcctProjTypeCode3")
                Case 4
                    StSql &= vbNewLine & AppendColName("AcctProjTypeCode4")
                Case 5
                    StSql &= vbNewLine & AppendColName("AcctProjTypeCode5")
            End Select
        Next

        Accbal = ""
        ' Movements of the periods before BegPeriod are added to the year opening. With BegPeriod
        ' 3 this appends "+ de_ap01 - cr_ap01 + de_ap02 - cr_ap02", each wrapped by N2Z, and with
        ' BegPeriod 1 it adds nothing.
        For I As Integer = 1 To CurrentRowItem.BegPeriod - 1
            Accbal &= " + " & N2Z("b.de_ap" & I.ToString("00"), "0") & " - " & N2Z("b.cr_ap" & I.ToString("00"), "0")
        Next
        ' The opening is bf_bala plus de_sum minus cr_sum plus the earlier movements, summed per
        ' account and then multiplied by 1 or -1 from the account's ac_bala.
        StSql &= vbNewLine & ",sum((" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & Accbal & "))"
        StSql &= vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") & AppendColName("BegBal")
        StSql &= vbNewLine & ",0" & AppendColName("BegQty")
        StSql &= vbNewLine & " From " & fn_TBName("fg_acco", "g")
        StSql &= vbNewLine & " left join " & fn_TBName("gl_acco", "b")
        StSql &= vbNewLine & " on b.ocode = g.ocode "
        ' The exact match on the code gives each account only its own gl_acco rows, as in
        ' TransferBalanceFull.
        StSql &= vbNewLine & " and b.ac_code = g.ac_code "
        StSql &= vbNewLine & " where b.uyear = '" & CurrentRowItem.Year & "'"
        StSql &= vbNewLine & " and g.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        ' The grouping includes ac_bala so that the direction CASE outside the SUM is valid.
        StSql &= vbNewLine & " group by g.ac_code,g.ac_bala"
        StSql &= vbNewLine & vbNewLine & " union all" & vbNewLine
        StSql &= vbNewLine & " SELECT b.ac_code "
        ' The customer branch puts compno in the first type slot and leaves the other four empty.
        StSql &= vbNewLine & ",b.compno,'','','',''"
        Accbal = ""
        For I As Integer = 1 To CurrentRowItem.BegPeriod - 1
            ' cu_total and ve_total use other column names (den_ap/crn_ap, baln_init and
            ' den_sum/crn_sum), so their prior-period sum is rebuilt with those names.
            Accbal &= " + " & N2Z("b.den_ap" & Format(I, "00"), "0") & " - " & N2Z("b.crn_ap" & Format(I, "00"), "0")
        Next
        StSql &= vbNewLine & ",(" & N2Z("b.baln_init", "0") & " + " & N2Z("b.den_sum", "0") & " - " & N2Z("b.crn_sum", "0") & Accbal & ")"
        StSql &= vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        StSql &= vbNewLine & ",0"
        StSql &= vbNewLine & " From " & fn_TBName("cu_total", "b")
        StSql &= vbNewLine & " ," & fn_TBName("fg_acco", "g")
        StSql &= vbNewLine & " where b.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        StSql &= vbNewLine & " and g.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        ' Each type branch joins fg_acco only to read ac_bala for the sign. It does not group, so
        ' each source row stays a separate output row.
        StSql &= vbNewLine & " and b.ac_code = g.ac_code"
        StSql &= vbNewLine & vbNewLine & " union all" & vbNewLine
        StSql &= vbNewLine & " SELECT b.ac_code "
        ' The supplier branch fills slot two, and the following branches fill slots three to five
        ' in the same way.
        StSql &= vbNewLine & ",'',b.compno,'','',''"
        Accbal = ""
        For I As Integer = 1 To CurrentRowItem.BegPeriod - 1
            Accbal &= " + " & N2Z("b.den_ap" & Format(I, "00"), "0") & " - " & N2Z("b.crn_ap" & Format(I, "00"), "0")
        Next
        StSql &= vbNewLine & ",(" & N2Z("b.baln_init", "0") & " + " & N2Z("b.den_sum", "0") & " - " & N2Z("b.crn_sum", "0") & Accbal & ")"
        StSql &= vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        StSql &= vbNewLine & ",0"
        StSql &= vbNewLine & " From " & fn_TBName("ve_total", "b")
        StSql &= vbNewLine & " ," & fn_TBName("fg_acco", "g")
        StSql &= vbNewLine & " where b.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        StSql &= vbNewLine & " and g.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.ac_code = g.ac_code"

        StSql &= vbNewLine & vbNewLine & " union all" & vbNewLine
        StSql &= vbNewLine & " SELECT b.ac_code "
        ' The gl_indi, gl_dept and gl_proj branches use the same de_ap, cr_ap, bf_bala and de_sum
        ' column names as gl_acco.
        StSql &= vbNewLine & ",'','',b.indivi,'',''"
        Accbal = ""
        For I As Integer = 1 To CurrentRowItem.BegPeriod - 1
            Accbal &= " + " & N2Z("b.de_ap" & Format(I, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(I, "00"), "0")
        Next
        StSql &= vbNewLine & ",(" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & Accbal & ")"
        StSql &= vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        StSql &= vbNewLine & ",0"
        StSql &= vbNewLine & " From " & fn_TBName("gl_indi", "b")
        StSql &= vbNewLine & " ," & fn_TBName("fg_acco", "g")
        StSql &= vbNewLine & " where b.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        StSql &= vbNewLine & " and g.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.ac_code = g.ac_code"

        StSql &= vbNewLine & vbNewLine & " union all" & vbNewLine
        StSql &= vbNewLine & " SELECT b.ac_code "
        StSql &= vbNewLine & ",'','','',b.deptno,''"
        Accbal = ""
        For I As Integer = 1 To CurrentRowItem.BegPeriod - 1
            Accbal &= " + " & N2Z("b.de_ap" & Format(I, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(I, "00"), "0")
        Next
        StSql &= vbNewLine & ",(" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & Accbal & ")"
        StSql &= vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        StSql &= vbNewLine & ",0"
        StSql &= vbNewLine & " From " & fn_TBName("gl_dept", "b")
        StSql &= vbNewLine & " ," & fn_TBName("fg_acco", "g")
        StSql &= vbNewLine & " where b.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        StSql &= vbNewLine & " and g.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.ac_code = g.ac_code"
        StSql &= vbNewLine & vbNewLine & " union all" & vbNewLine
        StSql &= vbNewLine & " SELECT b.ac_code "
        ' Project balances carry both the department number and the project code, so a project row
        ' also fills slot four.
        StSql &= vbNewLine & ",'','','',b.deptno,b.proj_code"
        Accbal = ""
        For I As Integer = 1 To CurrentRowItem.BegPeriod - 1
            Accbal &= " + " & N2Z("b.de_ap" & Format(I, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(I, "00"), "0")
        Next
        StSql &= vbNewLine & ",(" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & Accbal & ")"
        StSql &= vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        StSql &= vbNewLine & ",0"
        StSql &= vbNewLine & " From " & fn_TBName("gl_proj", "b")
        StSql &= vbNewLine & " ," & fn_TBName("fg_acco", "g")
        StSql &= vbNewLine & " where b.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
        StSql &= vbNewLine & " and g.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and b.ac_code = g.ac_code"
        StSql &= vbNewLine & " Order By 1"

        ' The loop turns "Order By 1" into "Order By 1,2,3,4,5,6", sorting by account code and
        ' then each type slot.
        For I As Integer = 1 To 5
            StSql &= vbNewLine & "," & CStr(I + 1)
        Next

        Return CurrentTransfer.TranData(StSql)
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps a column in the row type's null-replacement expression, so a missing period amount
        ' counts as the default, which is 0 here.
        Return Core.SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)
    End Function

    Private Function A3_IsOldVer() As Boolean

        Dim tSQL As String
        Dim rTable As DataTable = Nothing

        '可能是旧版的帐了
        tSQL = "select count(*) "
        ' Counts the rows of gl_projtr whose tr_id is 0, using fn_TBName for the table name.
        tSQL &= " from " & fn_TBName("gl_projtr") & " where tr_id=0"

        Me.CurrentRowItem.ItemConn.CommandText = tSQL
        rTable = Me.CurrentRowItem.ItemConn.GetDataTable()

        If rTable.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    '由于sybase发布版本无法支持全转，所以看看下面采用一年一年的转换
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim StSql As String
        Dim ValueResult As Boolean = False

        StSql = ""
        ' Builds and sends one query per period from BegPeriod to EndPeriod.
        For k As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            StSql = "SELECT b.ac_code " & AppendColName("Code")
            ' The period number is written into the SQL as a constant column.
            StSql &= vbNewLine & "," & k & AppendColName("IntPeriod")
            ' ===================================================================================
            '期初余额 =  年初余额 + 调整期余额 + 累计发生数期初余额 - 累计发生数期末余额

            '累计发生数期初余额 = 累计发生数借方期初 + sum(累计发生数借方调整期各期)
            '- 累计发生数贷方期初 - sum(累计发生数贷方调整期各期)
            Dim dbTempAccBal, dbTempAccXBal, dbTempAccYBal As String
            dbTempAccBal = ""
            dbTempAccXBal = ""
            dbTempAccYBal = ""

            ' Movement is accumulated from period 1 up to the period before k. With k = 5 this
            ' adds periods 01 to 04. When k is 1 nothing is added.
            For I As Integer = 1 To k - 1
                dbTempAccBal &= " + " & N2Z("b.de_ap" & Format(I, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(I, "00"), "0")
            Next

            ' The debit and credit columns hold only period k's own movement.
            dbTempAccXBal = N2Z("b.de_ap" & Format(k, "00"), "0")
            dbTempAccYBal = N2Z("b.cr_ap" & Format(k, "00"), "0")

            ' Worked case for k = 3 on an account with ac_bala '1': bf_bala 100, de_sum 0, cr_sum
            ' 0, de_ap01 50, cr_ap01 20, de_ap02 0 and cr_ap02 10 give an opening of 120, and
            ' de_ap03 and cr_ap03 go to DebitBal and CreditBal.
            StSql &= vbNewLine & ",(" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & dbTempAccBal & ")"
            StSql &= vbNewLine & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") & AppendColName("BegBal")
            StSql &= vbNewLine & " ,0 " & AppendColName("BegQty")
            StSql &= vbNewLine & ",(" & dbTempAccXBal & ")" & AppendColName("DebitBal")
            StSql &= vbNewLine & ",(" & dbTempAccYBal & ")" & AppendColName("CreditBal")
            StSql &= vbNewLine & ",0" & AppendColName("DebitQty")
            StSql &= vbNewLine & ",0" & AppendColName("CreditQty")
            StSql &= vbNewLine & " From " & fn_TBName("gl_acco", "b")
            StSql &= vbNewLine & " ," & fn_TBName("fg_acco", "g")
            StSql &= vbNewLine & " where b.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " and b.uyear = '" & CurrentRowItem.Year & "'"
            StSql &= vbNewLine & " and g.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " and b.ac_code = g.ac_code"
            StSql &= vbNewLine & " Order by 1 "

            ' Each period is sent as its own statement instead of one UNION ALL. The method
            ' returns False as soon as one TranData call fails.
            If Not CurrentTransfer.TranData(StSql) Then Return False
        Next

        ' True is reached only when every period was sent without failure. An empty range, with
        ' BegPeriod above EndPeriod, sends nothing and also returns True.
        ValueResult = True
        Return ValueResult

    End Function

    ''' <summary>
    ''' Builds voucher lines for every period in the range as one UNION ALL, one SELECT per period
    ''' table gl_trn01, gl_trn02 and so on. Each line is joined to its gl_projtr split rows when
    ''' they exist.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim cSql As String = ""

        For I As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' The separator goes only before the second and later SELECTs, so one period yields a
            ' single SELECT.
            If I > CurrentRowItem.BegPeriod Then cSql &= vbNewLine & vbNewLine & " UNION ALL " & vbNewLine

            cSql &= vbNewLine & " Select null" & AppendColName("Flag")
            cSql &= vbNewLine & ",a.tr_date" & AppendColName("MakeDate")
            cSql &= vbNewLine & "," & CStr(I) & AppendColName("IntPeriod")
            ' The voucher group name is looked up per row from gl_trtype by the line's type code.
            cSql &= vbNewLine & ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) " & AppendColName("VchGroup")
            cSql &= vbNewLine & ",a.tr_num" & AppendColName("GroupNum")
            cSql &= vbNewLine & ",a.tr_bills" & AppendColName("AttachmentCount")
            cSql &= vbNewLine & ",a.ac_code" & AppendColName("AcctCode")

            ' When there is no matching gl_projtr row, p.trn_id is null and the type codes come
            ' from the voucher line. Otherwise they come from the split row.
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_custom", "p.tr_custom") & AppendColName("ProjCode1")
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor") & AppendColName("ProjCode2")
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi") & AppendColName("ProjCode3")
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_dept", "p.tr_dept") & AppendColName("ProjCode4")
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_proj", "p.tr_proj") & AppendColName("ProjCode5")

            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_note", "p.tr_note") & AppendColName("Summary")
            ' A zero line debit stays 0. Otherwise p.tr_de is used unless the split is absent or
            ' zero, so a 500 debit line with two split rows of 300 and 200 yields two rows
            ' carrying 300 and 200.
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_de=0", "a.tr_de", "p.tr_de")) & AppendColName("DebitBal")
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_cr=0", "a.tr_cr", "p.tr_cr")) & AppendColName("CreditBal")
            ' A quantity is filled only when the matching amount on the voucher line is neither
            ' null nor 0.
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de is null or a.tr_de=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) & AppendColName("DebitQty")
            cSql &= vbNewLine & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr is null or a.tr_cr=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) & AppendColName("CreditQty")
            cSql &= vbNewLine & ",a.producer" & AppendColName("MakeUser")
            ' a.id and p.id are output columns 19 and 20, which the final ORDER BY refers to by
            ' position.
            cSql &= vbNewLine & ",a.id,p.id "
            ' Format gives two digits, so period 3 reads from gl_trn03.
            cSql &= vbNewLine & " From " & fn_TBName("gl_trn" & Format(I, "00"), "a")

            If CurrentRowItem.ExpPara("DBType") = 1 Then
                ' For type 1 the join uses LEFT JOIN on a subquery of gl_projtr that drops rows
                ' whose project is in the 'CashFlow' class for this account. The names inside the
                ' subquery are not passed through fn_TBName.
                cSql &= vbNewLine & " left join (select gl_projtr.* from gl_projtr left join fg_item on gl_projtr.tr_proj=fg_item.proj_code where fg_item.projclass<>'CashFlow' and fg_item.ocode='" & SqlText(CurrentRowItem.Code) & "') p "
                cSql &= vbNewLine & " on p.trn_id = a.id"
                ' Both id and open_num must match for a split row to attach to a voucher line.
                cSql &= vbNewLine & " and p.open_num = a.open_num"
                cSql &= vbNewLine & " where a.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
                cSql &= vbNewLine & " and a.uyear = '" & CurrentRowItem.Year & "'"
            Else
                cSql &= vbNewLine & ", " & fn_TBName("gl_projtr", "p")  '如果是SQL的话，OUTER JOIN要放在前面，所以要分开写
                cSql &= vbNewLine & " where a.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
                cSql &= vbNewLine & " and a.uyear = '" & CurrentRowItem.Year & "'"

                ' Other types join in the WHERE clause. Type 2 marks the optional side with (+),
                ' and any other type uses *= outer-join operators.
                If CurrentRowItem.ExpPara("DBType") = 2 Then
                    cSql &= vbNewLine & " and a.id=p.trn_id(+)"
                    cSql &= vbNewLine & " and a.open_num= p.open_num(+) "
                Else
                    cSql &= vbNewLine & " and a.id*=p.trn_id"
                    cSql &= vbNewLine & " and a.open_num *= p.open_num"
                End If
            End If
        Next
        ' This ORDER BY follows the last SELECT, so it sorts the whole union by date, voucher
        ' group and number.
        cSql &= vbNewLine & " Order by 2,4,5"

        ' The appended positions 19 and 20 extend the sort to line id and split id, which keeps
        ' the lines of each voucher in a fixed order.
        cSql &= vbNewLine & "," & CStr(19)
        cSql &= vbNewLine & "," & CStr(20)

        Return CurrentTransfer.TranData(cSql)

    End Function

#End Region

#Region "进销存转换"
    Protected Overrides Function TransferICCate() As Boolean
        Dim StSql As String = ""

        '处理商品分类表
        StSql = "SELECT prdclass" & AppendColName("ICCode")
        StSql &= vbNewLine & ",prdname" & AppendColName("ICName")
        StSql &= vbNewLine & ",''" & AppendColName("ICParent")
        StSql &= vbNewLine & ",1" & AppendColName("ICLevel")
        StSql &= vbNewLine & ",1" & AppendColName("ICIsDetail")
        StSql &= vbNewLine & " From " & fn_TBName("prdclass")
        StSql &= vbNewLine & " Order by 1"

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim StSql As String = ""

        '处理商品类别表
        StSql = ""
        StSql = "SELECT itemtype" & AppendColName("ICTypeCode")
        StSql &= vbNewLine & ",typename" & AppendColName("ICTypeName")
        StSql &= vbNewLine & " From " & fn_TBName("itemtype")
        StSql &= vbNewLine & " Order by 1"

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim StSql As String = ""

        '处理商品代码表
        StSql = "SELECT i.itemno" & AppendColName("ICItemCode")
        StSql &= vbNewLine & ",i.itemname" & AppendColName("ICItemName")
        StSql &= vbNewLine & ",i.prdclass" & AppendColName("ICCateCode")
        StSql &= vbNewLine & ",i.itemtype" & AppendColName("ICTypeCode")
        StSql &= vbNewLine & ",i.descript" & AppendColName("ICItemModel")
        ' The unit name comes from a per-row lookup in msunit, and it is null when an item's unit
        ' has no match.
        StSql &= vbNewLine & ",(select msname from " & fn_TBName("msunit") & " where msunit=i.msunit)" & AppendColName("ICItemUnit")
        StSql &= vbNewLine & ",i.planprc" & AppendColName("PlanPrice")
        StSql &= vbNewLine & ",0" & AppendColName("SalePrice")
        StSql &= vbNewLine & ",0" & AppendColName("BuyPrice")
        ' The costing code is remapped: 1 to 1, 2 to 2, 4 to 3, 5 to 4, 6 to 5 and 7 to 6. Any
        ' other value, including 3 or null, becomes 2.
        StSql &= vbNewLine & ",case "
        StSql &= vbNewLine & " when primtdno = 1 then 1"
        StSql &= vbNewLine & " when primtdno = 2 then 2"
        StSql &= vbNewLine & " when primtdno = 4 then 3"
        StSql &= vbNewLine & " when primtdno = 5 then 4"
        StSql &= vbNewLine & " when primtdno = 6 then 5"
        StSql &= vbNewLine & " when primtdno = 7 then 6"
        StSql &= vbNewLine & " else 2 "
        StSql &= vbNewLine & " end" & AppendColName("PriceFlag")
        StSql &= vbNewLine & " FROM " & fn_TBName("itemdata", "i")
        StSql &= vbNewLine & " Order by 1 "

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim StSql As String = ""

        '处理仓库表
        StSql = "SELECT warehouse" & AppendColName("ICStockCode")
        StSql &= vbNewLine & ",whname" & AppendColName("ICStockName")
        StSql &= vbNewLine & " FROM " & fn_TBName("warehouse")
        ' Only warehouses with whtype above 0 for the current account are exported, the same
        ' filter TransferICBal uses.
        StSql &= vbNewLine & " where whtype > 0"
        StSql &= vbNewLine & " and ocode='" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " Order by 1"

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim StSql As String = ""

        '处理单据类别
        StSql = "Select transtype" & AppendColName("ICBussCode")
        StSql &= vbNewLine & ",transname" & AppendColName("ICBussName")
        ' Type qualifier 1 maps to flag 0, and every other value, null included, maps to 1.
        StSql &= vbNewLine & ",case "
        StSql &= vbNewLine & "   when transqual = 1 then 0"
        StSql &= vbNewLine & "   else 1"
        StSql &= vbNewLine & " end" & AppendColName("ICBussTypeFlag")
        StSql &= vbNewLine & " from " & fn_TBName("transtype")
        StSql &= vbNewLine & " order by 1"

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim StSql As String = ""

        ' One grouped SELECT per period is joined by UNION ALL, giving one row per item and
        ' period.
        For I As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If I > CurrentRowItem.BegPeriod Then StSql &= vbNewLine & vbNewLine & " union all " & vbNewLine

            StSql &= vbNewLine & " SELECT " & I & AppendColName("ICBalPeriod")
            StSql &= vbNewLine & ",b.itemno" & AppendColName("ICItemCode")
            ' Opening quantity and cost use only rows from earlier periods. For I = 3, periods 1
            ' and 2 form the opening, period 3 forms the receipts and issues, and all three form
            ' the closing.
            StSql &= vbNewLine & ",sum(case when b.accper < " & I & " then " & N2Z("b.inqty", "0") & " else 0 end)"
            StSql &= vbNewLine & "-sum(case when b.accper < " & I & " then " & N2Z("b.outqty", "0") & " else 0 end)" & AppendColName("ICBegQty")
            StSql &= vbNewLine & ",sum(case when b.accper < " & I & " then " & N2Z("b.incost", "0") & " else 0 end)"
            StSql &= vbNewLine & "-sum(case when b.accper < " & I & " then " & N2Z("b.outcost", "0") & " else 0 end)" & AppendColName("ICBegBal")

            ' The cumulative receipt and issue columns are sent as 0 and are not computed.
            StSql &= vbNewLine & ",0" & AppendColName("ICSumRecQty")
            StSql &= vbNewLine & ",0" & AppendColName("ICSumRecBal")
            StSql &= vbNewLine & ",0" & AppendColName("ICSumSendQty")
            StSql &= vbNewLine & ",0" & AppendColName("ICSumSendBal")

            StSql &= vbNewLine & ",sum(case when b.accper = " & I & " then " & N2Z("b.inqty", "0") & "   else 0 end)" & AppendColName("ICRecQty")
            StSql &= vbNewLine & ",sum(case when b.accper = " & I & " then " & N2Z("b.incost", "0") & "  else 0 end)" & AppendColName("ICRecBal")
            StSql &= vbNewLine & ",sum(case when b.accper = " & I & " then " & N2Z("b.outqty", "0") & "  else 0 end)" & AppendColName("ICSendQty")
            StSql &= vbNewLine & ",sum(case when b.accper = " & I & " then " & N2Z("b.outcost", "0") & " else 0 end)" & AppendColName("ICSendBal")

            ' The closing sums have no period condition, so they cover all rows up to I, because
            ' the WHERE clause already limits rows to accper <= I.
            StSql &= vbNewLine & ",sum(" & N2Z("b.inqty", "0") & " - " & N2Z("b.outqty", "0") & ")" & AppendColName("ICEndQty")
            StSql &= vbNewLine & ",sum(" & N2Z("b.incost", "0") & "- " & N2Z("b.outcost", "0") & ")" & AppendColName("ICEndBal")

            ' The variance columns count only items with primtdno 1, taking actual cost minus
            ' planned cost for receipts and for issues.
            StSql &= vbNewLine & ",sum(case when i.primtdno= 1 and b.accper < " & I & " then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") - (" & N2Z("b.outcost", "0") & " - " & N2Z("b.outplncost", "0") & ") else 0 end)" & AppendColName("ICBegDiff")
            StSql &= vbNewLine & ",0" & AppendColName("ICSumRecDiff")
            StSql &= vbNewLine & ",0" & AppendColName("ICSumSendDiff")
            StSql &= vbNewLine & ",sum(case when i.primtdno= 1 and b.accper = " & I & " then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") else 0 end)" & AppendColName("ICRecDiff")
            StSql &= vbNewLine & ",sum(case when i.primtdno= 1 and b.accper = " & I & " then (" & N2Z("b.outcost", "0") & "- " & N2Z("b.outplncost", "0") & ") else 0 end)" & AppendColName("ICSendDiff")
            StSql &= vbNewLine & ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") - (" & N2Z("b.outcost", "0") & " - " & N2Z("b.outplncost", "0") & ") else 0 end)" & AppendColName("ICEndDiff")
            StSql &= vbNewLine & " FROM " & fn_TBName("ec_invtory", "b")
            StSql &= vbNewLine & "," & fn_TBName("itemdata", "i")
            StSql &= vbNewLine & "," & fn_TBName("warehouse", "w")
            StSql &= vbNewLine & " where b.uyear ='" & CurrentRowItem.Year & "'"
            ' This bound keeps later periods out of every sum in the SELECT, not just the closing
            ' columns.
            StSql &= vbNewLine & " and b.accper <= " & I
            StSql &= vbNewLine & " and b.itemno = i.itemno"
            StSql &= vbNewLine & " and b.warehouse = w.warehouse"
            ' Warehouses are limited to whtype above 0 for the current account, so stock in other
            ' warehouses is left out.
            StSql &= vbNewLine & " and w.whtype >0 "
            StSql &= vbNewLine & " and w.ocode='" & SqlText(CurrentRowItem.Code) & "'"
            StSql &= vbNewLine & " group by b.itemno"
        Next
        ' The whole union is sorted by period and then item code.
        StSql &= vbNewLine & " ORDER BY 1,2"

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim StSql As String = ""

        ' Each bill line becomes one row, joining header to body on transid and body to item data
        ' on itemno.
        StSql = "SELECT NULL" & AppendColName("ICListID")
        StSql &= vbNewLine & ",m.transno" & AppendColName("ICTypeCode")
        StSql &= vbNewLine & ",m.billno" & AppendColName("ICListNo")
        StSql &= vbNewLine & ",m.transdt" & AppendColName("ICListDate")
        StSql &= vbNewLine & ",m.warehouse" & AppendColName("ICStockCode")
        StSql &= vbNewLine & ",'' " & AppendColName("ICSendStockCode")
        ' The customer name is looked up per row in enterprise, and it is null when compno has no
        ' match.
        StSql &= vbNewLine & ",(select compname from " & fn_TBName("enterprise") & " where compno = m.compno )" & AppendColName("ICCustomName")
        StSql &= vbNewLine & ",b.itemno" & AppendColName("ICItemCode")
        StSql &= vbNewLine & ",b.prc" & AppendColName("ICPrice")
        StSql &= vbNewLine & ",b.qty" & AppendColName("ICQty")
        StSql &= vbNewLine & ",b.mony" & AppendColName("ICAmount")
        StSql &= vbNewLine & ",i.planprc" & AppendColName("ICPlanPrice")
        StSql &= vbNewLine & ",b.plnmony" & AppendColName("ICPlanAmount")
        StSql &= vbNewLine & ",m.descript" & AppendColName("ICSummary")
        StSql &= vbNewLine & ",m.filinpsn" & AppendColName("ICMaker")
        StSql &= vbNewLine & ",b.lineid"
        StSql &= vbNewLine & " FROM " & fn_TBName("ec_billhead", "m")
        StSql &= vbNewLine & "," & fn_TBName("ec_billbody", "b")
        StSql &= vbNewLine & "," & fn_TBName("itemdata", "i")
        StSql &= vbNewLine & " where m.ocode = '" & SqlText(CurrentRowItem.Code) & "'"
        StSql &= vbNewLine & " and m.uyear = '" & CurrentRowItem.Year & "'"
        ' BETWEEN includes both ends of the selected period range.
        StSql &= vbNewLine & " and m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        StSql &= vbNewLine & " and m.transid = b.transid"
        StSql &= vbNewLine & " and b.itemno = i.itemno"
        ' Column 1 is the constant NULL list id, so rows are in effect ordered by column 16, the
        ' body line id.
        StSql &= vbNewLine & " Order By 1,16"

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean

        Dim StSql As String = ""

        Return CurrentTransfer.TranData(StSql)

    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean

        Dim StSql As String = ""

        Return CurrentTransfer.TranData(StSql)

    End Function
#End Region

#Region "工资资表"

    Protected Overrides Function TransferWage() As Boolean

        Dim StSql As String = ""

        Return CurrentTransfer.TranData(StSql)

    End Function

#End Region

#Region "固定资产系统"

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim StSql As String = ""

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim StSql As String = ""

        Return CurrentTransfer.TranData(StSql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim StSql As String = ""

        Return CurrentTransfer.TranData(StSql)
    End Function
#End Region

End Class
