' Finds an installed accounting client through the registry and its Database.ini file, lists the
' account sets it can reach, and builds SQL that reads one chosen set's periods, auxiliary items,
' chart of accounts, balances, vouchers and inventory data into the transfer service.
' InstallResults builds a "server|database type" parameter, and AutoGet applies it to
' CurrentMainConfig. GetAccounts then turns the rows from OnLoadDataFile, OnLoadAcct or
' OnLoadAcctMore into FinRowItem entries, each with its own connection. Once a row item is
' current, the Transfer methods build their text from its Code, Year and period range and pass it
' to CurrentTransfer.TranData. The SQL dialect follows the DBType kept in the row item's ExpPara,
' through the SQLOperator helpers, N2Z and fn_TBName, which puts the schema in front of table
' names on Oracle.
Imports Std
Imports Core
Imports Extend

''' <summary>
''' Supplies the database-specific hooks that LibFinCollect calls: locating the install, listing
''' account sets, listing years and periods, and one query builder for each kind of data to
''' transfer.
''' </summary>
Public Class Grandi6SQL
    Inherits LibFinCollect
    ''' <summary>
    ''' Schema prefix that fn_TBName puts before Oracle table names. Only OnLoadAcct sets it, to
    ''' "NGSoft" on Oracle for its catalogue query, and it clears it again right after that query,
    ''' so everywhere else it is empty and fn_TBName falls back to the current set's database.
    ''' </summary>
    Private m_DBName As String

    '加载帐套信息
    Protected Overrides Sub Initial()
        '设置数据库类型为SQL Server
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.MSSQL
        '====================== 要头账的表 ======================
        '如果有多个同名，但要头账的话，第2参数要加可以区分的后缀，用于产生批次号
        '组织机构
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "fg_acco"))
        '期初数；期间数；累计数；辅助明细期间累计、年初；部门核算期间累计年初
        '现金流量明细帐算在项目核算中、留存收益明细帐
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fg_acco"))
        ' cu_total, ve_total, gl_indi, gl_dept and gl_proj are the tables that TransferBalance
        ' unions for its auxiliary balances; gl_quan is registered with them.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_indi"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_proj"))
        '====================== 要头账的表 ======================
        '科目表
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fg_acco"))
        ' Group 110 holds both tables that the account-level balance queries join: fg_acco
        ' supplies the chart and gl_acco the amounts.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_acco"))
        '分期
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "accper"))
        '项目核算
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "customfile"))
        ' The five tables of groups 108 and 109 are the same five sources that TransferProject and
        ' TransferProjectType union together.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "supplyfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "employee"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "fg_item"))
        '项目组合
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "customfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "supplyfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "employee"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "fg_item"))
        '凭证
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_trn"))
        '====================== 库存 ======================
        '产品类型
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "prdclass"))
        '库存类型
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "itemtype"))
        '库存产品
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "msunit"))
        '库存仓库
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "warehouse"))
        '业务供型
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "transtype"))
        '物料明细帐
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ec_invtory"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "warehouse"))
        '出入库明细
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billhead"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billbody"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "enterprise"))
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Dim bReturn As Boolean = False
        ' An empty parameter returns at once and leaves the configuration untouched.
        If CurrentSearchResult.Parameter = "" Then
            Return bReturn
        End If
        '覆盖DataBase
        Dim arrPara
        ' The parameter must read "server|type" with a numeric type in the second part. Without a
        ' "|", arrPara(1) is out of range, and a non-numeric type makes CInt throw.
        arrPara = Split(CurrentSearchResult.Parameter, "|")
        CurrentMainConfig.DataBaseType = CInt(arrPara(1))
        ' For I6, the first part becomes the database name; it is "NGSOFT" when the parameter came
        ' from InstallResults. OnLoadDataFile falls back to this name when it is given an empty
        ' file name.
        If CLng(arrPara(1)) = DataProvider.DbCate.I6 Then
            CurrentMainConfig.ConnectParamter.DataBase = CStr(arrPara(0))
        End If
        Return False
    End Function

    '安装定位
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        ' Returns at most one entry, because only one configuration file is inspected and List.Add
        ' runs at most once.
        Dim List As New System.Collections.Generic.List(Of Std.SearchParameter)
        Dim myResult As String = ""
        ' The install root is read from the client key first, and from the middle-tier server key
        ' only when the client value is empty.
        Dim I6Reg_Path As String = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\i6Client", "Root")
        If I6Reg_Path = "" Then I6Reg_Path = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\i6MidServer", "Root")
        ' The connection settings live in DBcnt\Database.ini under that root. Without that file
        ' the returned list stays empty.
        Dim ConfigFile As String = I6Reg_Path & "\DBcnt\Database.ini"
        If System.IO.File.Exists(ConfigFile) Then
            myResult = "i6-URP国际版"
            Dim sParameter As String = ""
            Dim sFullname As String = FileOperator.ReadProFile(ConfigFile, "Database", "Fullname")
            Dim sServer As String = ""
            ' The vendor is matched on its first three letters after upper-casing, so "mssql" and
            ' "MSSQL Server" both fall under MSS.
            Select Case Left(UCase(FileOperator.ReadProFile(ConfigFile, "Database", "Vendor")), 3)
                ' ASA installs put the fixed marker NGSOFT in the server slot. AutoGet turns it
                ' into the database name, and OnLoadDataFile then routes that name to OnLoadAcct.
                Case "ASA"
                    myResult = myResult + "@(" + SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.I6) + ")"
                    sServer = "NGSOFT"
                    sParameter = sServer & "|" & CStr(DataProvider.DbCate.I6)
                Case "MSS"
                    myResult = myResult + "@(" + SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.MSSQL) + ")"
                    ' For client/server vendors, ServerName is read from the section named by the
                    ' Fullname value; for example, Fullname "Main" reads ServerName from [Main].
                    ' The parameter becomes that server, a "|", and the numeric database type.
                    sServer = FileOperator.ReadProFile(ConfigFile, sFullname, "ServerName")
                    sParameter = sServer & "|" & CStr(DataProvider.DbCate.MSSQL)
                Case "SYB"
                    myResult = myResult + "@(" + SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.Sybase) + ")"
                    sServer = FileOperator.ReadProFile(ConfigFile, sFullname, "ServerName")
                    sParameter = sServer & "|" & CStr(DataProvider.DbCate.Sybase)
                Case "ORA"
                    myResult = myResult + "@(" + SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.Oracle) + ")"
                    sServer = FileOperator.ReadProFile(ConfigFile, sFullname, "ServerName")
                    sParameter = sServer & "|" & CStr(DataProvider.DbCate.Oracle)
            End Select
            ' myResult already holds the label set above, so an unrecognised vendor still adds an
            ' entry. That entry carries an empty parameter, which AutoGet then ignores.
            If myResult <> "" Then List.Add(New SearchParameter(myResult, sParameter))
        End If
        Return List
    End Function
    '获取帐套列表
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim List As New List(Of FinRowItem)
        Dim db As System.Data.DataTable = Nothing, i As Integer
        Dim RowItem As FinRowItem
        ' I6 (ASA) reads a single file or the marker. Other databases list either the current
        ' install's sets or every database that looks like one.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.I6 Then
            ' For I6, the server part of the parameter is the file or marker to open.
            ' OnLoadDataFile decides how "NGSOFT", an existing file and any other name are
            ' handled.
            db = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
        Else
            ' AccountLoadCate chooses between the catalogue of the current install (OnlyCurrent)
            ' and a scan of the whole server for any database that holds an accper table.
            If (MyBase.AccountLoadCate = StdEnum.LoadCate.OnlyCurrent) Then
                db = OnLoadAcct()
            Else
                db = OnLoadAcctMore()
            End If
        End If
        ' When CheckEmpty flags the table, the method returns Nothing instead of an empty list, so
        ' callers must handle a null result.
        If Common.CheckEmpty(db) Then Return Nothing
        For i = 0 To db.Rows.Count - 1
            RowItem = New FinRowItem
            ' All three loaders build the same eight columns under the same names, so these
            ' lookups work whichever loader ran.
            RowItem.Code = db.Rows(i).Item("ZtBh")
            RowItem.Name = db.Rows(i).Item("ZtName")
            RowItem.CompanyName = db.Rows(i).Item("DispName")
            ' DBType and Database are kept in ExpPara because the SQL builders read them later:
            ' DBType selects the dialect, and Database is the Oracle schema that fn_TBName uses.
            RowItem.ExpPara.Add("DBType", db.Rows(i).Item("DBType"))
            RowItem.ExpPara.Add("Database", db.Rows(i).Item("Database"))
            ' Each set gets its own provider built from its row's type, database, server and
            ' credentials. GetYears and GetPeriods query through this ItemConn rather than through
            ' MainConn.
            RowItem.ItemConn = ConnectService.Instance.CreateProvider(db.Rows(i).Item("DBType"), _
                                                                      db.Rows(i).Item("Database"), _
                                                                      db.Rows(i).Item("ServerName"), _
                                                                      db.Rows(i).Item("UID"), _
                                                                      db.Rows(i).Item("PWD"))
            List.Add(RowItem)
        Next
        Return List
    End Function
    '单帐套
    Private Function OnLoadDataFile(ByVal sFile As String) As System.Data.DataTable
        ' Builds a one-row table for a single set kept in a file, unless the name is the NGSOFT
        ' marker, in which case the catalogue is read instead.
        Dim dt As New DataTable
        Dim row As DataRow
        OnLoadDataFile = Nothing
        '取帐套信息
        dt = New DataTable
        dt.TableName = "FileData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(DbType)
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")
        dt.Columns.Add("DispName")
        ' An empty argument falls back to the database name that AutoGet stored, which is NGSOFT
        ' for ASA installs.
        If sFile = "" Then
            sFile = CurrentMainConfig.ConnectParamter.DataBase
        End If
        ' The comparison ignores case, so "ngsoft" also hands over to OnLoadAcct, and the table
        ' built above is then not used.
        If UCase(sFile) = "NGSOFT" Then   '单帐套账套，帐套文件为"NGSOFT"
            OnLoadDataFile = OnLoadAcct()
            Return OnLoadDataFile
        End If
        ' For an existing file, FileOperator.GetFileNameWOExt of the path supplies the code, name
        ' and display name, and the full path fills both the server and database columns.
        If System.IO.File.Exists(sFile) Then
            row = dt.NewRow()
            row("ZtBh") = FileOperator.GetFileNameWOExt(sFile)
            row("ZtName") = FileOperator.GetFileNameWOExt(sFile)
            row("ServerName") = sFile
            row("Database") = sFile
            row("DBType") = CurrentMainConfig.DataBaseType
            ' The credentials come from the shared connection settings, not from the file.
            row("UID") = CurrentMainConfig.ConnectParamter.User
            row("PWD") = CurrentMainConfig.ConnectParamter.Password
            row("DispName") = FileOperator.GetFileNameWOExt(sFile)
            dt.Rows.Add(row)
        Else
            ' A name that is not an existing file is used unchanged for the code, name, display
            ' name, server and database.
            row = dt.NewRow()
            row("ZtBh") = sFile
            row("ZtName") = sFile
            row("ServerName") = sFile
            row("Database") = sFile
            row("DBType") = CurrentMainConfig.DataBaseType
            row("UID") = CurrentMainConfig.ConnectParamter.User
            row("PWD") = CurrentMainConfig.ConnectParamter.Password
            row("DispName") = sFile
            dt.Rows.Add(row)
        End If
        Return dt
    End Function

    '单帐套
    Private Function OnLoadAcctMore() As System.Data.DataTable
        ' Scans the whole server for databases or schemas that contain an accper table and lists
        ' each one as a set, using the configured server and credentials.
        Dim ztarr As New ArrayList()
        Dim dtBE As New DataTable
        Dim ZTBH As String
        Dim rs As System.Data.DataTable, Row As DataRow
        Dim rs2 As New DataTable
        Dim Str As String = ""
        dtBE.TableName = "AcctMoreData"
        dtBE.Columns.Add("ZtBh")
        dtBE.Columns.Add("ZtName")
        dtBE.Columns.Add("Database")
        dtBE.Columns.Add("ServerName")
        dtBE.Columns.Add("DBType")
        dtBE.Columns("DBType").DataType = GetType(DbType)
        dtBE.Columns.Add("UID")
        dtBE.Columns.Add("PWD")
        dtBE.Columns.Add("DispName")
        ZTBH = ""
        ' From this point the function value is the empty table, so the Exit Function below hands
        ' back an empty table, not Nothing.
        OnLoadAcctMore = dtBE
        If (CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSSQL) Or _
            (CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase) Then
            ' On SQL Server and Sybase, the method connects to master and reads sysdatabases,
            ' leaving out the system and sample databases named in the list.
            CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            Str = " Select name "
            Str = Str & " from sysdatabases "
            Str = Str & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            Str = Str & " Order by name "
            CurrentMainConfig.MainConn.CommandText = Str
            rs2 = CurrentMainConfig.MainConn.GetDataTable
            Str = ""
            ' One probe per database is chained with union all, and each probe yields the database
            ' name when its sysobjects holds a user table named accper. For example, databases A
            ' and B give: select 'A' n1 from [A].dbo.sysobjects ... union all select 'B' n1 from
            ' [B].dbo.sysobjects ... order by 1.
            For mi = 0 To rs2.Rows.Count - 1 Step 1
                If Str <> "" Then Str = Str & vbCrLf & " union all "
                Str = Str & " select '" & Core.Common.FormatValue(rs2.Rows(mi)(0)) & "' n1"
                Str = Str & " from [" & Core.Common.FormatValue(rs2.Rows(mi)(0)) & "].dbo.sysobjects "
                Str = Str & " where upper(name) ='ACCPER' and type ='U'"
            Next
            ' The order by is added once, after the last branch, so it sorts the whole union. When
            ' sysdatabases returned no database, the function exits with the empty table.
            If Str <> "" Then Str = Str & " order by 1"
            If Str = "" Then Exit Function
        ElseIf (CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle) Then
            ' On Oracle, each owner that has an accper table counts as one set. Schema names
            ' therefore become the set codes and, through ExpPara("Database"), the prefix that
            ' fn_TBName uses later.
            CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            Str = " select distinct OWNER "
            Str = Str & " from SYS.ALL_TABLES"
            Str = Str & " where upper(TABLE_NAME) ='ACCPER'"
            Str = Str & " order by OWNER "
            CurrentMainConfig.MainConn.CommandText = Str
            rs = CurrentMainConfig.MainConn.GetDataTable
        End If
        ' Whatever Str holds at this point is run on MainConn, and its first column is taken as
        ' the code, name, database and display name of a set.
        CurrentMainConfig.MainConn.CommandText = Str
        rs = CurrentMainConfig.MainConn.GetDataTable
        If rs.Rows.Count > 0 Then
            For I = 0 To rs.Rows.Count - 1
                Row = dtBE.NewRow()
                Row("ZtBh") = rs.Rows(I)(0)
                Row("ZtName") = rs.Rows(I)(0)
                Row("ServerName") = CurrentMainConfig.ConnectParamter.Server
                Row("Database") = rs.Rows(I)(0)
                Row("DBType") = CurrentMainConfig.DataBaseType
                Row("UID") = CurrentMainConfig.ConnectParamter.User
                Row("PWD") = CurrentMainConfig.ConnectParamter.Password
                Row("DispName") = rs.Rows(I)(0)
                dtBE.Rows.Add(Row)
            Next
        Else
            ' An empty result shows a message and returns the empty table, which GetAccounts then
            ' passes to Common.CheckEmpty.
            Common.MsgBox("无新中大帐套！", MsgBoxStyle.Information, "")
        End If
        Return dtBE
    End Function


    '多帐套
    Public Function OnLoadAcct() As System.Data.DataTable
        ' Reads the set catalogue of the current install from the NGSoft database. A set is an
        ' ngusers entry that has at least one ngyeardb row.
        Dim dtBE As New DataTable
        Dim rs As DataTable = Nothing
        Dim ZTBH As String, ZTNAME As String, DB As String
        ' Until dtBE is returned at the end, the function value stays Nothing, so an empty
        ' catalogue yields Nothing rather than an empty table.
        OnLoadAcct = Nothing
        rs = dtBE
        Dim Row As DataRow
        Dim I As Integer
        Dim StrBuf As String
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        Else
            CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        End If
        ' On Oracle the catalogue tables are qualified with the NGSoft schema. A non-empty
        ' m_DBName also keeps fn_TBName from reading CurrentRowItem while this query is built.
        m_DBName = IIf(CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle, "NGSoft", "")
        StrBuf = "SELECT distinct u.ucode"
        StrBuf = StrBuf & ",u.uname"
        StrBuf = StrBuf & ",u.dbname"
        ' Each ngyeardb row produces a row, so DISTINCT lists a set code once whatever the number
        ' of year entries it has.
        StrBuf = StrBuf & " FROM " & fn_TBName("ngusers", "u")
        StrBuf = StrBuf & "," & fn_TBName("ngyeardb", "y")
        StrBuf = StrBuf & " WHERE u.ucode = y.ucode "
        StrBuf = StrBuf & " ORDER BY u.ucode"
        CurrentMainConfig.MainConn.CommandText = StrBuf
        rs = CurrentMainConfig.MainConn.GetDataTable
        ' The field is cleared before the empty check, so on both exits later calls to fn_TBName
        ' use the current set's database again.
        m_DBName = ""
        dtBE = New DataTable
        dtBE.TableName = "CorpData"
        dtBE.Columns.Add("ZtBh")
        dtBE.Columns.Add("ZtName")
        dtBE.Columns.Add("Database")
        dtBE.Columns.Add("ServerName")
        dtBE.Columns.Add("DBType")
        dtBE.Columns("DBType").DataType = GetType(DbType)
        dtBE.Columns.Add("UID")
        dtBE.Columns.Add("PWD")
        dtBE.Columns.Add("DispName")
        If Common.CheckEmpty(rs) Then
            Exit Function
        End If
        For I = 0 To rs.Rows.Count - 1
            ' Rows with an empty code are skipped. In the select, ucode is column 0, uname is
            ' column 1 and dbname is column 2.
            If Common.FormatValue(rs.Rows(I)(0)) <> "" Then
                ZTBH = CStr(Common.FormatValue(rs.Rows(I)(0)))
                ZTNAME = CStr(Common.FormatValue(rs.Rows(I)(1)))
                DB = CStr(Common.FormatValue(rs.Rows(I)(2)))
                Row = dtBE.NewRow()
                Row("ZtBh") = ZTBH
                Row("ZtName") = ZTNAME
                ' All sets share the configured server and credentials; only the database differs,
                ' and it is taken from dbname.
                Row("ServerName") = CurrentMainConfig.ConnectParamter.Server
                Row("Database") = DB
                Row("DBType") = CurrentMainConfig.DataBaseType
                Row("UID") = CurrentMainConfig.ConnectParamter.User
                Row("PWD") = CurrentMainConfig.ConnectParamter.Password
                Row("DispName") = ZTNAME
                dtBE.Rows.Add(Row)
            End If
        Next
        Return dtBE
    End Function

    ''' <summary>
    ''' On Oracle the schema prefix in m_DBName is put in front of the table name, and the alias
    ''' follows after a space. With m_DBName "NGSoft", ("ngusers", "u") gives "NGSoft.ngusers u".
    ''' Outside the catalogue query m_DBName is empty and the set's database is the schema.
    ''' Other databases give "ngusers u".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        fn_TBName = ""
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            If m_DBName = "" Then
                ' Outside the catalogue query this branch reads the current row item, so
                ' CurrentRowItem must be set before it runs.
                fn_TBName = CStr(CurrentRowItem.ExpPara("Database")) & "." & sTableName
            Else
                fn_TBName = m_DBName & "." & sTableName
            End If
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' Returns an empty company name; GetAccounts already fills each row's CompanyName from
    ''' DispName.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    '年度
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        ' Reads the distinct years in accper for the current set and returns every whole year from
        ' the first to the last, gaps included. If the first row is Y and the last is Y+2, the
        ' list is Y, Y+1, Y+2 even when no row exists for Y+1.
        Dim StartYear As Integer, EndYear As Integer
        Dim List As New List(Of Integer)
        '取最小和最大年度
        Dim strsql As String = "select distinct uyear "
        strsql += vbCrLf & " from " & fn_TBName("accper", "")
        ' Rows with a blank year are excluded; Oracle reads '' as NULL.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            strsql += vbCrLf & " where uyear is not null"
        Else
            strsql += vbCrLf & " where uyear<>''"
        End If
        strsql += vbCrLf & " order by 1"
        ' Runs on the set's own connection created in GetAccounts.
        CurrentRowItem.ItemConn.CommandText = strsql
        Dim rs As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        ' When no year is found the method returns Nothing, not an empty list.
        If Common.CheckEmpty(rs) Then
            Return Nothing
        End If
        ' The first and last rows are the bounds because the query is ordered by uyear. Each value
        ' is converted to Integer when it is assigned.
        StartYear = rs.Rows(0).Item(0)
        EndYear = rs.Rows(rs.Rows.Count - 1).Item(0)
        Dim i As Integer
        For i = StartYear To EndYear
            List.Add(i)
        Next
        Return List

    End Function

    '会计期间
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        ' Lists the periods in accper in ascending order, converting each stored value to Integer
        ' as it is added to the list.
        Dim rs As DataTable = Nothing, Str As String
        Dim List As New List(Of Integer)
        Str = "select accper "
        Str = Str & " from " & fn_TBName("accper", "")
        ' Periods are read for BegYear only. The year is quoted, as the transfer methods quote it.
        Str = Str & " where uyear= '" & CurrentRowItem.BegYear & "'"
        Str = Str & " order by accper"
        CurrentRowItem.ItemConn.CommandText = Str
        rs = CurrentRowItem.ItemConn.GetDataTable()
        ' When no period is found the method returns Nothing, not an empty list.
        If Common.CheckEmpty(rs) Then
            Return Nothing
        End If
        For I = 0 To rs.Rows.Count - 1
            List.Add(rs.Rows(I)(0))
        Next
        Return List

    End Function

    '定义信息
    Protected Overrides Function TransferDefine() As Boolean
        ' The definition data come from GetDefineData rather than from a query built here.
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    '期间
    Protected Overrides Function TransferPeriod() As Boolean
        ' Sends one row per period with that period's start and end dates. The filter uses Year,
        ' the same field the other transfer methods filter on.
        Dim Result As Boolean = False
        Dim Str As String = ""
        Str = "SELECT accper" + AppendColName("IntPeriod")
        Str = Str + vbCrLf & ",begindt" + AppendColName("StartPeriod")
        Str = Str + vbCrLf & ",enddt " + AppendColName("EndPeriod")
        Str = Str + vbCrLf & " FROM " & fn_TBName("accper", "")
        Str = Str + vbCrLf & " Where uyear = '" & CurrentRowItem.Year & "'"
        Str = Str + vbCrLf & " ORDER BY accper"
        Result = CurrentTransfer.TranData(Str)
        Return Result
    End Function

    '项目
    Protected Overrides Function TransferProject() As Boolean
        ' Unions the set's five auxiliary sources into one flat list of level-1 leaf items with no
        ' parent, tagged C, S, E, D and P. Only the first branch carries the AppendColName names,
        ' because a union takes its column names from its first select.
        Dim Str As String = ""
        Str = Str + vbCrLf & " SELECT 'C'" + AppendColName("ProjTypeCode")
        Str = Str + vbCrLf & ",compno" + AppendColName("ProjCode")
        Str = Str + vbCrLf & ",compname" + AppendColName("ProjName")
        Str = Str + vbCrLf & ",''" + AppendColName("ProjParentCode")
        Str = Str + vbCrLf & ",1" + AppendColName("ProjLevel")
        Str = Str + vbCrLf & ",1" + AppendColName("ProjIsDetail")
        Str = Str + vbCrLf & " FROM " & fn_TBName("customfile", "")
        ' Every branch filters on ocode, so only the current set's items are sent.
        Str = Str + vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
        Str = Str + vbCrLf & " union all"
        Str = Str + vbCrLf & " SELECT 'S'"
        Str = Str + vbCrLf & ",compno"
        Str = Str + vbCrLf & ",compname"
        Str = Str + vbCrLf & ",''"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & " FROM " & fn_TBName("supplyfile", "")
        Str = Str + vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
        Str = Str + vbCrLf & " union all"
        Str = Str + vbCrLf & " SELECT 'E'"
        ' Employees use empno as their code and lastname as their name.
        Str = Str + vbCrLf & ",empno"
        Str = Str + vbCrLf & ",lastname"
        Str = Str + vbCrLf & ",''"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & " from " & fn_TBName("employee", "")
        Str = Str + vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
        Str = Str + vbCrLf & " union all"
        Str = Str + vbCrLf & " SELECT 'D'"
        Str = Str + vbCrLf & ",deptno"
        Str = Str + vbCrLf & ",deptname"
        Str = Str + vbCrLf & ",''"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & " from " & fn_TBName("dept", "")
        Str = Str + vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
        Str = Str + vbCrLf & " union all"
        Str = Str + vbCrLf & " SELECT 'P'"
        Str = Str + vbCrLf & ",proj_code"
        Str = Str + vbCrLf & ",proj_name"
        Str = Str + vbCrLf & ",''"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & ",1"
        Str = Str + vbCrLf & " from " & fn_TBName("fg_item", "")
        Str = Str + vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
        ' Sorting on columns 1 and 2 groups the items by type tag and then orders them by code
        ' across all five sources.
        Str = Str + vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(Str)
    End Function

    '项目类型
    Protected Overrides Function TransferProjectType() As Boolean
        Dim Str As String = ""
        ' I6 (ASA) gets English type names and the other databases Chinese ones. Because of
        ' "distinct", a type appears once, and only when its table has at least one row for this
        ' set.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.I6 Then
            Str = ""
            ' The tags C, S, E, D and P match the ones TransferProject gives the items and
            ' TransferAccount gives the accounts.
            Str = Str & vbCrLf & " SELECT distinct 'C','Customer'"
            Str = Str & vbCrLf & " from " & fn_TBName("customfile", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'S','Supplier'"
            Str = Str & vbCrLf & " from " & fn_TBName("supplyfile", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'E','Employee'"
            Str = Str & vbCrLf & " from " & fn_TBName("employee", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'D','Department'"
            Str = Str & vbCrLf & " from " & fn_TBName("dept", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'P','Project'"
            Str = Str & vbCrLf & " from " & fn_TBName("fg_item", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " order by 1"
        Else
            Str = ""
            Str = Str & vbCrLf & " SELECT distinct 'C','客户核算'"
            Str = Str & vbCrLf & " from " & fn_TBName("customfile", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'S','供应商核算'"
            Str = Str & vbCrLf & " from " & fn_TBName("supplyfile", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'E','人员核算'"
            Str = Str & vbCrLf & " from " & fn_TBName("employee", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'D','部门核算'"
            Str = Str & vbCrLf & " from " & fn_TBName("dept", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " union all"
            Str = Str & vbCrLf & " SELECT distinct 'P','项目核算'"
            Str = Str & vbCrLf & " from " & fn_TBName("fg_item", "")
            Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " order by 1"
        End If
        Return CurrentTransfer.TranData(Str)
    End Function
    '科目表
    Protected Overrides Function TransferAccount() As Boolean
        Dim Str As String = ""
        ' Each account row carries its code, its name, the first character of the code, a sign (1
        ' when ac_bala is '1' and -1 otherwise), a count of auxiliary dimensions, and one column
        ' per dimension that holds its tag or NULL.
        Str = "SELECT ac_code"
        Str += vbCrLf & ",ac_name"
        ' GetSQLSubString takes one character starting at position 1, so the code 1001 yields 1.
        Str += vbCrLf & "," & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "ac_code", 1, 1)
        Str += vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_bala='1'", "1", "-1")
        ' The count adds one for each flag that is set. ac_char is a single column, so its values
        ' '3', '4' and '5' together add at most one, while ac_dept and ac_proj add one each; the
        ' count therefore runs from 0 to 3. For example, ac_char '3' with ac_dept '1' counts 2 and
        ' puts 'C' and 'D' in the tag columns, with NULL in the other three.
        Str += vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "1", "0")
        Str += vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "1", "0")
        Str += vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "1", "0")
        Str += vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "1", "0")
        Str += vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "1", "0")
        Str += vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "'C'", "NULL")
        Str += vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "'S'", "NULL")
        Str += vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "'E'", "NULL")
        Str += vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "'D'", "NULL")
        Str += vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "'P'", "NULL")
        Str = Str & vbCrLf & " From " & fn_TBName("fg_acco", "")
        Str = Str & vbCrLf & " where ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " Order by ac_code"
        Return CurrentTransfer.TranData(Str)
    End Function

    '期初
    Protected Overrides Function TransferBalance() As Boolean
        Dim I As Integer, J As Integer, Str As String = ""

        ' Builds the opening balance before BegPeriod as a single union. It starts with the
        ' account totals from gl_acco, then adds one branch each for customer, vendor, individual,
        ' department and project balances, and each branch puts its item code in its own slot of
        ' the five project columns.
        Str = "SELECT g.ac_code " + AppendColName("AcctCode")
        ' The account branch has no auxiliary items, so all five project columns are NULL; the
        ' loop only pairs each NULL with its AppendColName name.
        For I = 1 To 5 '核算参数
            Str = Str + vbCrLf & ",NULL"
            Select Case I
                Case 1
                    Str = Str + vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 2
                    Str = Str + vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 3
                    Str = Str + vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 4
                    Str = Str + vbCrLf & AppendColName("AcctProjTypeCode4")
                Case 5
                    Str = Str + vbCrLf & AppendColName("AcctProjTypeCode5")
            End Select
        Next
        Dim bufapdebit As String
        bufapdebit = ""
        ' For each period before BegPeriod, this adds that period's debit and subtracts its
        ' credit, using two-digit column suffixes. For example, BegPeriod 3 gives + de_ap01 -
        ' cr_ap01 + de_ap02 - cr_ap02, and BegPeriod 1 adds nothing.
        For J = 1 To CurrentRowItem.BegPeriod - 1
            bufapdebit = bufapdebit + " + " + N2Z("b.de_ap" + J.ToString("00"), "0") + " - " + N2Z("b.cr_ap" + J.ToString("00"), "0")
        Next
        ' The opening is the base balance plus de_sum, minus cr_sum, plus the earlier periods,
        ' summed per account and multiplied by 1 or -1 according to ac_bala. For example, base
        ' 100, de_sum 50, cr_sum 30 and BegPeriod 1 give 120, or -120 when ac_bala is not '1'. N2Z
        ' turns each NULL into 0 first.
        Str = Str + vbCrLf & ",sum((" + N2Z("b.bf_bala", "0") + " + " + N2Z("b.de_sum", "0") & " - " + N2Z("b.cr_sum", "0") + bufapdebit + "))" & vbCrLf & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") + AppendColName("BegBal")
        Str = Str & vbCrLf & ",0" + AppendColName("BegQty")
        Str = Str & vbCrLf & " From " & fn_TBName("fg_acco", "g")
        Str = Str & vbCrLf & " left join " & fn_TBName("gl_acco", "b")
        Str = Str & vbCrLf & " on b.ocode = g.ocode "
        ' The exact match gives each account only its own rows, as in TransferBalanceFull.
        Str = Str & vbCrLf & " and b.ac_code = g.ac_code "
        ' Only gl_acco rows for CurrentRowItem.Year and the current set take part.
        Str = Str & vbCrLf & " where b.uyear = '" & CurrentRowItem.Year & "'"
        Str = Str & vbCrLf & " and g.ocode = '" & CurrentRowItem.Code & "'"
        ' ac_bala is grouped as well, because the sign expression uses it outside the sum.
        Str = Str & vbCrLf & " group by g.ac_code,g.ac_bala"
        '客户
        Dim bufapcus As String
        Str = Str & vbCrLf & vbCrLf & " union all" & vbCrLf
        Str = Str & vbCrLf & " SELECT b.ac_code "
        ' Customer rows put compno in the first project slot and an empty string in the other
        ' four. The vendor, individual and department branches use slots 2, 3 and 4, and the
        ' project branch fills slots 4 and 5 with department and project.
        Str = Str & vbCrLf & ",b.compno,'','','',''"
        bufapcus = ""
        For J = 1 To CurrentRowItem.BegPeriod - 1
            ' Customer and vendor totals use baln_init, den_sum, crn_sum and the den_apNN and
            ' crn_apNN columns instead of the bf_bala and de_ and cr_ names of the ledger tables;
            ' otherwise the formula is the same.
            bufapcus = bufapcus + " + " + N2Z("b.den_ap" + Format(J, "00"), "0") + " - " + N2Z("b.crn_ap" + Format(J, "00"), "0")
        Next
        ' Unlike the account branch there is no sum here. Each total row gives its own output row,
        ' signed by its account's ac_bala through the join to fg_acco.
        Str = Str + vbCrLf & ",(" + N2Z("b.baln_init", "0") + " + " + N2Z("b.den_sum", "0") & " - " + N2Z("b.crn_sum", "0") + bufapcus + ")" & vbCrLf & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        Str = Str & vbCrLf & ",0"
        Str = Str & vbCrLf & " From " & fn_TBName("cu_total", "b")
        Str = Str & vbCrLf & " ," & fn_TBName("fg_acco", "g")
        Str = Str & vbCrLf & " where b.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.uyear = '" & CurrentRowItem.Year & "'"
        Str = Str & vbCrLf & " and g.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.ac_code = g.ac_code"
        '供应商
        Dim bufapven As String
        Str = Str & vbCrLf & vbCrLf & " union all" & vbCrLf
        Str = Str & vbCrLf & " SELECT b.ac_code "
        Str = Str & vbCrLf & ",'',b.compno,'','',''"

        bufapven = ""
        For J = 1 To CurrentRowItem.BegPeriod - 1
            bufapven = bufapven + " + " + N2Z("b.den_ap" + Format(J, "00"), "0") + " - " + N2Z("b.crn_ap" + Format(J, "00"), "0")
        Next
        Str = Str + vbCrLf & ",(" + N2Z("b.baln_init", "0") + " + " + N2Z("b.den_sum", "0") & " - " + N2Z("b.crn_sum", "0") + bufapven + ")" & vbCrLf & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        Str = Str & vbCrLf & ",0"
        Str = Str & vbCrLf & " From " & fn_TBName("ve_total", "b")
        Str = Str & vbCrLf & " ," & fn_TBName("fg_acco", "g")
        Str = Str & vbCrLf & " where b.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.uyear = '" & CurrentRowItem.Year & "'"
        Str = Str & vbCrLf & " and g.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.ac_code = g.ac_code"
        '个人
        Dim bufapper As String
        Str = Str & vbCrLf & vbCrLf & " union all" & vbCrLf
        Str = Str & vbCrLf & " SELECT b.ac_code "
        Str = Str & vbCrLf & ",'','',b.indivi,'',''"
        bufapper = ""
        For J = 1 To CurrentRowItem.BegPeriod - 1
            bufapper = bufapper + " + " + N2Z("b.de_ap" + Format(J, "00"), "0") + " - " + N2Z("b.cr_ap" + Format(J, "00"), "0")
        Next
        Str = Str + vbCrLf & ",(" + N2Z("b.bf_bala", "0") + " + " + N2Z("b.de_sum", "0") & " - " + N2Z("b.cr_sum", "0") + bufapper + ")" & vbCrLf & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        Str = Str & vbCrLf & ",0"
        Str = Str & vbCrLf & " From " & fn_TBName("gl_indi", "b")
        Str = Str & vbCrLf & " ," & fn_TBName("fg_acco", "g")
        Str = Str & vbCrLf & " where b.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.uyear = '" & CurrentRowItem.Year & "'"
        Str = Str & vbCrLf & " and g.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.ac_code = g.ac_code"
        '部门
        Dim bufappdept As String
        Str = Str & vbCrLf & vbCrLf & " union all" & vbCrLf
        Str = Str & vbCrLf & " SELECT b.ac_code "
        Str = Str & vbCrLf & ",'','','',b.deptno,''"
        bufappdept = ""
        For J = 1 To CurrentRowItem.BegPeriod - 1
            bufappdept = bufappdept + " + " + N2Z("b.de_ap" + Format(J, "00"), "0") + " - " + N2Z("b.cr_ap" + Format(J, "00"), "0")
        Next
        Str = Str + vbCrLf & ",(" + N2Z("b.bf_bala", "0") + " + " + N2Z("b.de_sum", "0") & " - " + N2Z("b.cr_sum", "0") + bufappdept + ")" & vbCrLf & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        Str = Str & vbCrLf & ",0"
        Str = Str & vbCrLf & " From " & fn_TBName("gl_dept", "b")
        Str = Str & vbCrLf & " ," & fn_TBName("fg_acco", "g")
        Str = Str & vbCrLf & " where b.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.uyear = '" & CurrentRowItem.Year & "'"
        Str = Str & vbCrLf & " and g.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.ac_code = g.ac_code"
        '项目
        Dim bufappproj As String
        Str = Str & vbCrLf & vbCrLf & " union all" & vbCrLf
        Str = Str & vbCrLf & " SELECT b.ac_code "
        ' Project balances also carry the department, so a row names both deptno and proj_code.
        Str = Str & vbCrLf & ",'','','',b.deptno,b.proj_code"
        bufappproj = ""
        For J = 1 To CurrentRowItem.BegPeriod - 1
            bufappproj = bufappproj + " + " + N2Z("b.de_ap" + Format(J, "00"), "0") + " - " + N2Z("b.cr_ap" + Format(J, "00"), "0")
        Next
        Str = Str + vbCrLf & ",(" + N2Z("b.bf_bala", "0") + " + " + N2Z("b.de_sum", "0") & " - " + N2Z("b.cr_sum", "0") + bufappproj + ")" & vbCrLf & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        Str = Str & vbCrLf & ",0"
        Str = Str & vbCrLf & " From " & fn_TBName("gl_proj", "b")
        Str = Str & vbCrLf & " ," & fn_TBName("fg_acco", "g")
        Str = Str & vbCrLf & " where b.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.uyear = '" & CurrentRowItem.Year & "'"
        Str = Str & vbCrLf & " and g.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " and b.ac_code = g.ac_code"
        Str = Str & vbCrLf & " Order By 1"

        ' Appending ,2 through ,6 after Order By 1 sorts the whole union by account code and then
        ' by the five project columns.
        For J = 1 To 5 '累计
            Str = Str + vbCrLf & "," & CStr(J + 1)
        Next
        Return CurrentTransfer.TranData(Str)
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps a column in the null-default expression that SQLOperator.GetSQLIsNull gives for
        ' the set's DBType. A NULL period column then counts as the default, which is 0 unless
        ' another value is passed.
        N2Z = SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)
    End Function

    '是否旧版本结构
    Private Function A3_IsOldVer() As Boolean
        ' Counts the gl_projtr rows with tr_id 0 in the set's table and answers True when the
        ' result table has any row.
        Dim Str As String
        Dim rs As DataTable = Nothing
        '旧版本 : tr_id = 0 and trn_id = 0
        Str = "select count(*)  from " & fn_TBName("gl_projtr", "") & " where tr_id=0"
        CurrentRowItem.ItemConn.CommandText = Str
        rs = CurrentRowItem.ItemConn.GetDataTable
        If rs.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    '完整期初(包括科目简历)
    Protected Overrides Function TransferBalanceFull() As Boolean
        ' Sends one query per period from BegPeriod to EndPeriod. Each query lists every ledger
        ' account with its signed opening for that period and the period's own debit and credit.
        ' The first TranData call that fails stops the loop and makes the method return False.
        Dim bReturn As Boolean = False
        Dim I As Integer, J As Integer, Str As String = ""

        For J = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            Str = "SELECT b.ac_code " + AppendColName("Code")
            ' The period number is written into the SQL as a literal, because each query covers a
            ' single period.
            Str = Str & vbCrLf & "," & J & AppendColName("IntPeriod")
            Dim bufapdebit As String  '期初余额
            Dim bufapbj As String       '本期借方
            Dim bufapbd As String       '本期贷方
            bufapdebit = ""
            bufapbj = ""
            bufapbd = ""
            ' Periods from 1 up to J-1 are added. For J = 1 nothing is added,
            ' and the opening is the stored base figure alone.
            For I = 1 To J - 1    '期初余额
                bufapdebit = bufapdebit + " + " + N2Z("b.de_ap" + Format(I, "00"), "0") + " - " + N2Z("b.cr_ap" + Format(I, "00"), "0")
            Next
            ' Debit and credit are the period's own columns, for example de_ap03 and cr_ap03 for
            ' period 3, and they are not multiplied by the sign.
            bufapbj = N2Z("b.de_ap" + Format(J, "00"), "0")
            bufapbd = N2Z("b.cr_ap" + Format(J, "00"), "0")
            ' The opening uses the same formula as the account branch of TransferBalance, applied
            ' per row with J in place of BegPeriod, so for J equal to BegPeriod a single gl_acco
            ' row gives the same figure.
            Str = Str & vbCrLf & ",(" + N2Z("b.bf_bala", "0") + " + " + N2Z("b.de_sum", "0") & " - " + N2Z("b.cr_sum", "0") + bufapdebit + ")" & vbCrLf & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") + AppendColName("BegBal")

            Str = Str & vbCrLf & " ,0 " + AppendColName("BegQty")
            Str = Str & vbCrLf & ",(" & bufapbj & ")" + AppendColName("DebitBal")
            Str = Str & vbCrLf & ",(" & bufapbd & ")" + AppendColName("CreditBal")
            Str = Str & vbCrLf & ",0" + AppendColName("DebitQty")
            Str = Str & vbCrLf & ",0" + AppendColName("CreditQty")
            Str = Str & vbCrLf & " From " & fn_TBName("gl_acco", "b")
            Str = Str & vbCrLf & " ," & fn_TBName("fg_acco", "g")
            Str = Str & vbCrLf & " where b.ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " and b.uyear = '" & CurrentRowItem.Year & "'"
            Str = Str & vbCrLf & " and g.ocode = '" & CurrentRowItem.Code & "'"
            Str = Str & vbCrLf & " and b.ac_code = g.ac_code"
            Str = Str & vbCrLf & " Order by 1 "
            If Not CurrentTransfer.TranData(Str) Then Return False
        Next
        bReturn = True
        Return bReturn
    End Function

    '凭证
    Protected Overrides Function TransferVoucher() As Boolean
        ' Unions one select per period over the tables gl_trn01, gl_trn02 and so on, tagging each
        ' row with its period. Each voucher line is outer-joined to its gl_projtr split rows on id
        ' and open_num, so a line without splits gives one row and a split line gives one row per
        ' split.
        Dim i As Integer, Str As String = ""
        For I = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If I > CurrentRowItem.BegPeriod Then
                Str = Str & vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            End If
            Str = Str & vbCrLf & " Select null" + AppendColName("Flag")
            Str = Str & vbCrLf & ",a.tr_date" + AppendColName("MakeDate")
            Str = Str & vbCrLf & "," & I & AppendColName("IntPeriod")
            ' The voucher group name is looked up by type code in gl_trtype; when there is no
            ' match it is NULL.
            Str = Str & vbCrLf & ",(select type_name from " & fn_TBName("gl_trtype", "") & " Where type_code = a.tr_type) " + AppendColName("VchGroup")
            Str = Str & vbCrLf & ",a.tr_num" + AppendColName("GroupNum")
            Str = Str & vbCrLf & ",a.tr_bills" + AppendColName("AttachmentCount")
            Str = Str & vbCrLf & ",a.ac_code" + AppendColName("AcctCode")
            ' When no split row matched, p.trn_id is NULL and the line's own auxiliary codes and
            ' note are used; otherwise the split row's values are used.
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_custom", "p.tr_custom") + AppendColName("ProjCode1")
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor") + AppendColName("ProjCode2")
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi") + AppendColName("ProjCode3")
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_dept", "p.tr_dept") + AppendColName("ProjCode4")
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_proj", "p.tr_proj") + AppendColName("ProjCode5")
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_note", "p.tr_note") + AppendColName("Summary")

            ' A line whose debit is 0 sends 0. Otherwise the split debit is used, with a fallback
            ' to the line debit when there is no split or the split debit is 0. For example, a
            ' line of 500 split into 200 and 300 gives two rows, of 200 and 300.
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_de=0", "a.tr_de", "p.tr_de")) + AppendColName("DebitBal")
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_cr=0", "a.tr_cr", "p.tr_cr")) + AppendColName("CreditBal")
            ' The quantity goes to a side only when that side's amount is neither null nor zero.
            ' Both sides take the same split quantity, falling back to the line quantity.
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de is null or a.tr_de=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) + AppendColName("DebitQty")
            Str = Str & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr is null or a.tr_cr=0", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) + AppendColName("CreditQty")

            Str = Str & vbCrLf & ",a.producer" + AppendColName("MakeUser")
            ' The line id and the split id come last, as columns 19 and 20, so that the sort below
            ' can use them.
            Str = Str & vbCrLf & ",a.id,p.id "
            ' Format(I, "00") picks the table for the period; for example, period 3 reads
            ' gl_trn03.
            Str = Str & vbCrLf & " From " & fn_TBName("gl_trn" + Format(I, "00"), "a")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.MSSQL Then
                ' On SQL Server the split rows are first limited to those whose tr_proj is an
                ' fg_item of this set with a class other than 'CashFlow'. A split with no matching
                ' fg_item fails that test too, because a comparison with NULL is not true.
                Str = Str & vbCrLf & " left join (select gl_projtr.* from gl_projtr left join fg_item on gl_projtr.tr_proj=fg_item.proj_code where fg_item.projclass<>'CashFlow' and fg_item.ocode='" & CurrentRowItem.Code & "') p "
                Str = Str & vbCrLf & " on p.trn_id = a.id"
                Str = Str & vbCrLf & " and p.open_num = a.open_num"
                Str = Str & vbCrLf & " where a.ocode = '" & CurrentRowItem.Code & "'"
                Str = Str & vbCrLf & " and a.uyear = '" & CurrentRowItem.Year & "'"
            Else
                ' Other databases list gl_projtr in the FROM clause and mark the outer join in the
                ' WHERE clause: (+) on Oracle and *= elsewhere. Every gl_trn row of the set and
                ' year is kept, and no project-class filter is applied on this path.
                Str = Str & vbCrLf & ", " & fn_TBName("gl_projtr", "p")
                Str = Str & vbCrLf & " where a.ocode = '" & CurrentRowItem.Code & "'"
                Str = Str & vbCrLf & " and a.uyear = '" & CurrentRowItem.Year & "'"
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    Str = Str & vbCrLf & " and a.id=p.trn_id(+)"
                    Str = Str & vbCrLf & " and a.open_num= p.open_num(+) "
                Else
                    Str = Str & vbCrLf & " and a.id*=p.trn_id"
                    Str = Str & vbCrLf & " and a.open_num *= p.open_num"
                End If
            End If
        Next

        ' The order by follows the last branch and sorts the whole union. With the two numbers
        ' appended below it reads 2,4,5,19,20: date, group name, group number, line id and split
        ' id.
        Str = Str + vbCrLf & " Order by 2,4,5"

        Str = Str & vbCrLf & "," & CStr(19)
        Str = Str & vbCrLf & "," & CStr(20)

        Return CurrentTransfer.TranData(Str)
    End Function

    '库存分类
    Protected Overrides Function TransferICCate() As Boolean
        Dim Str As String = ""
        ' Item classes are sent as a flat list of level-1 leaves with no parent. Like item types,
        ' items and business types, they are read without a filter on the set code.
        Str = "SELECT prdclass" + AppendColName("ICCode")
        Str = Str & vbCrLf & ",prdname" + AppendColName("ICName")
        Str = Str & vbCrLf & ",''" + AppendColName("ICParent")
        Str = Str & vbCrLf & ",1" + AppendColName("ICLevel")
        Str = Str & vbCrLf & ",1" + AppendColName("ICIsDetail")
        Str = Str & vbCrLf & " From " & fn_TBName("prdclass", "")
        Str = Str & vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(Str)
    End Function

    '库存类别
    Protected Overrides Function TransferICType() As Boolean
        Dim Str As String = ""
        Str = ""
        Str = "SELECT itemtype" + AppendColName("ICTypeCode")
        Str = Str & vbCrLf & ",typename" + AppendColName("ICTypeName")
        Str = Str & vbCrLf & " From " & fn_TBName("itemtype", "")
        Str = Str & vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(Str)
    End Function

    '库存产品
    Protected Overrides Function TransferICItem() As Boolean
        Dim Str As String = ""
        Str = "SELECT i.itemno" + AppendColName("ICItemCode")
        Str = Str & vbCrLf & ",i.itemname" + AppendColName("ICItemName")
        Str = Str & vbCrLf & ",i.prdclass" + AppendColName("ICCateCode")
        Str = Str & vbCrLf & ",i.itemtype" + AppendColName("ICTypeCode")
        Str = Str & vbCrLf & ",i.descript" + AppendColName("ICItemModel")
        ' The unit name comes from msunit by code through a correlated subquery; an item whose
        ' unit has no msunit row gets NULL.
        Str = Str & vbCrLf & ",(select msname from " & fn_TBName("msunit", "") & " where msunit=i.msunit)" + AppendColName("ICItemUnit")
        Str = Str & vbCrLf & ",i.planprc" + AppendColName("PlanPrice")
        Str = Str & vbCrLf & ",0" + AppendColName("SalePrice")
        Str = Str & vbCrLf & ",0" + AppendColName("BuyPrice")
        ' primtdno is mapped to PriceFlag: 1 and 2 keep their value, 4 to 7 become 3 to 6, and any
        ' other value, including 3 and NULL, becomes 2.
        Str = Str & vbCrLf & ",case "
        Str = Str & vbCrLf & " when primtdno = 1 then 1"
        Str = Str & vbCrLf & " when primtdno = 2 then 2"
        Str = Str & vbCrLf & " when primtdno = 4 then 3"
        Str = Str & vbCrLf & " when primtdno = 5 then 4"
        Str = Str & vbCrLf & " when primtdno = 6 then 5"
        Str = Str & vbCrLf & " when primtdno = 7 then 6"
        Str = Str & vbCrLf & " else 2 "
        Str = Str & vbCrLf & " end" + AppendColName("PriceFlag")
        Str = Str & vbCrLf & " FROM " & fn_TBName("itemdata", "i")
        Str = Str & vbCrLf & " Order by 1 "
        Return CurrentTransfer.TranData(Str)
    End Function

    '库存仓库
    Protected Overrides Function TransferICStock() As Boolean
        Dim Str As String = ""
        Str = "SELECT warehouse" + AppendColName("ICStockCode")
        Str = Str & vbCrLf & ",whname" + AppendColName("ICStockName")
        Str = Str & vbCrLf & " FROM " & fn_TBName("warehouse", "")
        ' Only warehouses with whtype above 0 that belong to the set are sent; TransferICBal
        ' applies the same test.
        Str = Str & vbCrLf & " where whtype > 0"
        Str = Str & vbCrLf & " and ocode='" & CurrentRowItem.Code & "'"
        Str = Str & vbCrLf & " Order by 1"
        Return CurrentTransfer.TranData(Str)
    End Function

    '库存业务
    Protected Overrides Function TransferICBussType() As Boolean
        Dim Str As String = ""
        Str = "Select transtype" + AppendColName("ICBussCode")
        Str = Str & vbCrLf & ",transname" + AppendColName("ICBussName")
        ' transqual 1 gives flag 0, and any other value, including NULL, gives 1.
        Str = Str & vbCrLf & ",case "
        Str = Str & vbCrLf & "   when transqual = 1 then 0"
        Str = Str & vbCrLf & "   else 1"
        Str = Str & vbCrLf & " end" + AppendColName("ICBussTypeFlag")
        Str = Str & vbCrLf & " from " & fn_TBName("transtype")
        Str = Str & vbCrLf & " order by 1"
        Return CurrentTransfer.TranData(Str)
    End Function

    '库存余额
    Protected Overrides Function TransferICBal() As Boolean
        Dim I As Integer, Str As String = ""
        For I = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If I > CurrentRowItem.BegPeriod Then
                Str = Str & vbCrLf & vbCrLf & " union all " & vbCrLf
            End If

            Str = Str + vbCrLf & " SELECT " & I & AppendColName("ICBalPeriod")
            Str = Str + vbCrLf & ",b.itemno" + AppendColName("ICItemCode")
            Str = Str + vbCrLf & ",sum(case when b.accper < " & I & " then " & N2Z("b.inqty", "0") & " else 0 end)"
            Str = Str + vbCrLf & "-sum(case when b.accper < " & I & " then " & N2Z("b.outqty", "0") & " else 0 end)" + AppendColName("ICBegQty")
            Str = Str + vbCrLf & ",sum(case when b.accper < " & I & " then " & N2Z("b.incost", "0") & " else 0 end)"
            Str = Str + vbCrLf & "-sum(case when b.accper < " & I & " then " & N2Z("b.outcost", "0") & " else 0 end)" + AppendColName("ICBegBal")
            ' The cumulative receipt and issue columns are always sent as 0.
            Str = Str + vbCrLf & ",0" + AppendColName("ICSumRecQty")
            Str = Str + vbCrLf & ",0" + AppendColName("ICSumRecBal")
            Str = Str + vbCrLf & ",0" + AppendColName("ICSumSendQty")
            Str = Str + vbCrLf & ",0" + AppendColName("ICSumSendBal")
            Str = Str + vbCrLf & ",sum(case when b.accper = " & I & " then " & N2Z("b.inqty", "0") & "   else 0 end)" + AppendColName("ICRecQty")
            Str = Str + vbCrLf & ",sum(case when b.accper = " & I & " then " & N2Z("b.incost", "0") & "  else 0 end)" + AppendColName("ICRecBal")
            Str = Str + vbCrLf & ",sum(case when b.accper = " & I & " then " & N2Z("b.outqty", "0") & "  else 0 end)" + AppendColName("ICSendQty")
            Str = Str + vbCrLf & ",sum(case when b.accper = " & I & " then " & N2Z("b.outcost", "0") & " else 0 end)" + AppendColName("ICSendBal")
            Str = Str + vbCrLf & ",sum(" & N2Z("b.inqty", "0") & " - " & N2Z("b.outqty", "0") & ")" + AppendColName("ICEndQty")
            Str = Str + vbCrLf & ",sum(" & N2Z("b.incost", "0") & "- " & N2Z("b.outcost", "0") & ")" + AppendColName("ICEndBal")

            '差异
            Str = Str + vbCrLf & ",sum(case when i.primtdno= 1 and b.accper < " & I & " then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") - (" & N2Z("b.outcost", "0") & " - " & N2Z("b.outplncost", "0") & ") else 0 end)" + AppendColName("ICBegDiff")
            ' The variance columns count only items with primtdno 1. Receipts add incost minus
            ' inplncost and issues subtract outcost minus outplncost, split by period in the same
            ' way as the amount columns. The cumulative variance columns stay 0.
            Str = Str + vbCrLf & ",0" + AppendColName("ICSumRecDiff")
            Str = Str + vbCrLf & ",0" + AppendColName("ICSumSendDiff")
            Str = Str + vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & I & " then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") else 0 end)" + AppendColName("ICRecDiff")
            Str = Str + vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & I & " then (" & N2Z("b.outcost", "0") & "- " & N2Z("b.outplncost", "0") & ") else 0 end)" + AppendColName("ICSendDiff")
            Str = Str + vbCrLf & ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") - (" & N2Z("b.outcost", "0") & " - " & N2Z("b.outplncost", "0") & ") else 0 end)" + AppendColName("ICEndDiff")
            Str = Str + vbCrLf & " FROM " & fn_TBName("ec_invtory", "b")
            Str = Str + vbCrLf & "," & fn_TBName("itemdata", "i")
            Str = Str + vbCrLf & "," & fn_TBName("warehouse", "w")
            ' The set is fixed through the warehouse join on w.ocode; ec_invtory itself is not
            ' filtered by set code.
            Str = Str + vbCrLf & " where b.uyear ='" & CurrentRowItem.Year & "'"
            Str = Str + vbCrLf & " and b.accper <= " & I
            Str = Str + vbCrLf & " and b.itemno = i.itemno"
            Str = Str + vbCrLf & " and b.warehouse = w.warehouse"
            Str = Str + vbCrLf & " and w.whtype >0 "
            Str = Str + vbCrLf & " and w.ocode='" & CurrentRowItem.Code & "'"
            ' Grouping by item alone merges all qualifying warehouses into one row per item and
            ' period.
            Str = Str + vbCrLf & " group by b.itemno"
        Next
        Str = Str + vbCrLf & " ORDER BY 1,2"
        Return CurrentTransfer.TranData(Str)
    End Function

    '库存出入库
    Protected Overrides Function TransferICList() As Boolean
        Dim Str As String = ""
        ' Sends one row per bill line of the set and year whose head period lies between BegPeriod
        ' and EndPeriod, joining head, body and item on transid and itemno.
        Str = "SELECT NULL" + AppendColName("ICListID")
        Str = Str + vbCrLf & ",m.transno" + AppendColName("ICTypeCode")
        Str = Str + vbCrLf & ",m.billno" + AppendColName("ICListNo")
        Str = Str + vbCrLf & ",m.transdt" + AppendColName("ICListDate")
        Str = Str + vbCrLf & ",m.warehouse" + AppendColName("ICStockCode")
        Str = Str + vbCrLf & ",'' " + AppendColName("ICSendStockCode")
        ' The counterparty name is looked up in enterprise by compno; when there is no match it is
        ' NULL.
        Str = Str + vbCrLf & ",(select compname from " & fn_TBName("enterprise", "") & " where compno = m.compno )" + AppendColName("ICCustomName")
        Str = Str + vbCrLf & ",b.itemno" + AppendColName("ICItemCode")
        Str = Str + vbCrLf & ",b.prc" + AppendColName("ICPrice")
        Str = Str + vbCrLf & ",b.qty" + AppendColName("ICQty")
        Str = Str + vbCrLf & ",b.mony" + AppendColName("ICAmount")
        Str = Str + vbCrLf & ",i.planprc" + AppendColName("ICPlanPrice")
        Str = Str + vbCrLf & ",b.plnmony" + AppendColName("ICPlanAmount")
        Str = Str + vbCrLf & ",m.descript" + AppendColName("ICSummary")
        Str = Str + vbCrLf & ",m.filinpsn" + AppendColName("ICMaker")
        Str = Str + vbCrLf & ",b.lineid"
        Str = Str + vbCrLf & " FROM " & fn_TBName("ec_billhead", "m")
        Str = Str + vbCrLf & "," & fn_TBName("ec_billbody", "b")
        Str = Str + vbCrLf & "," & fn_TBName("itemdata", "i")
        Str = Str + vbCrLf & " where m.ocode = '" & CurrentRowItem.Code & "'"
        Str = Str + vbCrLf & " and m.uyear = '" & CurrentRowItem.Year & "'"
        Str = Str + vbCrLf & " and m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        Str = Str + vbCrLf & " and m.transid = b.transid"
        Str = Str + vbCrLf & " and b.itemno = i.itemno"
        ' Column 1 is NULL on every row, so lineid, which is column 16, decides the order.
        Str = Str + vbCrLf & " Order By 1,16"
        Return CurrentTransfer.TranData(Str)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        ' Hands TranData an empty query text and returns its result.
        Dim Str As String = ""
        Return CurrentTransfer.TranData(Str)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        ' Passes TranData an empty query text, as the purchase hook does.
        Dim Str As String = ""
        Return CurrentTransfer.TranData(Str)
    End Function

    '人员工资
    Protected Overrides Function TransferWage() As Boolean
        ' The wage hook also sends an empty query text.
        Dim Str As String = ""
        Return CurrentTransfer.TranData(Str)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        ' The fixed-asset category hook sends an empty query text.
        Dim Str As String = ""
        Return CurrentTransfer.TranData(Str)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        ' The fixed-asset card hook sends an empty query text.
        Dim Str As String = ""
        Return CurrentTransfer.TranData(Str)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        ' The depreciation hook sends an empty query text, like the other fixed-asset hooks.
        Dim Str As String = ""
        Return CurrentTransfer.TranData(Str)
    End Function

End Class
