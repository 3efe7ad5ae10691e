' Connects a SQL Server general-ledger, inventory and fixed-asset database to the
' Std.LibFinCollect collection pipeline by overriding its hooks. InstallResults finds a local
' install through the registry and its Database.ini. AutoGet then takes the database type from the
' chosen search result. GetAccounts lists ledgers in one of two ways: OnLoadAcct reads them from
' the NGSoft catalog, and OnLoadAcctMore scans every server database for an accper table. Each
' ledger item carries its own connection in ItemConn and its dialect in ExpPara("DBType").
' GetYears, GetPeriods and the Transfer methods read CurrentRowItem for that connection and the
' selected year and period range, so a ledger must be chosen first. Most Transfer methods build
' SQL aliased through AppendColName and pass it to CurrentTransfer.TranData.
Imports Std
Imports System.Data
Imports Core
Imports Extend
Imports Microsoft.Win32

''' <summary>
''' Fills in the hooks of LibFinCollect for this source; the base class decides when each override
''' runs.
''' </summary>
Public Class GrandA3SQL
    Inherits Std.LibFinCollect

    ''' <summary>
    ''' OnLoadAcct sets this to "NGSoft" when the configured type is Oracle and to an empty string
    ''' otherwise; it is not read elsewhere in this class.
    ''' </summary>
    Private m_DBName As String

    ''' <summary>
    ''' Fixes the default database type and registers table checkers in three groups: general
    ''' ledger, inventory and fixed assets. Each checker pairs a numeric code with a table name. One
    ''' table may appear under several codes: fg_acco is registered under 104, 105 and 110, and
    ''' itemdata under 203, 206 and 207.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' SQL Server is the starting type. AutoGet can replace it later from a search result's
        ' parameter.
        MyBase.CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSS '= 1  'SQL Server

        ' Every general-ledger table read by TransferAccount and TransferBalance is registered
        ' here: fg_acco and the gl_quan, cu_total, cu_quan, ve_total, ve_quan, gl_indi, gl_dept,
        ' gl_dequan and gl_proj tables joined to it.
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "fg_acco")) '科目表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fg_acco")) '科目余额表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_quan")) '数量账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_total")) '客户统计账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_quan")) '供应商数量账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_quan")) '供应商数量账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_total")) '供应商数量账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_indi")) '个人单位账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dept")) '部门单位账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dequan")) '部门数量账表
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_proj")) '项目单位账表

        ' Code 110 pairs fg_acco with gl_quan again, the same two tables that TransferBalanceFull
        ' joins.
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fg_acco")) '手工账
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_quan")) '手工账


        ' These tables feed GetPeriods/TransferPeriod (accper) and the five auxiliary sources that
        ' TransferProject and TransferProjectType union together (customfile, supplyfile,
        ' employee, dept, fg_item). Each source is listed under both 108 and 109.
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "accper")) '会计期间
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "customfile"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "supplyfile"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "employee"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dept"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "fg_item"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "customfile"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "supplyfile"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "employee"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "dept"))
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "fg_item"))

        ' gl_trtype is the table TransferVoucher's subquery reads to fill VchGroup.
        MyBase.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_trtype"))

        ' Inventory checkers. ec_invtory, itemdata and warehouse under 206 are the three tables
        ' TransferICBal joins.
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ICBal")) '库存变更
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "ICVch")) '出入库凭证
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "prdclass")) '物品类别
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "itemtype")) '物品类型
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "itemdata")) '物品档案
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "msunit")) '计量单位
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "warehouse")) '仓库
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "transtype")) '交易单位
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ec_invtory")) '物品实时库存账
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "itemdata")) '物品实时库存账
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "warehouse")) '物品实时库存账

        ' Code 207 lists the four tables TransferICList joins: billhead, billbody, itemdata and
        ' enterprise.
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "billhead")) '出入库详细
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "billbody"))
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "itemdata"))
        MyBase.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "enterprise"))

        ' Fixed-asset checkers for the tables read by TransferFA_Cate, TransferFA_Card and
        ' TransferFA_Depreciation.
        MyBase.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "fa_class")) '固定资产类别
        MyBase.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "fa_card")) '固定资产卡片
        MyBase.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "fa_change")) '固定资产折旧变更


    End Sub

    ''' <summary>
    ''' 数据库的类型
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        ' This stays False on every path, so the function never reports success, even after it
        ' updates the database type.
        Dim Result As Boolean = False
        ' An empty parameter leaves DataBaseType untouched. The early exit returns the default
        ' False.
        If MyBase.CurrentSearchResult.Parameter = "" Then
            Exit Function
        End If
        ' The parameter has the "server|type" shape that InstallResults builds. Splitting "HOST|1"
        ' gives "HOST" at index 0 and "1" at index 1, and index 1 is the part assigned to
        ' DataBaseType. A parameter without a "|" would have no index 1.
        Dim oSettings As Object = Split(MyBase.CurrentSearchResult.Parameter, "|")
        MyBase.CurrentMainConfig.DataBaseType = oSettings(1)

        ' The assignment above is the only effect of this call; the return value is False either
        ' way.
        Result = False
        Return Result
    End Function

    '安装搜索结果
    ''' <summary>
    ''' 搜索A3客户端安装
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        ' Returns at most one search hit, built from the install's connection ini. The list is
        ' empty, never Nothing, when the ini file cannot be found.
        Dim aResult As List(Of SearchParameter) = Nothing
        Dim aresult1 As List(Of SearchParameter) = New List(Of SearchParameter)

        Dim sServer As String
        Dim Database As String
        Dim Vendor As String
        Dim sZtName As String
        Dim FullName As String
        Dim fullnameInfo As String
        Dim arr As New ArrayList
        Dim sRoot As String
        Dim sFile As String
        Database = ""
        ' The client registry key is read first. The mid-server key is consulted only when the
        ' client value is empty.
        sRoot = RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\NG\A3Client", "Root")
        If sRoot = "" Then
            sRoot = RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\NG\A3MidServer", "Root")
        End If
        ' The ini sits in DBcnt under the install root. If both registry reads are empty, the path
        ' begins with the backslash alone.
        sFile = sRoot & "\DBcnt\Database.ini"
        If System.IO.File.Exists(sFile) Then
            Database = "A3-ERP国际版"
            fullnameInfo = ""
            ' The Fullname value in the [Database] section names a second section, and that
            ' section holds ServerName.
            FullName = FileOperator.ReadProFile(sFile, "Database", "Fullname")
            sZtName = ""
            ' Uppercasing and keeping three characters makes any vendor text starting with "mss"
            ' match, whatever its case: "mssql" becomes "MSS".
            Vendor = Left(UCase(FileOperator.ReadProFile(sFile, "Database", "Vendor")), 3)
            ' Only the MSS vendor adds the dialect suffix and a "server|type" parameter. Any other
            ' vendor keeps the plain label with an empty parameter, which AutoGet then ignores.
            If Vendor = "MSS" Then
                Database = Database & "@(" & SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.MSS) & ")"
                sServer = FileOperator.ReadProFile(sFile, FullName, "ServerName")
                ' Concatenating the enum with & writes its numeric value, so the parameter reads
                ' as the server name, a bar and the type number that AutoGet reads back.
                fullnameInfo = sServer & "|" & DataProvider.DbCate.MSS
            End If
            ' Database was set to a non-empty label above, so an existing ini always yields
            ' exactly one entry.
            If Database <> "" Then
                aresult1.Add(New Std.SearchParameter(Database, fullnameInfo))
            End If
        End If
        aResult = aresult1

        Return aResult
    End Function

    ''' <summary>
    ''' 将文本记录转化为科目
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        ' Builds one FinRowItem per ledger row from whichever loader AccountLoadCate selects. The
        ' rows share the AcctData column layout that both loaders produce.
        Dim aResult As List(Of Std.FinRowItem) = Nothing
        Dim dtResult As DataTable = Nothing

        ' The default mode reads ledgers from the NGSoft catalog. Any other mode scans every
        ' database on the server for an accper table.
        If MyBase.AccountLoadCate = StdEnum.LoadCate.LoadDefault Then
            dtResult = OnLoadAcct()
        Else
            dtResult = OnLoadAcctMore()
        End If
        ' Either loader can come back without rows, and OnLoadAcct returns Nothing on an empty
        ' catalog. Such a result ends here as Nothing rather than an empty list.
        If Core.Common.CheckEmpty(dtResult) Then Return Nothing

        Dim aResultNew As New List(Of Std.FinRowItem)
        Dim rowItem As Std.FinRowItem

        Dim i As Integer
        For i = 0 To dtResult.Rows.Count - 1
            rowItem = New Std.FinRowItem
            ' ZtBh, ZtName and DispName carry the ledger code, the label and the display name.
            ' Their exact contents differ between the two loaders.
            rowItem.Code = dtResult.Rows(i)("ZtBh")
            rowItem.Name = dtResult.Rows(i)("ZtName")
            rowItem.CompanyName = dtResult.Rows(i)("DispName")
            ' The dialect is stored on the item so that GetYears, N2Z and the Transfer methods can
            ' pick database-specific SQL through ExpPara("DBType").
            rowItem.ExpPara.Add("DBType", dtResult.Rows(i)("DBType"))
            ' Each ledger gets its own provider bound to its Database column. Server, user and
            ' password come from the loader row, and both loaders copy them from the shared
            ' connect parameters.
            rowItem.ItemConn = ConnectService.Instance.CreateProvider(dtResult.Rows(i)("DBType"), dtResult.Rows(i)("Database"), dtResult.Rows(i)("ServerName"), dtResult.Rows(i)("UID"), dtResult.Rows(i)("PWD"))
            aResultNew.Add(rowItem)

        Next

        aResult = aResultNew

        Return aResult
    End Function


    ''' <summary>
    ''' 加载账套,修改成加载以SQL为内容的记录
    ''' </summary>
    ''' <param name="sFile">文件名</param>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' Builds a one-row AcctData table for a single database file. The ledger code and display
        ' name are cut from the file name.
        Dim dtResultAList As New DataTable
        Dim Result As DataTable = Nothing

        Dim dtresult As DataTable

        Dim RowItem As DataRow

        ' Same eight-column AcctData schema as the other loaders, with DBType typed as DbType, so
        ' GetAccounts can read any of them.
        dtresult = New DataTable
        dtresult.TableName = "AcctData"
        dtresult.Columns.Add("ZtBh")
        dtresult.Columns.Add("ZtName")
        dtresult.Columns.Add("Database")
        dtresult.Columns.Add("ServerName")
        dtresult.Columns.Add("DBType")
        dtresult.Columns("DBType").DataType = GetType(DbType)
        dtresult.Columns.Add("UID")
        dtresult.Columns.Add("PWD")
        dtresult.Columns.Add("DispName")

        ' An empty argument falls back to the DataBase entry of the connect parameters.
        If sFile = "" Then sFile = MyBase.CurrentMainConfig.ConnectParamter.DataBase

        ' The match ignores case. This branch runs OnLoadAcct, which reopens MainConn on the
        ' catalog, but Result is never assigned here, so the function returns Nothing.
        If UCase(sFile) = "NGSOFT" Then
            OnLoadAcct()
        Else
            ' A path that does not exist leaves the table with its columns but no rows.
            If System.IO.File.Exists(sFile) = True Then
                RowItem = dtresult.NewRow
                ' For a file named "ACCT0701" the code is Mid(…,5,2) = "07" and the display name
                ' below is Right(…,4) = "0701". Names shorter than five characters give an empty
                ' code.
                RowItem("ZtBh") = Mid(FileOperator.GetFileNameWOExt(sFile), 5, 2)
                RowItem("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                ' For file-based sources the path serves as both server and database.
                RowItem("ServerName") = sFile
                RowItem("Database") = sFile
                RowItem("DBType") = MyBase.CurrentMainConfig.DataBaseType
                RowItem("UID") = MyBase.CurrentMainConfig.ConnectParamter.User
                RowItem("PWD") = MyBase.CurrentMainConfig.ConnectParamter.Password
                RowItem("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
                dtresult.Rows.Add(RowItem)
            End If

            Result = dtresult
        End If

        Return Result
    End Function

    ''' <summary>
    ''' 获取多个帐套
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable

        ' Lists every user database on the server that contains a user table named ACCPER, using
        ' one AcctData row per database. It always returns a table, which may be empty.
        Dim aResult As New ArrayList

        Dim Result As New DataTable, Result1 As DataTable
        Dim dtResult As New DataTable, dtResult1 As New DataTable
        Dim sConn As String

        ' Same AcctData schema as the other loaders.
        Result.TableName = "AcctData"
        Result.Columns.Add("ZtBh")
        Result.Columns.Add("ZtName")
        Result.Columns.Add("Database")
        Result.Columns.Add("ServerName")
        Result.Columns.Add("DBType")
        Result.Columns("DBType").DataType = GetType(DbType)
        Result.Columns.Add("UID")
        Result.Columns.Add("PWD")
        Result.Columns.Add("DispName")

        sConn = ""
        ' Result1 refers to the same DataTable object as Result, so returning Result1 returns
        ' whatever rows have been added to Result.
        Result1 = Result
        '先查詢出所有的數據庫
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.MSS, "master", MyBase.CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        ' System and sample databases are left out by uppercase name, and the list is sorted by
        ' name.
        Dim strsql1 As String = " Select name "
        strsql1 = strsql1 & " from sysdatabases "
        strsql1 = strsql1 & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        strsql1 = strsql1 & " Order by name "

        Me.CurrentMainConfig.MainConn.CommandText = strsql1


        dtResult = Me.CurrentMainConfig.MainConn.GetDataTable

        '循環每個數據庫，判斷是否有帳務表，有則加入到list
        sConn = ""
        Dim i, j As Integer
        ' Builds one probe per database, joined by UNION ALL. Each probe returns the database name
        ' once for every user table named ACCPER in that database's sysobjects.
        For i = 0 To dtResult.Rows.Count - 1
            If sConn <> "" Then sConn = sConn & vbCrLf & " union all "
            ' Quotes are doubled for the string literal and closing brackets are doubled for the
            ' bracketed identifier. A database named O'Brien gives 'O''Brien' here, and one named
            ' a]b gives [a]]b] in the FROM clause.
            sConn = sConn & " select '" & Replace(Common.FormatValue(dtResult.Rows(i)(0)), "'", "''") & "' n1"
            sConn = sConn & " from [" & Replace(Common.FormatValue(dtResult.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
            sConn = sConn & " where upper(name) ='ACCPER' and type ='U'"

        Next

        ' With no candidate databases there is nothing to run, and the empty table goes back. The
        ' ORDER BY sorts the whole union by name.
        If sConn <> "" Then
            sConn = sConn & " order by 1"
        Else
            Return Result1
        End If


        Me.CurrentMainConfig.MainConn.CommandText = sConn

        dtResult1 = Me.CurrentMainConfig.MainConn.GetDataTable

        ' If no database holds an accper table, the result is the empty table.
        If Core.Common.CheckEmpty(dtResult1) Then Return Result1

        Dim RowItem As DataRow

        ' The ledger code is left blank. ZtName, Database and DispName all take the database name,
        ' and every row uses the configured server and credentials.
        For j = 0 To dtResult1.Rows.Count - 1
            RowItem = Result.NewRow
            RowItem("ZtBh") = ""
            RowItem("ZtName") = dtResult1.Rows(j)(0)
            RowItem("ServerName") = MyBase.CurrentMainConfig.ConnectParamter.Server
            RowItem("Database") = dtResult1.Rows(j)(0)
            ' DBType comes from the configuration and not from the SQL Server type forced on
            ' MainConn above.
            RowItem("DBType") = MyBase.CurrentMainConfig.DataBaseType
            RowItem("UID") = MyBase.CurrentMainConfig.ConnectParamter.User
            RowItem("PWD") = MyBase.CurrentMainConfig.ConnectParamter.Password
            RowItem("DispName") = dtResult1.Rows(j)(0)
            Result.Rows.Add(RowItem)
        Next
        Result1 = Result
        Return Result1

    End Function

    ''' <summary>
    ''' 加载账套,修改成加载以SQL为内容的记录
    ''' </summary>
    Public Function OnLoadAcct() As DataTable

        ' Lists one ledger row per (ucode, uyear) pair from the NGSoft catalog. It returns Nothing
        ' when the catalog has no rows.
        Dim Result As DataTable

        Dim RowItem As DataRow
        Dim Result1 As DataTable = Nothing
        Dim dtAcctResult As DataTable = New DataTable
        Dim sZtbh As String
        Dim sDispName As String
        Dim sDBName As String
        Dim dYear As Long

        ' MainConn is reopened on the NGSoft catalog with the configured type, replacing any
        ' earlier connection.
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

        m_DBName = IIf(Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle, "NGSoft", "")

        ' Joins ngusers to ngyeardb on ucode and sorts by code, then year. The correlated myear
        ' column gives each row the latest year of its ucode, which the Database choice below
        ' relies on.
        Dim SqlString As String = "SELECT u.ucode"
        SqlString = SqlString & ",u.uname"
        SqlString = SqlString & ",y.uyear"
        SqlString = SqlString & ",u.dbname"
        SqlString = SqlString & ",(select max(uyear) from " & fn_TBName("ngyeardb", "") & " where ucode = u.ucode) myear"
        ' fn_TBName adds only the alias, giving "ngusers u" and "ngyeardb y".
        SqlString = SqlString & " FROM " & fn_TBName("ngusers", "u")
        SqlString = SqlString & "," & fn_TBName("ngyeardb", "y")
        SqlString = SqlString & " WHERE u.ucode = y.ucode "
        SqlString = SqlString & " ORDER BY u.ucode,y.uyear"

        Me.CurrentMainConfig.MainConn.CommandText = SqlString


        dtAcctResult = Me.CurrentMainConfig.MainConn.GetDataTable


        ' The schema is built before the emptiness check, but an empty catalog returns Nothing
        ' rather than this empty table.
        Result = New DataTable
        Result.TableName = "AcctData"
        Result.Columns.Add("ZtBh")
        Result.Columns.Add("ZtName")
        Result.Columns.Add("Database")
        Result.Columns.Add("ServerName")
        Result.Columns.Add("DBType")
        Result.Columns("DBType").DataType = GetType(DbType)
        Result.Columns.Add("UID")
        Result.Columns.Add("PWD")
        Result.Columns.Add("DispName")

        If Common.CheckEmpty(dtAcctResult) Then Return Nothing

        Dim i As Integer

        For i = 0 To dtAcctResult.Rows.Count - 1

            '判断是不是空行,不是空行则加入数据

            If Common.FormatValue(dtAcctResult.Rows(i)(0)) <> "" Then

                ' Positions follow the SELECT order: 0 ucode, 1 uname, 2 uyear, 3 dbname, 4 myear.
                sZtbh = Common.FormatValue(dtAcctResult.Rows(i)(0))
                dYear = Common.FormatValue(dtAcctResult.Rows(i)(2))
                sDispName = Common.FormatValue(dtAcctResult.Rows(i)(1))
                sDBName = Common.FormatValue(dtAcctResult.Rows(i)(3))

                RowItem = Result.NewRow
                RowItem("ZtBh") = sZtbh
                ' With ucode "001", uyear 5 and uname "Main", ZtName becomes "001|5 Main".
                RowItem("ZtName") = sZtbh & "|" & dYear & " " & sDispName
                RowItem("ServerName") = MyBase.CurrentMainConfig.ConnectParamter.Server
                ' The latest year uses the plain dbname, and earlier years get the year appended.
                ' With dbname "LEDGER" and myear 6, year 6 maps to "LEDGER" and year 5 maps to
                ' "LEDGER5".
                RowItem("Database") = IIf(dYear = Common.FormatValue(dtAcctResult.Rows(i)(4), Enums.iDataFormat.Int32), sDBName, sDBName & dYear)
                RowItem("DBType") = MyBase.CurrentMainConfig.DataBaseType
                RowItem("UID") = MyBase.CurrentMainConfig.ConnectParamter.User
                RowItem("PWD") = MyBase.CurrentMainConfig.ConnectParamter.Password
                RowItem("DispName") = sDispName
                Result.Rows.Add(RowItem)

            End If
        Next

        Result1 = Result
        Return Result1

    End Function

    ''' <summary>
    ''' 获取没有判断大小写的表名
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        ' Returns the name unchanged, followed by a space and the alias when one is given.
        ' "gl_dept" with "b" gives "gl_dept b". No case is changed.
        Dim sResult As String = sTableName
        If sAliasName <> "" Then sResult = sResult & " " & sAliasName

        Return sResult

    End Function

    ''' <summary>
    ''' No company name is read from this source; the override always returns an empty string.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String

        Return ""

    End Function

    ''' <summary>
    ''' Takes the first and last distinct year in gl_trn01 and returns every year between them,
    ''' including years that have no entries.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim aResult As List(Of Integer) = Nothing
        Dim Result As New List(Of Integer)

        Dim EndYear As Integer, BegYear As Integer
        Dim i As Integer
        Dim SqlString As String
        ' Style 102 of CONVERT writes dates as yyyy.mm.dd, so the first four characters are the
        ' year. GetSQLSubString supplies the substring syntax for the stored dialect.
        SqlString = "select distinct " & Core.SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "convert(varchar(10),tr_date,102)", 1, 4)
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("gl_trn01")
        SqlString = SqlString & vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = SqlString
        Dim RsTemp As DataTable = CurrentRowItem.ItemConn.GetDataTable

        If Common.CheckEmpty(RsTemp) Then Return Nothing

        ' Because of ORDER BY 1, row 0 holds the smallest year and the last row holds the largest.
        ' Rows Y and Y+2 give Y, Y+1 and Y+2 even if Y+1 is missing.
        BegYear = RsTemp.Rows(0)(0)
        EndYear = RsTemp.Rows(RsTemp.Rows.Count - 1)(0)
        For i = BegYear To EndYear
            Result.Add(i)
        Next
        aResult = Result

        Return aResult
    End Function

    ''' <summary>
    ''' Lists the accper numbers of BegYear that are not below the starting period held in gl_def
    ''' option "1", in ascending order.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim aResult As List(Of Integer) = Nothing

        Dim SqlString As String
        Dim Result As New List(Of Integer)
        Dim RsTemp As DataTable = Nothing

        SqlString = "select accper "
        SqlString = SqlString & " from " & fn_TBName("accper")

        SqlString = SqlString & " where uyear= " & CurrentRowItem.BegYear

        ' The option title is converted to Int32 with a default of 0. A title of "3" keeps only
        ' periods 3 and later, and the default 0 keeps every period.
        SqlString = SqlString & " and accper >=" & Common.FormatValue(A3_Option("1"), Enums.iDataFormat.Int32, 0)
        SqlString = SqlString & " order by accper"

        CurrentRowItem.ItemConn.CommandText = SqlString


        RsTemp = CurrentRowItem.ItemConn.GetDataTable

        Dim i As Integer

        ' No matching periods gives Nothing instead of an empty list.
        If Common.CheckEmpty(RsTemp) Then Return Nothing

        For i = 0 To RsTemp.Rows.Count - 1
            Result.Add(RsTemp.Rows(i)(0))
        Next

        aResult = Result

        Return aResult

    End Function

    ''' <summary>
    ''' Reads the title column of the gl_def row whose id equals sID on the current ledger's
    ''' connection. sID goes into the SQL without quotes, so it must be numeric text. Only the first
    ''' cell of the result is returned.
    ''' </summary>
    Private Function A3_Option(ByVal sID As String) As String
        Dim sSQLstring As String
        Dim dtResult As DataTable

        sSQLstring = "select title from gl_def where id = " & sID

        CurrentRowItem.ItemConn.CommandText = sSQLstring
        dtResult = CurrentRowItem.ItemConn.GetDataTable

        Return dtResult.Rows(0)(0)

    End Function

    ''' <summary>
    ''' Hands the base class's GetDefineData to TranData unchanged.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(MyBase.GetDefineData)
    End Function

    ''' <summary>
    ''' Transfers the period calendar (number, start, end) of CurrentRowItem.Year. The year is
    ''' compared as a quoted literal.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bResult As Boolean = False
        Dim SqlString As String
        SqlString = "SELECT accper" & AppendColName("IntPeriod")
        SqlString = SqlString & vbCrLf & ",begindt" & AppendColName("StartPeriod")
        SqlString = SqlString & vbCrLf & ",enddt " & AppendColName("EndPeriod")
        SqlString = SqlString & vbCrLf & " FROM " & fn_TBName("accper")
        SqlString = SqlString & vbCrLf & " Where uyear = '" & CurrentRowItem.Year & "'"
        SqlString = SqlString & vbCrLf & " ORDER BY accper"

        bResult = CurrentTransfer.TranData(SqlString)

        Return bResult
    End Function

    ''' <summary>
    ''' Unions the five auxiliary sources into one flat project list, tagged C, S, E, D and P. Every
    ''' entry is level 1, a leaf and has no parent.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean

        Dim SqlString As String = ""
        SqlString = ""
        ' Only this first SELECT carries aliases. A UNION takes its column names from its first
        ' branch, so the later branches just keep the same order.
        SqlString = SqlString & vbCrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")
        SqlString = SqlString & vbCrLf & ",compno" & AppendColName("ProjCode")
        SqlString = SqlString & vbCrLf & ",compname" & AppendColName("ProjName")
        SqlString = SqlString & vbCrLf & ",''" & AppendColName("ProjParentCode")
        SqlString = SqlString & vbCrLf & ",1" & AppendColName("ProjLevel")
        SqlString = SqlString & vbCrLf & ",1" & AppendColName("ProjIsDetail")
        SqlString = SqlString & vbCrLf & " FROM " & fn_TBName("customfile")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT 'S'"
        SqlString = SqlString & vbCrLf & ",compno"
        SqlString = SqlString & vbCrLf & ",compname"
        SqlString = SqlString & vbCrLf & ",''"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & " FROM " & fn_TBName("supplyfile")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT 'E'"
        SqlString = SqlString & vbCrLf & ",empno"
        SqlString = SqlString & vbCrLf & ",lastname"
        SqlString = SqlString & vbCrLf & ",''"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("employee")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT 'D'"
        SqlString = SqlString & vbCrLf & ",deptno"
        SqlString = SqlString & vbCrLf & ",deptname"
        SqlString = SqlString & vbCrLf & ",''"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("dept")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT 'P'"
        SqlString = SqlString & vbCrLf & ",proj_code"
        SqlString = SqlString & vbCrLf & ",proj_name"
        SqlString = SqlString & vbCrLf & ",''"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & ",1"
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("fg_item")

        ' Sorts by type tag and then code, so all customers come before suppliers and so on in tag
        ' order.
        SqlString = SqlString & vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(SqlString)


    End Function

    ''' <summary>
    ''' Produces one row per source table that holds at least one row. DISTINCT on a constant
    ''' collapses each table to a single row, so an empty table yields no type at all.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim SqlString As String = ""

        SqlString = ""
        SqlString = SqlString & vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        SqlString = SqlString & vbCrLf & " ,'客户核算'" & AppendColName("ProjTypeName")
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("customfile")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT distinct 'S','供应商核算'"
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("supplyfile")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT distinct 'E','人员核算'"
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("employee")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT distinct 'D','部门核算'"
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("dept")

        SqlString = SqlString & vbCrLf & " union all"
        SqlString = SqlString & vbCrLf & " SELECT distinct 'P','项目核算'"
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("fg_item")
        SqlString = SqlString & vbCrLf & " order by 1"


        Return CurrentTransfer.TranData(SqlString)
    End Function

    ''' <summary>
    ''' Maps fg_acco to the chart of accounts. The category is the first character of the code, and
    ''' the direction is 1 when ac_bala = '1' and -1 otherwise.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim SqlString As String = ""

        SqlString = "SELECT ac_code" & AppendColName("AcctCode")
        SqlString = SqlString & vbCrLf & ",ac_name" & AppendColName("AcctName")
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "ac_code", 1, 1) & AppendColName("AcctCate")
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_bala='1'", "1", "-1") & AppendColName("AcctDC")
        ' AcctProjCount adds five 0/1 flags. ac_char holds one value per row, so at most one of
        ' the C, S and E flags is set. Example: ac_char '3' with ac_dept '1' gives 1+0+0+1+0 = 2.
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "1", "0")
        SqlString = SqlString & vbCrLf & "+" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "1", "0")
        SqlString = SqlString & vbCrLf & "+" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "1", "0")
        SqlString = SqlString & vbCrLf & "+" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "1", "0")
        SqlString = SqlString & vbCrLf & "+" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "1", "0") & AppendColName("AcctProjCount")

        ' Each slot holds its type tag when the flag is set and NULL otherwise, so the slot order
        ' stays C, S, E, D, P.
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "'C'", "NULL") & AppendColName("AcctProjTypeCode1")
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "'S'", "NULL") & AppendColName("AcctProjTypeCode2")
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "'E'", "NULL") & AppendColName("AcctProjTypeCode3")
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "'D'", "NULL") & AppendColName("AcctProjTypeCode4")
        SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "'P'", "NULL") & AppendColName("AcctProjTypeCode5")

        SqlString = SqlString & vbCrLf & " From " & fn_TBName("fg_acco")
        SqlString = SqlString & vbCrLf & " Order by ac_code"


        Return CurrentTransfer.TranData(SqlString)
    End Function

    ''' <summary>
    ''' Builds opening balances at BegPeriod in six UNION ALL blocks: one per account, then one per
    ''' customer, vendor, individual, department and department-plus-project. Auxiliary codes always
    ''' sit in the same five columns after the account code.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim sSQL As String = ""

        ' In the account block the five auxiliary columns are NULL. Only this block names them, so
        ' its aliases apply to the whole union.
        sSQL = "SELECT p.ac_code " & AppendColName("AcctCode")
        For i As Integer = 1 To 5
            sSQL = sSQL & vbCrLf & ",NULL"
            Select Case i
                Case 1
                    sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 2
                    sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 3
                    sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 4
                    sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode4")
                Case 5
                    sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode5")
            End Select
        Next
        Dim sSubString As String = ""
        ' Adds the net of each period before BegPeriod. BegPeriod 4 adds de_ap01-cr_ap01 through
        ' de_ap03-cr_ap03, and BegPeriod 1 adds nothing.
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next

        ' Per child b: (bf_bala + de_sum - cr_sum + earlier periods) times the child's sign,
        ' summed and then multiplied by the parent's sign. A debit-side parent with children at
        ' 100 (ac_bala '1') and 30 (another ac_bala) gets (100 - 30) × 1 = 70.
        sSQL = sSQL & vbCrLf & ",sum(" & N2Z("b.bf_bala")
        sSQL = sSQL & vbCrLf & " + (" & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & " * " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "b.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & ")"
        sSQL = sSQL & vbCrLf & " * " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.ac_bala='1'", "1", "-1") & AppendColName("BegBal")

        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next

        ' The quantity uses the gl_quan columns with the same prefix roll-up, and the child sign
        ' still comes from b.ac_bala.
        sSQL = sSQL & vbCrLf & ",sum(" & N2Z("s.bf_bala")
        sSQL = sSQL & vbCrLf & "+ (" & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & "* " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "b.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & ")"
        sSQL = sSQL & vbCrLf & " * " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.ac_bala='1'", "1", "-1") & AppendColName("BegQty")

        ' The left join keeps accounts that have no quantity row. N2Z then turns their missing
        ' quantity columns into 0.
        sSQL = sSQL & vbCrLf & " From (" & fn_TBName("fg_acco", "b")
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("gl_quan", "s")
        sSQL = sSQL & vbCrLf & " on b.ac_code = s.ac_code )"
        sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
        ' An account p rolls up every account b whose code starts with p's code, including p
        ' itself. Parent "1001" matches "1001" and "100101" but not "1002".
        sSQL = sSQL & vbCrLf & " on b.ac_code Like p.ac_code + '%' "
        sSQL = sSQL & vbCrLf & " Group by p.ac_code,p.ac_bala "


        ' Customer block: accounts with ac_char '3', with compno in the first auxiliary column. It
        ' uses cu_total's baln_init/den/crn columns, and the sign is applied once, inside the sum.
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSQL = sSQL & vbCrLf & " SELECT f.ac_code "
        sSQL = sSQL & vbCrLf & ",b.compno,'','','',''"
        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("s.bf_init") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        ' Customer amounts left-join customer quantities on both compno and ac_code, so one
        ' customer under two accounts gives two rows.
        sSQL = sSQL & vbCrLf & "From (" & fn_TBName("cu_total", "b")
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("cu_quan", "s")
        sSQL = sSQL & vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code )"
        sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSQL = sSQL & vbCrLf & " on f.ac_char='3' and f.ac_code=b.ac_code"
        sSQL = sSQL & vbCrLf & " group by f.ac_code,b.compno"

        ' Vendor block: the same shape as the customer block but with ac_char '4',
        ' ve_total/ve_quan, and compno in the second auxiliary column.
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSQL = sSQL & vbCrLf & " SELECT f.ac_code "
        sSQL = sSQL & vbCrLf & ",'',b.compno,'','',''"
        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("s.bf_init") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        sSQL = sSQL & vbCrLf & " From (" & fn_TBName("ve_total", "b")
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("ve_quan", "s")
        sSQL = sSQL & vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code)"
        sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSQL = sSQL & vbCrLf & " on f.ac_char='4' and f.ac_code=b.ac_code"
        sSQL = sSQL & vbCrLf & " group by f.ac_code,b.compno"

        ' Individual block: ac_char '4' is replaced by ac_char '5', and the code goes in the third
        ' column. gl_indi has no quantity table here, so quantity is the constant 0.
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSQL = sSQL & vbCrLf & " SELECT f.ac_code "
        sSQL = sSQL & vbCrLf & ",'','',b.indivi,'',''"
        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"
        sSQL = sSQL & vbCrLf & ",0"
        ' The comma join with the WHERE clause acts as an inner join, so gl_indi rows whose
        ' account is not flagged '5' drop out.
        sSQL = sSQL & vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sSQL = sSQL & vbCrLf & " ," & fn_TBName("gl_indi", "b")
        sSQL = sSQL & vbCrLf & " where f.ac_char='5'"
        sSQL = sSQL & vbCrLf & " and f.ac_code=b.ac_code"
        sSQL = sSQL & vbCrLf & " group by f.ac_code,b.indivi"

        ' Department block: accounts flagged ac_dept '1', with deptno in the fourth column, joined
        ' to gl_dequan for quantities.
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSQL = sSQL & vbCrLf & " SELECT f.ac_code "
        sSQL = sSQL & vbCrLf & ",'','','',b.deptno,''"
        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("s.bf_bala") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        sSQL = sSQL & vbCrLf & " From (" & fn_TBName("gl_dept", "b")
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("gl_dequan", "s")
        sSQL = sSQL & vbCrLf & " on b.deptno = s.deptno and b.ac_code = s.ac_code )"
        sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSQL = sSQL & vbCrLf & " on f.ac_dept='1' and f.ac_code=b.ac_code"
        sSQL = sSQL & vbCrLf & " group by f.ac_code,b.deptno"

        ' Project block: deptno and proj_code fill the fourth and fifth columns. Quantities come
        ' from gl_proj's own qu columns, not from a separate table.
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSQL = sSQL & vbCrLf & " SELECT f.ac_code "
        sSQL = sSQL & vbCrLf & ",'','','',b.deptno,b.proj_code"
        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        sSubString = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sSubString = sSubString & " + " & N2Z("b.de_quap" & Format(i, "00")) & " - " & N2Z("b.cr_quap" & Format(i, "00"))
        Next

        sSQL = sSQL & vbCrLf & ",sum(" & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL & vbCrLf & " * (" & N2Z("b.bf_qubala") & " + " & N2Z("b.de_qusum") & " - " & N2Z("b.cr_qusum") & sSubString
        sSQL = sSQL & ")"
        sSQL = sSQL & vbCrLf & ")"

        sSQL = sSQL & vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sSQL = sSQL & vbCrLf & " ," & fn_TBName("gl_proj", "b")
        sSQL = sSQL & vbCrLf & " where f.ac_proj='1'"
        sSQL = sSQL & vbCrLf & " and f.ac_code=b.ac_code"
        sSQL = sSQL & vbCrLf & " group by f.ac_code,b.deptno,b.proj_code"
        ' The loop below appends ",2" through ",6", so the finished clause is ORDER BY
        ' 1,2,3,4,5,6: account, then each auxiliary code.
        sSQL = sSQL & vbCrLf & " Order By 1"

        For i As Integer = 1 To 5
            sSQL = sSQL & vbCrLf & "," & (i + 1)
        Next

        Return CurrentTransfer.TranData(sSQL)


    End Function

    ''' <summary>
    ''' 获取空值为0的语句
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String

        ' Wraps a field in the dialect's null-replacement expression so that missing values count
        ' as sDevalutValue, "0" by default. Sums of nullable ledger columns then do not turn NULL.
        Dim sResult As String
        sResult = Core.SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)

        Return sResult

    End Function


    ''' <summary>
    ''' Sends one statement per period from BegPeriod to EndPeriod. Each statement gives the
    ''' per-account opening balance and quantity plus that period's debit and credit totals.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean

        Dim bResult As Boolean = False
        Dim SqlString As String = ""

        ' The period number is written into the SQL as a literal column, so each statement's rows
        ' are tagged with their period.
        For i As Integer = MyBase.CurrentRowItem.BegPeriod To MyBase.CurrentRowItem.EndPeriod
            SqlString = "SELECT p.ac_code " & AppendColName("Code")
            SqlString = SqlString & vbCrLf & "," & i & AppendColName("IntPeriod")

            Dim QSTring As String = ""
            Dim DebitBal As String = ""
            Dim CreditBal As String = ""

            ' Period i's opening adds movements from period 1 to i-1. With i = 5, periods 01 to
            ' 04 are added; for i = 1 nothing is added.
            For k As Integer = 1 To i - 1
                QSTring = QSTring & " + " & N2Z("b.de_ap" & Format(k, "00")) & " - " & N2Z("b.cr_ap" & Format(k, "00"))
            Next
            ' Only period i's own movement columns feed the DebitBal and CreditBal totals below.
            ' Period 5 reads de_ap05 and cr_ap05.
            DebitBal = N2Z("b.de_ap" & Format(i, "00"))
            CreditBal = N2Z("b.cr_ap" & Format(i, "00"))

            SqlString = SqlString & vbCrLf & ",sum(" & N2Z("b.bf_bala")
            SqlString = SqlString & vbCrLf & " + (" & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & QSTring
            SqlString = SqlString & ")"
            SqlString = SqlString & vbCrLf & " * " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "b.ac_bala='1'", "1", "-1")
            SqlString = SqlString & vbCrLf & ")"
            SqlString = SqlString & vbCrLf & " * " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.ac_bala='1'", "1", "-1") & AppendColName("BegBal")

            QSTring = ""
            Dim DebitQty As String = ""
            Dim CreditQty As String = ""
            For k As Integer = 1 To i - 1
                QSTring = QSTring & " + " & N2Z("s.acp_ap" & Format(k, "00")) & " - " & N2Z("s.pay_ap" & Format(k, "00"))
            Next
            DebitQty = N2Z("s.acp_ap" & Format(i, "00"))
            CreditQty = N2Z("s.pay_ap" & Format(i, "00"))

            SqlString = SqlString & vbCrLf & ",sum(" & N2Z("s.bf_bala")
            SqlString = SqlString & vbCrLf & "+ (" & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & QSTring
            SqlString = SqlString & ")"
            SqlString = SqlString & vbCrLf & "* " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "b.ac_bala='1'", "1", "-1")
            SqlString = SqlString & vbCrLf & ")"
            SqlString = SqlString & vbCrLf & " * " & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.ac_bala='1'", "1", "-1") & AppendColName("BegQty")

            ' The period totals are summed over the same prefix roll-up but without the direction
            ' signs used for the opening columns.
            SqlString = SqlString & vbCrLf & ",sum(" & DebitBal & ")" & AppendColName("DebitBal")
            SqlString = SqlString & vbCrLf & ",sum(" & CreditBal & ")" & AppendColName("CreditBal")
            SqlString = SqlString & vbCrLf & ",sum(" & DebitQty & ")" & AppendColName("DebitQty")
            SqlString = SqlString & vbCrLf & ",sum(" & CreditQty & ")" & AppendColName("CreditQty")


            SqlString = SqlString & vbCrLf & " From (" & fn_TBName("fg_acco", "b")
            SqlString = SqlString & vbCrLf & " left join " & fn_TBName("gl_quan", "s")
            SqlString = SqlString & vbCrLf & " on b.ac_code = s.ac_code )"
            SqlString = SqlString & vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
            SqlString = SqlString & vbCrLf & " on b.ac_code Like p.ac_code + '%' "
            SqlString = SqlString & vbCrLf & " Group by p.ac_code,p.ac_bala "
            SqlString = SqlString & vbCrLf & " Order by 1 "
            ' The loop stops at the first failed transfer and returns False. Periods sent before
            ' the failure are not undone here.
            If Not CurrentTransfer.TranData(SqlString) Then Return bResult
        Next i
        bResult = True

        Return bResult
    End Function

    ''' <summary>
    ''' 转换单个凭证信息
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        ' Builds one UNION ALL statement with one branch per period table, gl_trn01, gl_trn02 and
        ' so on (period 3 reads gl_trn03), and sends it in a single TranData call.
        Dim SqlString As String = ""

        For i As Integer = MyBase.CurrentRowItem.BegPeriod To MyBase.CurrentRowItem.EndPeriod

            ' The separator goes in front of every branch except the first, so a range of one
            ' period has no UNION.
            If i > MyBase.CurrentRowItem.BegPeriod Then SqlString = SqlString & vbCrLf & vbCrLf & " UNION ALL " & vbCrLf

            SqlString = SqlString & vbCrLf & " Select null" & AppendColName("Flag")
            SqlString = SqlString & vbCrLf & ",a.tr_date" & AppendColName("MakeDate")
            SqlString = SqlString & vbCrLf & "," & i & AppendColName("IntPeriod")
            ' VchGroup is looked up with a correlated subquery on the voucher's type code. A code
            ' with no match in gl_trtype gives NULL.
            SqlString = SqlString & vbCrLf & ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) " & AppendColName("VchGroup")
            SqlString = SqlString & vbCrLf & ",a.tr_num" & AppendColName("GroupNum")
            SqlString = SqlString & vbCrLf & ",a.tr_bills" & AppendColName("AttachmentCount")
            SqlString = SqlString & vbCrLf & ",a.ac_code" & AppendColName("AcctCode")


            ' The layout check queries the database again for every period in the loop.
            If A3_IsOldVer() Then
                ' In the old layout the auxiliary codes, note and amounts come straight from the
                ' voucher row.
                SqlString = SqlString & vbCrLf & ",a.tr_custom" & AppendColName("ProjCode1")
                SqlString = SqlString & vbCrLf & ",a.tr_vendor" & AppendColName("ProjCode2")
                SqlString = SqlString & vbCrLf & ",a.tr_indivi" & AppendColName("ProjCode3")
                SqlString = SqlString & vbCrLf & ",a.tr_dept" & AppendColName("ProjCode4")
                SqlString = SqlString & vbCrLf & ",a.tr_proj" & AppendColName("ProjCode5")

                SqlString = SqlString & vbCrLf & ",a.tr_note" & AppendColName("Summary")
                SqlString = SqlString & vbCrLf & ",a.tr_de" & AppendColName("DebitBal")
                SqlString = SqlString & vbCrLf & ",a.tr_cr" & AppendColName("CreditBal")

                ' A line with no debit amount gets 0 debit quantity and its quantity on the credit
                ' side. The same rule, reversed, applies to the credit column.
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de is null", "0", "a.quantity") & AppendColName("DebitQty")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr is null", "0", "a.quantity") & AppendColName("CreditQty")

                SqlString = SqlString & vbCrLf & ",a.producer" & AppendColName("MakeUser")
                ' Columns 19 and 20 are the line id and a constant 0, so the final ORDER BY can
                ' sort by them in both layouts.
                SqlString = SqlString & vbCrLf & ",a.id,0 "
                SqlString = SqlString & vbCrLf & " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
            Else
                ' In the new layout each field comes from the matched gl_projtr row when there is
                ' one (p.trn_id not null), and from the voucher row otherwise.
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_custom", "p.tr_custom")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_dept", "p.tr_dept")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_proj", "p.tr_proj")

                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_note", "p.tr_note")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_de", "p.tr_de")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_cr", "p.tr_cr")

                ' The amount test still uses the voucher's own tr_de/tr_cr, and only the quantity
                ' source switches to the gl_projtr row.
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de is null", "0", Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.quantity", "p.quantity")) & AppendColName("DebitQty")
                SqlString = SqlString & vbCrLf & "," & Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr is null", "0", Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.quantity", "p.quantity")) & AppendColName("CreditQty")

                SqlString = SqlString & vbCrLf & ",a.producer"
                SqlString = SqlString & vbCrLf & ",a.id,p.id "
                SqlString = SqlString & vbCrLf & " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
                ' The left join matches on line id and date and keeps only split rows with a
                ' non-zero amount. A voucher line can therefore become several rows, one per
                ' split, or stay a single row when no split qualifies.
                SqlString = SqlString & vbCrLf & " left join " & fn_TBName("gl_projtr", "p")
                SqlString = SqlString & vbCrLf & " on a.id=p.trn_id and a.tr_date=p.tr_date"
                SqlString = SqlString & vbCrLf & " and (p.tr_cr<>0 or p.tr_de<>0)"
            End If
        Next


        ' Counting the select list, 2 is the date, 4 the voucher group, 5 the voucher number, and
        ' 19 and 20 the voucher and split ids. Lines therefore sort by date, group, number, line
        ' and split.
        SqlString = SqlString & vbCrLf & " Order by 2,4,5"
        SqlString = SqlString & vbCrLf & "," & 19
        SqlString = SqlString & vbCrLf & "," & 20

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' Counts gl_projtr rows whose tr_id is 0. It reports the old layout only when that query
    ''' returns no row or a blank value; any returned count, including 0, gives False.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean

        Dim RsTemp As DataTable = Nothing
        Dim SQLString As String
        SQLString = "select count(*) " & " from " & fn_TBName("gl_projtr") & " where tr_id=0"
        CurrentRowItem.ItemConn.CommandText = SQLString
        RsTemp = CurrentRowItem.ItemConn.GetDataTable

        If Core.Common.CheckEmpty(RsTemp) Then Return True
        If RsTemp.Rows(0)(0).ToString = "" Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Item categories are sent flat: every class is level 1, a leaf, and has no parent.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean

        Dim SqlString As String = ""
        SqlString = "SELECT prdclass" & AppendColName("ICCode")
        SqlString = SqlString & vbCrLf & ",prdname" & AppendColName("ICName")
        SqlString = SqlString & vbCrLf & ",''" & AppendColName("ICParent")
        SqlString = SqlString & vbCrLf & ",1" & AppendColName("ICLevel")
        SqlString = SqlString & vbCrLf & ",1" & AppendColName("ICIsDetail")
        SqlString = SqlString & vbCrLf & " From " & fn_TBName("prdclass")
        SqlString = SqlString & vbCrLf & " Order by 1"

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' Passes item types through as code and name, ordered by code.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean

        Dim SqlString As String
        SqlString = ""
        SqlString = "SELECT itemtype" & AppendColName("ICTypeCode")
        SqlString = SqlString & vbCrLf & ",typename" & AppendColName("ICTypeName")
        SqlString = SqlString & vbCrLf & " From " & fn_TBName("itemtype")
        SqlString = SqlString & vbCrLf & " Order by 1"

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' Joins each item to its unit row. Only unit rows whose msunit equals um_um are used, so an
    ''' item whose unit has no such row is left out.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean

        Dim SqlString As String = ""

        SqlString = "SELECT i.itemno" & AppendColName("ICItemCode")
        SqlString = SqlString & vbCrLf & ",i.itemname" & AppendColName("ICItemName")
        SqlString = SqlString & vbCrLf & ",i.prdclass" & AppendColName("ICCateCode")
        SqlString = SqlString & vbCrLf & ",i.itemtype" & AppendColName("ICTypeCode")
        SqlString = SqlString & vbCrLf & ",i.descript" & AppendColName("ICItemModel")
        SqlString = SqlString & vbCrLf & ",u.msname" & AppendColName("ICItemUnit")
        SqlString = SqlString & vbCrLf & ",i.planprc" & AppendColName("PlanPrice")
        SqlString = SqlString & vbCrLf & ",0" & AppendColName("SalePrice")
        SqlString = SqlString & vbCrLf & ",0" & AppendColName("BuyPrice")

        '1-原料,2-半成品,4-产成品,5-库存物品,6-易耗物品,7-固定资产
        '9、2、1(盘点时数量都不能小于0),4（盘点时数量可以小于0）,5(此项在库存大于0时不能盘点为0),6(此项在库存大于0时不能盘点为0)
        SqlString = SqlString & vbCrLf & ",case "
        ' The codes 1, 2, 4, 5, 6 and 7 map to 1 through 6 in that order. Any other value,
        ' including 3 or NULL, falls to 2.
        SqlString = SqlString & vbCrLf & " when primtdno = 1 then 1"
        SqlString = SqlString & vbCrLf & " when primtdno = 2 then 2"
        SqlString = SqlString & vbCrLf & " when primtdno = 4 then 3"
        SqlString = SqlString & vbCrLf & " when primtdno = 5 then 4"
        SqlString = SqlString & vbCrLf & " when primtdno = 6 then 5"
        SqlString = SqlString & vbCrLf & " when primtdno = 7 then 6"
        SqlString = SqlString & vbCrLf & " else 2 "
        SqlString = SqlString & vbCrLf & " end" & AppendColName("PriceFlag")
        SqlString = SqlString & vbCrLf & " FROM " & fn_TBName("itemdata", "i")
        SqlString = SqlString & vbCrLf & ", " & fn_TBName("msunit", "u")
        SqlString = SqlString & vbCrLf & " where i.msunit=u.msunit"
        SqlString = SqlString & vbCrLf & " and u.msunit=u.um_um "
        SqlString = SqlString & vbCrLf & " Order by 1 "

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' Only warehouses with whtype above 0 are sent, the same filter TransferICBal uses, so balance
    ''' rows refer to the warehouses transferred here.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean

        Dim SqlString As String = ""

        SqlString = "SELECT warehouse" & AppendColName("ICStockCode")
        SqlString = SqlString & vbCrLf & ",whname" & AppendColName("ICStockName")
        SqlString = SqlString & vbCrLf & " FROM " & fn_TBName("warehouse")
        SqlString = SqlString & vbCrLf & " where whtype > 0"
        SqlString = SqlString & vbCrLf & " Order by 1"

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' transqual 1 maps to flag 0, and every other value, including NULL, maps to 1.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean

        Dim SqlString As String = ""

        SqlString = "Select transtype" & AppendColName("ICBussCode")
        SqlString = SqlString & vbCrLf & ",transname" & AppendColName("ICBussName")
        SqlString = SqlString & vbCrLf & ",case "
        SqlString = SqlString & vbCrLf & "   when transqual = 1 then 0"
        SqlString = SqlString & vbCrLf & "   else 1"
        SqlString = SqlString & vbCrLf & " end" & AppendColName("ICBussTypeFlag")
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("transtype")
        SqlString = SqlString & vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' One UNION ALL branch per period. Each branch sums ec_invtory rows up to that period per item
    ''' across all counted warehouses, splitting them into before, during and through the period.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean

        Dim SqlString As String = ""

        For i As Integer = MyBase.CurrentRowItem.BegPeriod To MyBase.CurrentRowItem.EndPeriod

            If i > MyBase.CurrentRowItem.BegPeriod Then SqlString = SqlString & vbCrLf & vbCrLf & " union all " & vbCrLf


            SqlString = SqlString & vbCrLf & " SELECT " & i & AppendColName("ICBalPeriod")
            SqlString = SqlString & vbCrLf & ",b.itemno" & AppendColName("ICItemCode")

            ' Opening quantity and cost use only rows before period i. For period 3, an inflow of
            ' 10 in period 1 gives an opening of 10.
            SqlString = SqlString & vbCrLf & ",sum(case when b.accper < " & i & " then " & N2Z("b.inqty") & " else 0 end)"
            SqlString = SqlString & vbCrLf & "-sum(case when b.accper < " & i & " then " & N2Z("b.outqty") & " else 0 end)" & AppendColName("ICBegQty")

            SqlString = SqlString & vbCrLf & ",sum(case when b.accper < " & i & " then " & N2Z("b.incost") & " else 0 end)"
            SqlString = SqlString & vbCrLf & "-sum(case when b.accper < " & i & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICBegBal")

            ' The cumulative receive and send columns are always sent as 0.
            SqlString = SqlString & vbCrLf & ",0" & AppendColName("ICSumRecQty")
            SqlString = SqlString & vbCrLf & ",0" & AppendColName("ICSumRecBal")
            SqlString = SqlString & vbCrLf & ",0" & AppendColName("ICSumSendQty")
            SqlString = SqlString & vbCrLf & ",0" & AppendColName("ICSumSendBal")

            ' Movement columns take only rows booked in period i. An outflow of 4 in period 3
            ' shows as ICSendQty 4 for period 3.
            SqlString = SqlString & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.inqty") & "   else 0 end)" & AppendColName("ICRecQty")
            SqlString = SqlString & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.incost") & "  else 0 end)" & AppendColName("ICRecBal")
            SqlString = SqlString & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.outqty") & "  else 0 end)" & AppendColName("ICSendQty")
            SqlString = SqlString & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICSendBal")

            ' With the WHERE limit accper <= i, this unfiltered sum is the closing figure at
            ' period i. The example above closes at 10 - 4 = 6.
            SqlString = SqlString & vbCrLf & ",sum(" & N2Z("b.inqty") & " - " & N2Z("b.outqty") & ")" & AppendColName("ICEndQty")
            SqlString = SqlString & vbCrLf & ",sum(" & N2Z("b.incost") & "- " & N2Z("b.outcost") & ")" & AppendColName("ICEndBal")

            ' Difference columns count only items with primtdno 1. The difference is actual cost
            ' minus planned cost, netted between inflow and outflow.
            SqlString = SqlString & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper < " & i & " then ("
            SqlString = SqlString & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - ("
            SqlString = SqlString & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICBegDiff")

            SqlString = SqlString & vbCrLf & ",0" & AppendColName("ICSumRecDiff")
            SqlString = SqlString & vbCrLf & ",0" & AppendColName("ICSumSendDiff")

            SqlString = SqlString & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & i & " then ("
            SqlString = SqlString & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") else 0 end)" & AppendColName("ICRecDiff")
            SqlString = SqlString & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & i & " then ("
            SqlString = SqlString & N2Z("b.outcost") & "- " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICSendDiff")

            SqlString = SqlString & vbCrLf & ",sum(case when i.primtdno= 1 then ("
            SqlString = SqlString & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - ("
            SqlString = SqlString & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICEndDiff")

            SqlString = SqlString & vbCrLf & " FROM " & fn_TBName("ec_invtory", "b")
            SqlString = SqlString & vbCrLf & "," & fn_TBName("itemdata", "i")
            SqlString = SqlString & vbCrLf & "," & fn_TBName("warehouse", "w")


            ' The item and warehouse joins work as inner joins, so stock in warehouses with whtype
            ' 0 or below is left out.
            SqlString = SqlString & vbCrLf & " where b.accper <= " & i
            SqlString = SqlString & vbCrLf & " and b.itemno = i.itemno"
            SqlString = SqlString & vbCrLf & " and b.warehouse = w.warehouse"
            SqlString = SqlString & vbCrLf & " and w.whtype >0 "
            ' Grouping by item alone merges all warehouses into one row per item per period. An
            ' item with no rows through period i has no row for that period.
            SqlString = SqlString & vbCrLf & " group by b.itemno"

        Next

        ' Sorts by period and then item across the whole union.
        SqlString = SqlString & vbCrLf & " ORDER BY 1,2"

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' Sends one row per bill line with its head, item plan price and customer name, for bills
    ''' whose accper lies between BegPeriod and EndPeriod, both included.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean

        Dim SqlString As String = ""

        SqlString = "SELECT m.transid" & AppendColName("ICListID")

        SqlString = SqlString & vbCrLf & ",m.transno" & AppendColName("ICTypeCode")
        SqlString = SqlString & vbCrLf & ",m.billno" & AppendColName("ICListNo")
        SqlString = SqlString & vbCrLf & ",m.transdt" & AppendColName("ICListDate")
        SqlString = SqlString & vbCrLf & ",m.warehouse" & AppendColName("ICStockCode")
        SqlString = SqlString & vbCrLf & ",'' " & AppendColName("ICSendStockCode")
        SqlString = SqlString & vbCrLf & ",c.compname" & AppendColName("ICCustomName")
        SqlString = SqlString & vbCrLf & ",b.itemno" & AppendColName("ICItemCode")

        SqlString = SqlString & vbCrLf & ",b.prc" & AppendColName("ICPrice")
        SqlString = SqlString & vbCrLf & ",b.qty" & AppendColName("ICQty")
        SqlString = SqlString & vbCrLf & ",b.mony" & AppendColName("ICAmount")

        SqlString = SqlString & vbCrLf & ",i.planprc" & AppendColName("ICPlanPrice")
        SqlString = SqlString & vbCrLf & ",b.plnmony" & AppendColName("ICPlanAmount")

        SqlString = SqlString & vbCrLf & ",m.descript" & AppendColName("ICSummary")
        SqlString = SqlString & vbCrLf & ",m.filinpsn" & AppendColName("ICMaker")

        ' lineid is the sixteenth column, which the final ORDER BY 1,16 uses to keep lines in
        ' order within each transid.
        SqlString = SqlString & vbCrLf & ",b.lineid"
        SqlString = SqlString & vbCrLf & " FROM " & fn_TBName("billhead", "m")

        ' The left joins keep a bill head even when it has no lines, unknown items or no customer;
        ' the missing fields are NULL.
        SqlString = SqlString & vbCrLf & " left join " & fn_TBName("billbody", "b") & " on m.transid = b.transid "
        SqlString = SqlString & vbCrLf & " left join " & fn_TBName("itemdata", "i") & " on b.itemno = i.itemno "
        SqlString = SqlString & vbCrLf & " left join " & fn_TBName("enterprise", "c") & " on m.compno = c.compno "

        SqlString = SqlString & vbCrLf & " Where m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        SqlString = SqlString & vbCrLf & " Order By 1,16"


        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' TranData receives an empty statement, so what happens is up to TranData.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim SqlString As String = ""

        Return CurrentTransfer.TranData(SqlString)
    End Function

    ''' <summary>
    ''' Like TransferIC_Buy, this passes an empty statement to TranData.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim SqlString As String = ""

        Return CurrentTransfer.TranData(SqlString)
    End Function

    ''' <summary>
    ''' This also passes an empty statement to TranData.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean

        Dim SqlString As String = ""

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' Rebuilds the category tree from code prefixes. With codes "01", "0102" and "010203", code
    ''' "010203" gets parent "0102" (the largest shorter prefix), level 3 (three codes are its
    ''' prefixes) and detail 0 only if another code starts with it.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean

        Dim SqlString As String = ""

        SqlString = "select c.class_code" & AppendColName("FACode")
        SqlString = SqlString & vbCrLf & ",c.class_name" & AppendColName("FAName")
        SqlString = SqlString & vbCrLf & ",(select max(class_code) "
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("fa_class")
        SqlString = SqlString & vbCrLf & " where c.class_code like class_code+'%'"
        SqlString = SqlString & vbCrLf & " and class_code <>c.class_code)" & AppendColName("FAParent")
        SqlString = SqlString & vbCrLf & ",(select count(*) "
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("fa_class")
        SqlString = SqlString & vbCrLf & " where c.class_code like class_code+'%')" & AppendColName("FALevel")

        ' Every code matches itself, so a count above 1 means at least one child and the category
        ' is not a leaf.
        SqlString = SqlString & vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("fa_class")
        SqlString = SqlString & vbCrLf & " where class_code like c.class_code+'%')" & AppendColName("FAIsDetail")
        ' The alias is passed inside the name. fn_TBName returns it unchanged, so "fa_class c"
        ' still defines alias c.
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("fa_class c")
        SqlString = SqlString & vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(SqlString)
    End Function

    ''' <summary>
    ''' Maps fixed-asset cards, using fa_code as both card number and asset code. The method name is
    ''' looked up from fa_method and is NULL when no code matches.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean

        Dim SqlString As String = ""

        SqlString = "select c.class_code" & AppendColName("FACate")
        SqlString = SqlString & vbCrLf & ",c.fa_code" & AppendColName("FACardNO")
        SqlString = SqlString & vbCrLf & ",c.fa_code" & AppendColName("FACode")
        SqlString = SqlString & vbCrLf & ",c.fa_name" & AppendColName("FAName")
        SqlString = SqlString & vbCrLf & ",c.spec" & AppendColName("FAModel")
        SqlString = SqlString & vbCrLf & ",c.unit" & AppendColName("FAUnit")
        SqlString = SqlString & vbCrLf & ",c.quantity" & AppendColName("FAQty")
        SqlString = SqlString & vbCrLf & ",c.begindate" & AppendColName("FADate")
        SqlString = SqlString & vbCrLf & ",(select meth_name from " & fn_TBName("fa_method")
        SqlString = SqlString & " where meth_code = c.method)" & AppendColName("FADeprMethod")
        ' The useful life in years becomes months: 5 years gives 60.
        SqlString = SqlString & vbCrLf & ",c.depyears*12" & AppendColName("FAYear")
        SqlString = SqlString & vbCrLf & ",c.cost" & AppendColName("FAOrgValue")
        SqlString = SqlString & vbCrLf & ",c.accumu" & AppendColName("FASumDepr")
        SqlString = SqlString & vbCrLf & ",c.rate" & AppendColName("FARate")
        SqlString = SqlString & vbCrLf & " from " & fn_TBName("fa_card", "c")
        SqlString = SqlString & vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(SqlString)

    End Function

    ''' <summary>
    ''' Sends depreciation rows from fa_change for periods BegPeriod through EndPeriod, limited to
    ''' chan_type 11 with no way value, sorted by period and card.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean

        Dim SQLString As String = ""
        SQLString = "select mon" & AppendColName("FAPeriod")
        SQLString = SQLString & vbCrLf & ",enterdate" & AppendColName("FADate")
        SQLString = SQLString & vbCrLf & ",fa_code" & AppendColName("FACardNo")
        SQLString = SQLString & vbCrLf & ",newcost" & AppendColName("FABegOrgValue")
        ' The rate is newdepvalu / (newcost - newremain); 50 / (10000 - 500) ≈ 0.00526. A row
        ' with newcost equal to newremain gets a NULL rate.
        SQLString = SQLString & vbCrLf & ",newdepvalu/nullif(newcost-newremain,0)" & AppendColName("FACurRate")
        SQLString = SQLString & vbCrLf & ",newdepvalu" & AppendColName("FACurDepr")
        ' The voucher group and number are sent empty; nothing links them to vouchers here.
        SQLString = SQLString & vbCrLf & ",''" & AppendColName("FAGroup")
        SQLString = SQLString & vbCrLf & ",''" & AppendColName("FAGroupNum")
        SQLString = SQLString & vbCrLf & " from " & fn_TBName("fa_change")
        SQLString = SQLString & vbCrLf & " where chan_type=11"
        SQLString = SQLString & vbCrLf & " and way is null"
        SQLString = SQLString & vbCrLf & " and mon between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod

        SQLString = SQLString & vbCrLf & " order by 1,3"

        Return CurrentTransfer.TranData(SQLString)

    End Function

End Class
