' Collects ledger lists, years, periods, master data, balances, vouchers and inventory figures
' from a ledger database and passes each set on as a SQL query to the inherited transfer object.
' Initial registers the tables each check number needs. InstallResults finds the installed client
' through the registry and Database.ini and builds a "server|DbCate" parameter, which AutoGet
' splits into the database type and, for DbCate.I6, the database name. GetAccounts turns the
' chosen loader's ledger table into FinRowItem entries, each with its own connection and the
' ExpPara keys DBType and Database. The Transfer methods build SQL against CurrentRowItem and hand
' it to CurrentTransfer.TranData, while fn_TBName and N2Z read those same ExpPara keys, so table
' qualifiers and null handling follow each item's database type.
Imports System.IO
Imports Microsoft.Win32

Imports Core
Imports Extend
Imports Std

''' <summary>
''' Implements the LibFinCollect hooks for one ledger system. Every Transfer method builds its SQL
''' as one string and returns the Boolean of CurrentTransfer.TranData; AppendColName supplies the
''' output column name after each expression that is named.
''' </summary>
Public Class Grandi6Oracle
    Inherits LibFinCollect

    ''' <summary>
    ''' Schema prefix that fn_TBName puts before table names on Oracle. OnLoadAcct sets it to NGSoft
    ''' for its catalogue query and clears it straight after, so at all other times it is empty and
    ''' fn_TBName takes the schema from CurrentRowItem.ExpPara("Database") instead.
    ''' </summary>
    Dim m_DBName As String

    ''' <summary>
    ''' Fixes the default database type to Oracle and fills the two checker lists with (number,
    ''' table) pairs. A number may be added several times, once per table, and a table may sit under
    ''' several numbers; fg_acco, for instance, is registered under 104, 105 and 110. AutoGet also
    ''' assigns DataBaseType, from its parameter.
    ''' </summary>
    Protected Overrides Sub Initial()
        ''key:的意思，例如key:110的话，表示帐套存在的标志就是fg_acco是否存在
        ''value idx :的意思，例如value:gl_trn02的话，04表示第二个月需要去读取第4个字符

        '综合账表：账套检测-依据  ngyeardb，期间检测-依据 accper
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.oracle

        'CheckService 只需要登记额外的表，如：财务服务的客户表，供应商表，员工表，部门表，项目表
        '财务服务
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "fg_acco"))
        ' Number 105 lists fg_acco and the balance tables cu_total, ve_total, gl_indi, gl_dept and
        ' gl_proj that TransferBalance unions, together with gl_quan.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_indi"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_proj"))
        ' Number 110 pairs fg_acco with gl_acco, the two tables TransferBalanceFull joins on ocode
        ' and ac_code.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_acco"))
        ' accper is the table GetYears, GetPeriods and TransferPeriod read, and OnLoadAcctMore
        ' searches for it to recognise a ledger database.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "accper"))
        ' Numbers 108 and 109 both list the five master tables that TransferProject and
        ' TransferProjectType read: customfile, supplyfile, employee, dept and fg_item.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "customfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "supplyfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "employee"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "fg_item"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "customfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "supplyfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "employee"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "fg_item"))
        ' The table is registered under its bare name gl_trn, while TransferVoucher reads one
        ' table per period, named gl_trn plus the two-digit period, e.g. gl_trn03.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_trn"))

        'IC
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "prdclass"))
        ' The tables under each IC number match those of one inventory query here: prdclass,
        ' itemtype, itemdata with msunit, warehouse, transtype, the ec_invtory, itemdata and
        ' warehouse trio of TransferICBal, and the bill tables with itemdata and enterprise of
        ' TransferICList.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "itemtype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "msunit"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "warehouse"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "transtype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ec_invtory"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "warehouse"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billhead"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ec_billbody"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "enterprise"))

    End Sub

    ''' <summary>
    ''' Expects the search parameter built by InstallResults, "&lt;server&gt;|&lt;DbCate value&gt;",
    ''' e.g. "NGSOFT|" followed by the numeric value of DbCate.I6. The second part becomes
    ''' DataBaseType through VB's implicit string conversion; only when it equals DbCate.I6 is the
    ''' first part copied to ConnectParamter.DataBase, where OnLoadDataFile falls back to it when
    ''' handed an empty name. An empty parameter returns at once and changes nothing; a parameter
    ''' without "|" has no second element, so arr(1) throws. Both paths return False.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim exitFlag As Boolean = False
        Dim arr As Object
        If CurrentSearchResult.Parameter = "" Then
            Return exitFlag
        End If
        arr = Split(CurrentSearchResult.Parameter, "|")
        CurrentMainConfig.DataBaseType = arr(1)
        If CLng(arr(1)) = DataProvider.DbCate.I6 Then
            CurrentMainConfig.ConnectParamter.DataBase = arr(0)
        End If

        exitFlag = False
        Return exitFlag
    End Function

    ''' <summary>
    ''' Produces at most one search entry, describing the locally installed client's database. The
    ''' Root folder comes from the registry, first under the client key and then under the
    ''' mid-server key, and Database.ini under Root\DBcnt names the vendor. Each vendor case appends
    ''' a display name and builds the "server|DbCate value" parameter that AutoGet later splits. If
    ''' Database.ini does not exist the list comes back empty, not Nothing.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim theReaults As List(Of SearchParameter) = Nothing
        Dim theRe As New List(Of SearchParameter)
        Dim sIniFile As String
        Dim sName As String = ""
        Dim sRoot As String = RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\NG\i6Client", "Root")
        Dim server As String
        Dim dbParam As String
        ' An empty Root from the first key sends the lookup to the second key. If both are empty,
        ' sIniFile becomes "\DBcnt\Database.ini", a path from the root of the current drive.
        If sRoot = "" Then
            sRoot = RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\NG\i6MidServer", "Root")
        End If
        sIniFile = sRoot & "\DBcnt\Database.ini"
        If File.Exists(sIniFile) Then
            sName = "i6-URP国际版"
            dbParam = ""
            ' Fullname is read as a section name: the MSS, SYB and ORA cases look up the
            ' ServerName key under the section it names.
            Dim sSupercat As String = FileOperator.ReadProFile(sIniFile, "Database", "Fullname")
            server = ""
            ' Only the first three upper-cased characters of Vendor decide the case, so a Vendor
            ' of "oracle" selects ORA.
            Select Case Left(UCase(FileOperator.ReadProFile(sIniFile, "Database", "Vendor")), 3)
                Case "ASA"
                    sName = sName & "@(" & Core.SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.I6) & ")"
                    ' The ASA case uses the fixed server name NGSOFT instead of reading
                    ' ServerName. That word travels through AutoGet into ConnectParamter.DataBase
                    ' and through GetAccounts into OnLoadDataFile, which treats it, in any letter
                    ' case, as the signal to list ledgers from the catalogue through OnLoadAcct.
                    server = "NGSOFT"
                    dbParam = server & "|" & DataProvider.DbCate.I6
                Case "MSS"
                    sName = sName & "@(" & Core.SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.sqlServer) & ")"
                    server = FileOperator.ReadProFile(sIniFile, sSupercat, "ServerName")
                    dbParam = server & "|" & DataProvider.DbCate.sqlServer
                Case "SYB"
                    sName = sName & "@(" & Core.SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.Sybase) & ")"
                    server = FileOperator.ReadProFile(sIniFile, sSupercat, "ServerName")
                    dbParam = server & "|" & DataProvider.DbCate.Sybase
                Case "ORA"
                    sName = sName & "@(" & Core.SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.oracle) & ")"
                    server = FileOperator.ReadProFile(sIniFile, sSupercat, "ServerName")
                    dbParam = server & "|" & DataProvider.DbCate.oracle
            End Select

            ' sName is set to a non-empty literal before the Select, so this test passes whenever
            ' the file exists; a Vendor outside the four cases still adds an entry, with the
            ' undecorated name and an empty parameter, which AutoGet then returns on without
            ' changes.
            If sName <> "" Then
                theRe.Add(New SearchParameter(sName, dbParam))
            End If
        End If

        theReaults = theRe
        Return theReaults
    End Function

    ''' <summary>
    ''' Lists the ledgers the user can pick. DbCate.I6 goes through OnLoadDataFile with the first
    ''' part of the search parameter; otherwise AccountLoadCate chooses between the catalogue query
    ''' in OnLoadAcct (OnlySearchMasterDB) and the database scan in OnLoadAcctMore. All three
    ''' loaders build a table with the same eight columns, which the loop below reads by name. When
    ''' the table is judged empty the function exits with Nothing, not an empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim theReaults As List(Of FinRowItem) = Nothing
        Dim theRe As New List(Of FinRowItem)
        Dim accTable As DataTable = Nothing
        ''Categray parameter=DBNO|DBType
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.I6 Then
            ' Split of an empty parameter gives one empty element, and OnLoadDataFile then falls
            ' back to ConnectParamter.DataBase.
            accTable = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
        ElseIf AccountLoadCate = StdEnum.LoadCate.OnlySearchMasterDB Then
            accTable = OnLoadAcct()
        Else
            accTable = OnLoadAcctMore()
        End If

        If Common.CheckEmpty(accTable) Then
            Exit Function
        End If
        Dim i As Integer
        Dim item As FinRowItem
        For i = 0 To accTable.Rows.Count - 1
            item = New FinRowItem
            item.Code = accTable.Rows(i).Item("ZtBh")
            item.Name = accTable.Rows(i).Item("ZtName")
            item.CompanyName = accTable.Rows(i).Item("DispName")
            ' fn_TBName reads Database as the Oracle schema, and N2Z and the SQLOperator calls
            ' read DBType, both from CurrentRowItem.ExpPara under these same keys.
            item.ExpPara.Add("DBType", accTable.Rows(i).Item("DBType"))
            item.ExpPara.Add("Database", accTable.Rows(i).Item("Database"))
            ' Each ledger gets its own provider built from the row's DBType, Database, ServerName,
            ' UID and PWD; GetYears and GetPeriods run their queries on CurrentRowItem.ItemConn,
            ' the property filled here.
            item.ItemConn = ConnectService.Instance.CreateProvider(accTable.Rows(i).Item("DBType"), accTable.Rows(i).Item("Database"), _
                                                   accTable.Rows(i).Item("ServerName"), accTable.Rows(i).Item("UID"), accTable.Rows(i).Item("PWD"))
            theRe.Add(item)
        Next
        theReaults = theRe
        Return theReaults
    End Function
    ''' <summary>
    ''' Builds the ledger table for the DbCate.I6 route. The name NGSOFT, in any letter case, hands
    ''' over to OnLoadAcct and returns its table; any other name yields one row. Example: an
    ''' existing file C:\Data\Acc01.db gives code, name and display name Acc01 and the full path as
    ''' both Database and ServerName, while a name that is not an existing file is used unchanged in
    ''' all five of those fields. User and password come from ConnectParamter.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtAA As New DataTable
        OnLoadDataFile = Nothing
        Dim itable As New DataTable
        itable.TableName = "FileData"
        itable.Columns.Add("ZtBh")
        itable.Columns.Add("ZtName")
        itable.Columns.Add("Database")
        itable.Columns.Add("ServerName")
        itable.Columns.Add("DBType")
        ' Columns.Add without a type creates String columns; DBType is retyped before any row is
        ' added, since a DataColumn's type cannot be changed once it holds data.
        itable.Columns("DBType").DataType = GetType(DbType)
        itable.Columns.Add("UID")
        itable.Columns.Add("PWD")
        itable.Columns.Add("DispName")


        ' An empty name falls back to ConnectParamter.DataBase, which AutoGet fills for DbCate.I6.
        If sFile = "" Then sFile = CurrentMainConfig.ConnectParamter.DataBase
        If UCase(sFile) = "NGSOFT" Then
            OnLoadDataFile = OnLoadAcct()
            Exit Function
        Else
            If File.Exists(sFile) Then
                Dim ar As DataRow = itable.NewRow()
                ar("ZtBh") = FileOperator.GetFileNameWOExt(sFile)
                ar("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                ar("ServerName") = sFile
                ar("Database") = sFile
                ' DBType takes the configured DataBaseType, so a file row carries whatever type
                ' AutoGet set rather than a fixed one.
                ar("DBType") = CurrentMainConfig.DataBaseType
                ar("UID") = CurrentMainConfig.ConnectParamter.User
                ar("PWD") = CurrentMainConfig.ConnectParamter.Password
                ar("DispName") = FileOperator.GetFileNameWOExt(sFile)
                itable.Rows.Add(ar)
            Else
                Dim ar As DataRow = itable.NewRow()
                ar("ZtBh") = sFile
                ar("ZtName") = sFile
                ar("ServerName") = sFile
                ar("Database") = sFile
                ar("DBType") = CurrentMainConfig.DataBaseType
                ar("UID") = CurrentMainConfig.ConnectParamter.User
                ar("PWD") = CurrentMainConfig.ConnectParamter.Password
                ar("DispName") = sFile
                itable.Rows.Add(ar)
            End If

            Return itable
        End If
    End Function
    ''' <summary>
    ''' Finds ledgers by scanning the server for databases, or Oracle schemas, that hold a table
    ''' named accper. SQL Server and Sybase: list the non-system databases from master, then probe
    ''' each one's sysobjects in a single UNION ALL query. Oracle: list the distinct owners of an
    ''' ACCPER table. Every name found becomes one row whose code, name, Database and display name
    ''' are that name, with server and credentials from ConnectParamter. No hits show an information
    ''' message and return the empty table.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim arr As New ArrayList
        Dim itable As New DataTable
        Dim accper As String
        Dim idbtable As DataTable
        Dim idt As New DataTable
        Dim sqlstr As String = ""
        itable.TableName = "AcctMoreData"

        itable.Columns.Add("ZtBh")
        itable.Columns.Add("ZtName")
        itable.Columns.Add("Database")
        itable.Columns.Add("ServerName")
        itable.Columns.Add("DBType")
        itable.Columns("DBType").DataType = GetType(DbType)
        itable.Columns.Add("UID")
        itable.Columns.Add("PWD")
        itable.Columns.Add("DispName")

        accper = ""
        ' The empty table is made the return value before any query, so the early Exit Function,
        ' taken when there are no databases to probe, returns it instead of Nothing.
        OnLoadAcctMore = itable
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.sqlServer Or CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            sqlstr = " Select name "
            sqlstr = sqlstr & " from sysdatabases "
            ' System databases are excluded by upper-cased name, so the match does not depend on
            ' their letter case.
            sqlstr = sqlstr + " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sqlstr = sqlstr + " Order by name "
            CurrentMainConfig.MainConn.CommandText = sqlstr
            idt = CurrentMainConfig.MainConn.GetDataTable()

            sqlstr = ""
            ' Example: databases ACC1 and ACC2 give select 'ACC1' n1 from [ACC1].dbo.sysobjects
            ' where upper(name)='ACCPER' and type='U', union all the same for ACC2, order by 1; a
            ' database appears once for each user table named accper it holds, and not at all if
            ' it has none.
            For i As Integer = 0 To idt.Rows.Count - 1
                If sqlstr <> "" Then
                    sqlstr = sqlstr & vbCrLf & " union all "
                End If
                sqlstr = sqlstr + " select '" & Common.FormatValue(idt.Rows(i)(0)) & "' n1"
                ' The name is also used as a bracketed three-part qualifier, so each branch reads
                ' that database's own catalogue over the master connection.
                sqlstr = sqlstr + " from [" & Common.FormatValue(idt.Rows(i)(0)) & "].dbo.sysobjects "
                sqlstr = sqlstr + " where upper(name) ='ACCPER' and type ='U'"

            Next
            If sqlstr <> "" Then
                sqlstr = sqlstr + " order by 1"
            End If
            ''计算明细部分帐套
            If sqlstr = "" Then Exit Function

        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.oracle Then
            ' The Oracle provider is created with master as its database argument; the owner query
            ' reads SYS.ALL_TABLES, so it lists only tables this login can see.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.oracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            sqlstr = " select distinct OWNER "
            sqlstr = sqlstr + " from SYS.ALL_TABLES"
            sqlstr = sqlstr + " where upper(TABLE_NAME) ='ACCPER'"
            sqlstr = sqlstr + " order by OWNER "
            CurrentMainConfig.MainConn.CommandText = sqlstr
            idbtable = CurrentMainConfig.MainConn.GetDataTable()
        End If
        ' Runs whatever sqlstr now holds: for SQL Server and Sybase, the per-database probe; for
        ' Oracle, the owner query a second time, whose result replaces idbtable.
        CurrentMainConfig.MainConn.CommandText = sqlstr
        idbtable = CurrentMainConfig.MainConn.GetDataTable()
        If idbtable.Rows.Count > 0 Then
            For idx As Integer = 0 To idbtable.Rows.Count - 1
                Dim ar As DataRow = itable.NewRow()
                ' Column 0 is the database name or the owner, which becomes Database and therefore
                ' the schema fn_TBName puts before each table on Oracle.
                ar("ZtBh") = idbtable.Rows(idx).Item(0)
                ar("ZtName") = idbtable.Rows(idx).Item(0)
                ar("ServerName") = CurrentMainConfig.ConnectParamter.Server
                ar("Database") = idbtable.Rows(idx).Item(0)
                ar("DBType") = CurrentMainConfig.DataBaseType
                ar("UID") = CurrentMainConfig.ConnectParamter.User
                ar("PWD") = CurrentMainConfig.ConnectParamter.Password
                ar("DispName") = idbtable.Rows(idx).Item(0)
                itable.Rows.Add(ar)
            Next
        Else
            Common.MsgBox("无新中大帐套！", MsgBoxStyle.Information, "")
        End If
        Return itable
    End Function
    ''' <summary>
    ''' Lists ledgers from the catalogue database rather than by scanning: ngusers joined to
    ''' ngyeardb on ucode, so a ledger with no year row in ngyeardb is left out. MainConn is set to
    ''' a provider for that database on the configured server. Each non-blank ucode gives one row
    ''' with ZtBh = ucode, ZtName and DispName = uname and Database = dbname. It is Public and is
    ''' also reached from OnLoadDataFile for the NGSOFT name.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim xCorpTable As New DataTable
        Dim dTable As DataTable = Nothing
        Dim ZtBh As String, ZtName As String, Database As String
        Dim strSQL As String
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.oracle Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.oracle, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        Else
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        End If
        ' Must run before any fn_TBName call. On Oracle the catalogue tables are read as
        ' "NGSoft.<table>"; elsewhere there is no prefix. m_DBName is assigned nowhere else.
        m_DBName = IIf(CurrentMainConfig.DataBaseType = DataProvider.DbCate.oracle, "NGSoft", "")
        strSQL = "SELECT distinct u.ucode"
        strSQL = strSQL + ",u.uname"
        strSQL = strSQL + ",u.dbname"
        strSQL = strSQL + " FROM " + fn_TBName("ngusers", "u")
        strSQL = strSQL + "," + fn_TBName("ngyeardb", "y")
        ' The join gives one row per ledger per year in ngyeardb, so a ledger would appear once for
        ' each year it has. DISTINCT removes these duplicates.
        strSQL = strSQL + " WHERE u.ucode = y.ucode "
        strSQL = strSQL + " ORDER BY u.ucode"
        CurrentMainConfig.MainConn.CommandText = strSQL
        dTable = CurrentMainConfig.MainConn.GetDataTable()
        ' Cleared straight after the query so that later fn_TBName calls go back to the current
        ' ledger's Database.
        m_DBName = ""

        xCorpTable.TableName = "CorpData"
        xCorpTable.Columns.Add("ZtBh")
        xCorpTable.Columns.Add("ZtName")
        xCorpTable.Columns.Add("Database")
        xCorpTable.Columns.Add("ServerName")
        xCorpTable.Columns.Add("DBType")
        xCorpTable.Columns("DBType").DataType = GetType(DbType)
        xCorpTable.Columns.Add("UID")
        xCorpTable.Columns.Add("PWD")
        xCorpTable.Columns.Add("DispName")

        ' Exit Function here returns Nothing, not the empty xCorpTable, because the function's
        ' value was never assigned.
        If Common.CheckEmpty(dTable) Then
            Exit Function
        Else
            '里面数据有重复的
            For i As Integer = 0 To dTable.Rows.Count - 1
                ' Rows with an empty ucode are skipped, so the table may hold fewer rows than the
                ' query returned.
                If Common.FormatValue(dTable.Rows(i)(0)) <> "" Then
                    ZtBh = Common.FormatValue(dTable.Rows(i)(0))
                    ZtName = Common.FormatValue(dTable.Rows(i)(1))
                    Database = Common.FormatValue(dTable.Rows(i)(2))
                    Dim ar As DataRow = xCorpTable.NewRow()
                    ar("ZtBh") = ZtBh
                    ar("ZtName") = ZtName
                    ' Every ledger shares the server and credentials of ConnectParamter; only
                    ' Database differs, taken from u.dbname.
                    ar("ServerName") = CurrentMainConfig.ConnectParamter.Server
                    ar("Database") = Database
                    ar("DBType") = CurrentMainConfig.DataBaseType
                    ar("UID") = CurrentMainConfig.ConnectParamter.User
                    ar("PWD") = CurrentMainConfig.ConnectParamter.Password
                    ar("DispName") = ZtName
                    xCorpTable.Rows.Add(ar)
                End If
            Next
        End If
        Return xCorpTable
    End Function

    ''' <param name="sTableName">表名</param>
    ''' <param name="sAliasName">别名</param>
    ''' <returns>查询语句中的表名子句</returns>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Oracle example: fn_TBName("ngusers", "u") gives "NGSoft.ngusers u" in the catalogue
        ' query; a ledger's tables take its database as the schema. On other databases it gives
        ' "ngusers u".
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.oracle Then
            ' A non-empty m_DBName takes precedence over the item's Database. The ExpPara branch
            ' reads CurrentRowItem, so on Oracle a ledger table name can only be built once a
            ' current item exists.
            If m_DBName = "" Then
                fn_TBName = CStr(CurrentRowItem.ExpPara("Database")) + "." + sTableName
            Else
                fn_TBName = m_DBName + "." + sTableName
            End If
        Else
            fn_TBName = sTableName
        End If
        ' An empty alias, as every non-join caller passes, adds nothing; otherwise the alias
        ' follows after one space, e.g. fg_acco g.
        If sAliasName <> "" Then fn_TBName = fn_TBName + " " + sAliasName
    End Function

    ''' <summary>
    ''' Returns an empty name; each ledger's display name already reaches FinRowItem.CompanyName
    ''' through DispName in GetAccounts.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' 取得会计期间年的列表
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        ' The query runs on the current ledger's ItemConn. When accper yields no year, Exit
        ' Function returns Nothing, not an empty list.
        Dim theReaults As List(Of Integer) = Nothing
        Dim theRe As New List(Of Integer)
        Dim i, intBegYear, intEndYear As Integer
        Dim sqlstr As String
        Dim dt As DataTable
        sqlstr = "select distinct uyear "
        sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("accper", "")
        ' Years are read as the range from the smallest to the largest stored year, gaps included.
        ' For example, 2019 and 2021 give 2019, 2020 and 2021. Oracle reads '' as NULL.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.oracle Then
            sqlstr = sqlstr + vbCrLf + " where uyear is not null"
        Else
            ' Elsewhere empty strings are filtered with <> ''; NULL uyear values drop out there
            ' too, because a comparison with NULL is never true.
            sqlstr = sqlstr + vbCrLf + " where uyear<>''"
        End If
        ' order by 1 puts the smallest year first and the largest last, which the two reads below
        ' depend on; with four-digit years the text and numeric orders agree.
        sqlstr = sqlstr + vbCrLf + " order by 1"
        CurrentRowItem.ItemConn.CommandText = sqlstr
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(dt) Then Exit Function
        ' Both ends are converted to Integer on assignment, so a uyear that is not numeric makes
        ' this conversion throw.
        intBegYear = dt.Rows(0)(0)
        intEndYear = dt.Rows(dt.Rows.Count - 1)(0)
        For i = intBegYear To intEndYear
            theRe.Add(i)
        Next
        theReaults = theRe
        Return theReaults
    End Function

    ''' <summary>
    ''' Returns the accper values stored for CurrentRowItem.BegYear, in accper order and as they
    ''' come from the table; unlike GetYears, gaps are not filled. An empty result returns Nothing.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim theReaults As List(Of Integer) = Nothing
        Dim sqlstr As String
        Dim dt As DataTable = Nothing
        Dim theRe As New List(Of Integer)
        sqlstr = "select accper "
        sqlstr = sqlstr + " from " + fn_TBName("accper", "")
        ' The year is quoted as text in the filter, as TransferPeriod does with Year.
        sqlstr = sqlstr + " where uyear= '" & CurrentRowItem.BegYear & "'"
        sqlstr = sqlstr + " order by accper"
        CurrentRowItem.ItemConn.CommandText = sqlstr
        dt = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(dt) Then Exit Function
        For i As Integer = 0 To dt.Rows.Count - 1
            theRe.Add(dt.Rows(i)(0))
        Next
        theReaults = theRe
        Return theReaults
    End Function

    ''' <summary>
    ''' Passes the SQL from the inherited GetDefineData to the transfer object unchanged.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' One row per period of CurrentRowItem.Year, with its number and begin and end dates, in
    ''' accper order. It filters on Year, while GetPeriods reads BegYear.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim theReaults As Boolean = False
        Dim strSQL As String = ""
        strSQL = "SELECT accper" + AppendColName("IntPeriod")
        strSQL = strSQL + vbCrLf + ",begindt" + AppendColName("StartPeriod")
        strSQL = strSQL + vbCrLf + ",enddt " + AppendColName("EndPeriod")

        strSQL = strSQL + vbCrLf + " FROM " + fn_TBName("accper", "")
        strSQL = strSQL + vbCrLf + " Where uyear = '" & CurrentRowItem.Year & "'"
        strSQL = strSQL + vbCrLf + " ORDER BY accper"

        theReaults = CurrentTransfer.TranData(strSQL)
        Return theReaults
    End Function
    ''' <summary>
    ''' Sends every auxiliary item of the current ledger as one flat list: customers (C), suppliers
    ''' (S), employees (E, named by lastname), departments (D) and fg_item projects (P). Each row
    ''' has an empty parent, level 1 and detail flag 1, so no hierarchy is passed on. Order by 1,2
    ''' sorts by type letter, then code.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sqlstr As String = ""
        sqlstr = sqlstr + vbCrLf + " SELECT 'C'" + AppendColName("ProjTypeCode")
        sqlstr = sqlstr + vbCrLf + ",compno" + AppendColName("ProjCode")
        sqlstr = sqlstr + vbCrLf + ",compname" + AppendColName("ProjName")
        sqlstr = sqlstr + vbCrLf + ",''" + AppendColName("ProjParentCode")
        sqlstr = sqlstr + vbCrLf + ",1" + AppendColName("ProjLevel")
        sqlstr = sqlstr + vbCrLf + ",1" + AppendColName("ProjIsDetail")
        sqlstr = sqlstr + vbCrLf + " FROM " + fn_TBName("customfile", "")
        sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " union all"
        ' Later branches carry no column names: UNION ALL takes them from the first SELECT, so
        ' each branch must keep the same six columns in the same order.
        sqlstr = sqlstr + vbCrLf + " SELECT 'S'"
        sqlstr = sqlstr + vbCrLf + ",compno"
        sqlstr = sqlstr + vbCrLf + ",compname"
        sqlstr = sqlstr + vbCrLf + ",''"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + " FROM " + fn_TBName("supplyfile", "")
        sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " union all"
        sqlstr = sqlstr + vbCrLf + " SELECT 'E'"
        sqlstr = sqlstr + vbCrLf + ",empno"
        sqlstr = sqlstr + vbCrLf + ",lastname"
        sqlstr = sqlstr + vbCrLf + ",''"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("employee", "")
        sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " union all"
        sqlstr = sqlstr + vbCrLf + " SELECT 'D'"
        sqlstr = sqlstr + vbCrLf + ",deptno"
        sqlstr = sqlstr + vbCrLf + ",deptname"
        sqlstr = sqlstr + vbCrLf + ",''"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("dept", "")
        sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " union all"
        sqlstr = sqlstr + vbCrLf + " SELECT 'P'"
        sqlstr = sqlstr + vbCrLf + ",proj_code"
        sqlstr = sqlstr + vbCrLf + ",proj_name"
        sqlstr = sqlstr + vbCrLf + ",''"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + ",1"
        sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("fg_item", "")
        sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " order by 1,2"
        Return CurrentTransfer.TranData(sqlstr)
    End Function
    ''' <summary>
    ''' Emits one row per dimension type that has at least one record for the ledger: DISTINCT on
    ''' two constants collapses a table's rows to a single pair, and a table with no matching rows
    ''' adds nothing. For example, a ledger with only customers and departments yields C and D. The
    ''' two branches differ only in label text, the DbCate.I6 branch using English labels. No
    ''' AppendColName is used, so the columns are known by position alone.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sqlstr As String = ""
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.I6 Then
            sqlstr = ""
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'C','Customer'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("customfile", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'S','Supplier'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("supplyfile", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'E','Employee'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("employee", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'D','Department'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("dept", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'P','Project'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("fg_item", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " order by 1"
        Else
            sqlstr = ""
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'C','客户核算'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("customfile", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'S','供应商核算'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("supplyfile", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'E','人员核算'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("employee", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'D','部门核算'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("dept", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " union all"
            sqlstr = sqlstr + vbCrLf + " SELECT distinct 'P','项目核算'"
            sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("fg_item", "")
            sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
            sqlstr = sqlstr + vbCrLf + " order by 1"
        End If
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    ''' <summary>
    ''' One row per fg_acco account of the ledger. After code and name come the first character of
    ''' the code, the balance sign (1 when ac_bala='1', else -1), the number of dimensions the
    ''' account tracks, and five columns holding C, S, E, D or P, or NULL, in that order. Example:
    ''' ac_char='3', ac_dept='1', ac_proj='0' gives a count of 2 and C, NULL, NULL, D, NULL. Because
    ''' ac_char holds one value per row, at most one of C, S and E is set, so the count never
    ''' exceeds 3.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sqlstr As String = ""
        sqlstr = "SELECT ac_code"
        sqlstr = sqlstr + vbCrLf + ",ac_name"
        sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "ac_code", 1, 1)
        sqlstr = sqlstr + vbCrLf + _
            "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_bala='1'", "1", "-1")
        sqlstr = sqlstr + vbCrLf + _
            "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "1", "0")
        ' The leading + joins this CASE to the previous one, so the five CASE terms form one
        ' summed column rather than five.
        sqlstr = sqlstr + vbCrLf + _
            "+" + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "1", "0")
        sqlstr = sqlstr + vbCrLf + _
            "+" + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "1", "0")
        sqlstr = sqlstr + vbCrLf + _
            "+" + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "1", "0")
        sqlstr = sqlstr + vbCrLf + _
            "+" + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "1", "0")
        sqlstr = sqlstr + vbCrLf + _
            "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='3'", "'C'", "NULL")
        sqlstr = sqlstr + vbCrLf + _
            "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='4'", "'S'", "NULL")
        sqlstr = sqlstr + vbCrLf + _
            "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_char='5'", "'E'", "NULL")
        sqlstr = sqlstr + vbCrLf + _
            "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_dept='1'", "'D'", "NULL")
        sqlstr = sqlstr + vbCrLf + _
            "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ac_proj='1'", "'P'", "NULL")

        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("fg_acco", "")
        sqlstr = sqlstr + vbCrLf + " where ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " Order by ac_code"
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    ''' <summary>
    ''' Sends the opening balance at the start of CurrentRowItem.BegPeriod, per account and per
    ''' auxiliary-balance row. The first branch sums gl_acco per account; the five union branches
    ''' add customer, supplier, individual, department and project balances, placing the code in
    ''' columns 2 to 6: compno in 2 for cu_total, compno in 3 for ve_total, indivi in 4, deptno in
    ''' 5, and for gl_proj deptno in 5 with proj_code in 6. Every amount is multiplied by the
    ''' account's sign from ac_bala.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sqlstr As String = ""
        sqlstr = "SELECT g.ac_code " + AppendColName("AcctCode")
        ' Five NULL placeholders, one per dimension column, each followed by its name; the union
        ' branches fill the matching position instead.
        For i As Integer = 1 To 5
            sqlstr = sqlstr + vbCrLf + ",NULL"
            Select Case i
                Case 1
                    sqlstr = sqlstr + vbCrLf + AppendColName("AcctProjTypeCode1")
                Case 2
                    sqlstr = sqlstr + vbCrLf + AppendColName("AcctProjTypeCode2")
                Case 3
                    sqlstr = sqlstr + vbCrLf + AppendColName("AcctProjTypeCode3")
                Case 4
                    sqlstr = sqlstr + vbCrLf + AppendColName("AcctProjTypeCode4")
                Case 5
                    sqlstr = sqlstr + vbCrLf + AppendColName("AcctProjTypeCode5")
            End Select
        Next
        Dim aa As String = ""
        ' Adds the movements of periods 1 to BegPeriod-1 onto the base terms. Example, BegPeriod =
        ' 3: bf_bala + de_sum - cr_sum + de_ap01 - cr_ap01 + de_ap02 - cr_ap02, every term wrapped
        ' by N2Z. For BegPeriod = 1 the loop does not run and only the three base terms remain.
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            aa = aa + " + " + N2Z("b.de_ap" + i.ToString("00")) + " - " + N2Z("b.cr_ap" + i.ToString("00"))
        Next
        sqlstr = sqlstr + vbCrLf + ",sum((" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") + aa + "))"
        sqlstr = sqlstr + vbCrLf + _
            " * " + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") + AppendColName("BegBal")
        sqlstr = sqlstr + vbCrLf + ",0" + AppendColName("BegQty")
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("fg_acco", "g")

        sqlstr = sqlstr + vbCrLf + " left join " + fn_TBName("gl_acco", "b")
        sqlstr = sqlstr + vbCrLf + " on b.ocode = g.ocode "
        ' Exact match: each fg_acco account takes only its own gl_acco rows, as in
        ' TransferBalanceFull.
        sqlstr = sqlstr + vbCrLf + " and b.ac_code = g.ac_code "
        sqlstr = sqlstr + vbCrLf + " where b.uyear = '" & CurrentRowItem.Year & "'"
        sqlstr = sqlstr + vbCrLf + " and g.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " group by g.ac_code,g.ac_bala"

        sqlstr = sqlstr + vbCrLf + vbCrLf + " union all" + vbCrLf
        sqlstr = sqlstr + vbCrLf + " SELECT b.ac_code "
        sqlstr = sqlstr + vbCrLf + ",b.compno,'','','',''"

        aa = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            ' Customer and supplier tables apply the same formula under other column names:
            ' baln_init, den_sum, crn_sum and den_apNN/crn_apNN.
            aa = aa + " + " + N2Z("b.den_ap" + Format(i, "00")) + " - " + N2Z("b.crn_ap" + Format(i, "00"))
        Next

        sqlstr = sqlstr + vbCrLf + ",(" + N2Z("b.baln_init") + " + " + N2Z("b.den_sum") + " - " + N2Z("b.crn_sum") + aa & ")"
        sqlstr = sqlstr + vbCrLf + _
            " * " + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")
        sqlstr = sqlstr + vbCrLf & ",0"
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("cu_total", "b")
        ' The comma join with fg_acco supplies the account's ac_bala sign for each customer row.
        sqlstr = sqlstr + vbCrLf + " ," + fn_TBName("fg_acco", "g")
        sqlstr = sqlstr + vbCrLf + " where b.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.uyear = '" & CurrentRowItem.Year & "'"
        sqlstr = sqlstr + vbCrLf + " and g.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.ac_code = g.ac_code"

        sqlstr = sqlstr + vbCrLf + vbCrLf + " union all" + vbCrLf
        sqlstr = sqlstr + vbCrLf + " SELECT b.ac_code "
        sqlstr = sqlstr + vbCrLf + ",'',b.compno,'','',''"

        aa = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            aa = aa + " + " + N2Z("b.den_ap" + Format(i, "00")) + " - " + N2Z("b.crn_ap" + Format(i, "00"))
        Next

        sqlstr = sqlstr + vbCrLf + ",(" + N2Z("b.baln_init") + " + " + N2Z("b.den_sum") + " - " + N2Z("b.crn_sum") & aa & ")"
        sqlstr = sqlstr + vbCrLf + " * " + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")

        sqlstr = sqlstr + vbCrLf + ",0"
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("ve_total", "b")
        sqlstr = sqlstr + vbCrLf + " ," + fn_TBName("fg_acco", "g")
        sqlstr = sqlstr + vbCrLf + " where b.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.uyear = '" & CurrentRowItem.Year & "'"
        sqlstr = sqlstr + vbCrLf + " and g.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.ac_code = g.ac_code"

        sqlstr = sqlstr + vbCrLf + vbCrLf + " union all" + vbCrLf
        sqlstr = sqlstr + vbCrLf + " SELECT b.ac_code "
        sqlstr = sqlstr + vbCrLf + ",'','',b.indivi,'',''"

        aa = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            aa = aa + " + " + N2Z("b.de_ap" + Format(i, "00")) + " - " + N2Z("b.cr_ap" + Format(i, "00"))
        Next

        sqlstr = sqlstr + vbCrLf + ",(" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") & aa & ")"
        sqlstr = sqlstr + vbCrLf + " * " + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")

        sqlstr = sqlstr + vbCrLf + ",0"
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("gl_indi", "b")
        sqlstr = sqlstr + vbCrLf + " ," + fn_TBName("fg_acco", "g")
        sqlstr = sqlstr + vbCrLf + " where b.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.uyear = '" & CurrentRowItem.Year & "'"
        sqlstr = sqlstr + vbCrLf + " and g.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.ac_code = g.ac_code"

        sqlstr = sqlstr + vbCrLf + vbCrLf + " union all" + vbCrLf
        sqlstr = sqlstr + vbCrLf + " SELECT b.ac_code "
        sqlstr = sqlstr + vbCrLf + ",'','','',b.deptno,''"

        aa = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            aa = aa + " + " + N2Z("b.de_ap" + Format(i, "00")) + " - " + N2Z("b.cr_ap" + Format(i, "00"))
        Next
        sqlstr = sqlstr + vbCrLf + ",(" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") & aa & ")"
        sqlstr = sqlstr + vbCrLf + _
        " * " + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")

        sqlstr = sqlstr + vbCrLf + ",0"
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("gl_dept", "b")
        sqlstr = sqlstr + vbCrLf + " ," + fn_TBName("fg_acco", "g")
        sqlstr = sqlstr + vbCrLf + " where b.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.uyear = '" & CurrentRowItem.Year & "'"
        sqlstr = sqlstr + vbCrLf + " and g.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.ac_code = g.ac_code"

        sqlstr = sqlstr + vbCrLf + vbCrLf + " union all" + vbCrLf
        sqlstr = sqlstr + vbCrLf + " SELECT b.ac_code "
        sqlstr = sqlstr + vbCrLf + ",'','','',b.deptno,b.proj_code"

        aa = ""
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            aa = aa + " + " + N2Z("b.de_ap" + Format(i, "00")) + " - " + N2Z("b.cr_ap" + Format(i, "00"))
        Next
        sqlstr = sqlstr + vbCrLf + ",(" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") & aa & ")"
        sqlstr = sqlstr + vbCrLf + _
        " * " + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1")

        sqlstr = sqlstr + vbCrLf + ",0"
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("gl_proj", "b")
        sqlstr = sqlstr + vbCrLf + " ," + fn_TBName("fg_acco", "g")
        sqlstr = sqlstr + vbCrLf + " where b.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.uyear = '" & CurrentRowItem.Year & "'"
        sqlstr = sqlstr + vbCrLf + " and g.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and b.ac_code = g.ac_code"
        ' The loop below extends this to Order By 1,2,3,4,5,6, so rows sort by account, then by
        ' each dimension column.
        sqlstr = sqlstr + vbCrLf + " Order By 1"

        For i As Integer = 1 To 5
            sqlstr = sqlstr + vbCrLf + "," + CStr(i + 1)
        Next
        Return CurrentTransfer.TranData(sqlstr)
    End Function
    ''' <summary>
    ''' Wraps a column in the null replacement for the item's DBType, defaulting to 0. Without it
    ''' one NULL period column would make a whole balance sum NULL, since SQL arithmetic with NULL
    ''' yields NULL.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return Core.SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)
    End Function
    Private Function A3_IsOldVer() As Boolean
        Dim sqlstr As String
        Dim dTable As DataTable = Nothing
        sqlstr = "select count(*) " _
                & " from " + fn_TBName("gl_projtr", "") _
                & " where tr_id=0"
        CurrentRowItem.ItemConn.CommandText = sqlstr
        dTable = CurrentRowItem.ItemConn.GetDataTable()
        If dTable.Rows.Count > 0 Then       '旧版本
            Return True
        Else            '新版本
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends one statement per period from BegPeriod to EndPeriod, each giving every gl_acco row of
    ''' the ledger and year its opening balance, debit and credit for that period. It stops at the
    ''' first failed TranData and returns False, after the earlier periods have already been sent;
    ''' if BegPeriod exceeds EndPeriod nothing is sent and True comes back.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim theReaults As Boolean = False
        Dim strSQL, sBegBalFld, sDebitBalFld, sCreditBalFld As String
        Dim i As Integer
        strSQL = ""

        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            strSQL = "SELECT b.ac_code " + AppendColName("Code")
            strSQL = strSQL + vbCrLf + "," + CStr(i) + AppendColName("IntPeriod")

            sBegBalFld = ""
            sDebitBalFld = ""
            sCreditBalFld = ""

            ' Example, i = 3: opening is bf_bala + de_sum - cr_sum + de_ap01 - cr_ap01 + de_ap02 -
            ' cr_ap02, times the ac_bala sign, while debit is de_ap03 and credit cr_ap03, both
            ' unsigned. With i = 1 the loop is empty.
            For idx As Integer = 1 To i - 1
                sBegBalFld = sBegBalFld + " + " + N2Z("b.de_ap" + Format(idx, "00")) + " - " + N2Z("b.cr_ap" + Format(idx, "00"))
            Next
            sDebitBalFld = N2Z("b.de_ap" + Format(i, "00"))
            sCreditBalFld = N2Z("b.cr_ap" + Format(i, "00"))

            strSQL = strSQL + vbCrLf + _
            ",(" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") + sBegBalFld + ")" + vbCrLf _
                + " * " + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "g.ac_bala='1'", "1", "-1") + AppendColName("BegBal")
            strSQL = strSQL + vbCrLf + " ,0 " + AppendColName("BegQty")
            strSQL = strSQL + vbCrLf + ",(" + sDebitBalFld + ")" + AppendColName("DebitBal")
            strSQL = strSQL + vbCrLf + ",(" + sCreditBalFld + ")" + AppendColName("CreditBal")
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("DebitQty")
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("CreditQty")
            strSQL = strSQL + vbCrLf + " From " + fn_TBName("gl_acco", "b")
            strSQL = strSQL + vbCrLf + " ," + fn_TBName("fg_acco", "g")
            strSQL = strSQL + vbCrLf + " where b.ocode = '" + CurrentRowItem.Code + "'"
            strSQL = strSQL + vbCrLf + " and b.uyear = '" & CurrentRowItem.Year & "'"
            strSQL = strSQL + vbCrLf + " and g.ocode = '" + CurrentRowItem.Code + "'"
            strSQL = strSQL + vbCrLf + " and b.ac_code = g.ac_code"
            strSQL = strSQL + vbCrLf + " Order by 1 "
            If Not CurrentTransfer.TranData(strSQL) Then Return False
        Next
        theReaults = True
        Return theReaults
    End Function

    ''' <summary>
    ''' Sends all voucher lines of periods BegPeriod to EndPeriod as one UNION ALL statement, one
    ''' branch per period table. Each line of gl_trnNN is outer-joined to its split rows in
    ''' gl_projtr on id = trn_id and matching open_num, so a line with splits appears once per
    ''' split, and a line without keeps one row with NULL p columns. Dimension codes and the summary
    ''' come from the split when one exists.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sqlstr As String = ""
        Dim trIdx As Integer
        For trIdx = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' The separator goes before every branch except the first, so the statement never
            ' begins with UNION ALL.
            If trIdx > CurrentRowItem.BegPeriod Then
                sqlstr = sqlstr + vbCrLf + vbCrLf + " UNION ALL " + vbCrLf
            End If
            sqlstr = sqlstr + vbCrLf + " Select null" + AppendColName("Flag")
            sqlstr = sqlstr + vbCrLf + ",a.tr_date" + AppendColName("MakeDate")
            sqlstr = sqlstr + vbCrLf + "," + CStr(trIdx) + AppendColName("IntPeriod")
            sqlstr = sqlstr + vbCrLf + ",(select type_name from " + fn_TBName("gl_trtype", "") + " Where type_code = a.tr_type) " + AppendColName("VchGroup")
            sqlstr = sqlstr + vbCrLf + ",a.tr_num" + AppendColName("GroupNum")
            sqlstr = sqlstr + vbCrLf + ",a.tr_bills" + AppendColName("AttachmentCount")
            sqlstr = sqlstr + vbCrLf + ",a.ac_code" + AppendColName("AcctCode")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_custom", "p.tr_custom") + AppendColName("ProjCode1")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor") + AppendColName("ProjCode2")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi") + AppendColName("ProjCode3")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_dept", "p.tr_dept") + AppendColName("ProjCode4")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_proj", "p.tr_proj") + AppendColName("ProjCode5")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null", "a.tr_note", "p.tr_note") + AppendColName("Summary")
            ' Debit is 0 when the line's debit is 0; otherwise it is the split's debit, unless
            ' there is no split or its debit is 0, when the line's own is used. Example: a.tr_de =
            ' 100 with p.tr_de = 40 gives 40, and with no split row it gives 100. Credit follows
            ' the same rule.
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de=0", "0", Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_de=0", "a.tr_de", "p.tr_de")) + AppendColName("DebitBal")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr=0", "0", Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.tr_cr=0", "a.tr_cr", "p.tr_cr")) + AppendColName("CreditBal")
            ' Quantity goes to a side whenever that side's amount is neither NULL nor 0. It comes from the
            ' split row unless none exists or its quantity is 0.
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_de is null or a.tr_de=0", "0", Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) + AppendColName("DebitQty")
            sqlstr = sqlstr + vbCrLf + "," + Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "a.tr_cr is null or a.tr_cr=0", "0", Core.SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity")) + AppendColName("CreditQty")
            sqlstr = sqlstr + vbCrLf + ",a.producer" + AppendColName("MakeUser")
            ' Columns 19 and 20, a.id and p.id, carry no names; the final ORDER BY uses them as
            ' its last keys.
            sqlstr = sqlstr + vbCrLf + ",a.id,p.id " '用于后继处理
            ' Format(trIdx, "00") pads the period, so period 3 reads gl_trn03.
            sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("gl_trn" & Format(trIdx, "00"), "a")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.sqlServer Then
                ' On SQL Server the split rows come from a subquery that keeps only gl_projtr rows
                ' whose tr_proj matches an fg_item of this ledger with a projclass other than
                ' CashFlow; its table names are written bare, without fn_TBName.
                sqlstr = sqlstr + vbCrLf + " left join (select gl_projtr.* from gl_projtr left join fg_item on gl_projtr.tr_proj=fg_item.proj_code where fg_item.projclass<>'CashFlow' and fg_item.ocode='" + CurrentRowItem.Code + "') p "
                sqlstr = sqlstr + vbCrLf + " on p.trn_id = a.id"
                sqlstr = sqlstr + vbCrLf + " and p.open_num = a.open_num"
                sqlstr = sqlstr + vbCrLf + " where a.ocode = '" + CurrentRowItem.Code + "'"
                sqlstr = sqlstr + vbCrLf + " and a.uyear = '" & CurrentRowItem.Year & "'"
            Else
                ' The other databases use old-style joins in the WHERE clause, with (+) marking
                ' the outer side on Oracle and *= used otherwise; neither form applies the
                ' CashFlow filter.
                sqlstr = sqlstr + vbCrLf + ", " + fn_TBName("gl_projtr", "p")
                sqlstr = sqlstr + vbCrLf + " where a.ocode = '" + CurrentRowItem.Code + "'"
                sqlstr = sqlstr + vbCrLf + " and a.uyear = '" & CurrentRowItem.Year & "'"

                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.oracle Then
                    sqlstr = sqlstr + vbCrLf + " and a.id=p.trn_id(+)"
                    sqlstr = sqlstr + vbCrLf + " and a.open_num= p.open_num(+) "
                Else
                    sqlstr = sqlstr + vbCrLf + " and a.id*=p.trn_id"
                    sqlstr = sqlstr + vbCrLf + " and a.open_num *= p.open_num"
                End If
            End If
        Next trIdx
        ' Order by 2,4,5 plus the ,19,20 added next sorts by date, voucher group and voucher
        ' number, then by a.id and p.id.
        sqlstr = sqlstr + vbCrLf + " Order by 2,4,5"
        For i As Integer = 19 To 20
            sqlstr = sqlstr + vbCrLf + "," + CStr(i)
        Next
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    ''' <summary>
    ''' Product classes as a flat list with empty parent, level 1 and detail flag 1. The query has
    ''' no ocode filter, so it returns the whole prdclass table.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sqlstr As String = ""
        sqlstr = "SELECT prdclass" + AppendColName("ICCode")
        sqlstr = sqlstr + vbCrLf + ",prdname" + AppendColName("ICName")
        sqlstr = sqlstr + vbCrLf + ",''" + AppendColName("ICParent")
        sqlstr = sqlstr + vbCrLf + ",1" + AppendColName("ICLevel")
        sqlstr = sqlstr + vbCrLf + ",1" + AppendColName("ICIsDetail")
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("prdclass", "")
        sqlstr = sqlstr + vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    ''' <summary>
    ''' itemtype codes and names, ordered by code; like the class list, not filtered by ledger.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim sqlstr As String = ""
        sqlstr = ""
        sqlstr = "SELECT itemtype" + AppendColName("ICTypeCode")
        sqlstr = sqlstr + vbCrLf + ",typename" + AppendColName("ICTypeName")
        sqlstr = sqlstr + vbCrLf + " From " + fn_TBName("itemtype", "")
        sqlstr = sqlstr + vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    ''' <summary>
    ''' One row per itemdata record with class, type, description as model, unit name and plan
    ''' price; sale and buy prices are sent as 0.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sqlstr As String = ""
        sqlstr = "SELECT i.itemno" + AppendColName("ICItemCode")
        sqlstr = sqlstr + vbCrLf + ",i.itemname" + AppendColName("ICItemName")
        sqlstr = sqlstr + vbCrLf + ",i.prdclass" + AppendColName("ICCateCode")
        sqlstr = sqlstr + vbCrLf + ",i.itemtype" + AppendColName("ICTypeCode")
        sqlstr = sqlstr + vbCrLf + ",i.descript" + AppendColName("ICItemModel")
        ' The subquery must yield at most one msname per unit; an item whose unit is not in msunit
        ' gets NULL.
        sqlstr = sqlstr + vbCrLf + ",(select msname from " + fn_TBName("msunit", "") + " where msunit=i.msunit)" + AppendColName("ICItemUnit")

        sqlstr = sqlstr + vbCrLf + ",i.planprc" + AppendColName("PlanPrice")

        sqlstr = sqlstr + vbCrLf + ",0" + AppendColName("SalePrice")
        sqlstr = sqlstr + vbCrLf + ",0" + AppendColName("BuyPrice")
        ' primtdno is translated: 1 gives 1, 2 gives 2, 4 gives 3, 5 gives 4, 6 gives 5 and 7
        ' gives 6, while 3, NULL and any other value fall to 2. primtdno = 1 is also the test
        ' TransferICBal uses for difference amounts.
        sqlstr = sqlstr + vbCrLf + ",case "
        sqlstr = sqlstr + vbCrLf + " when primtdno = 1 then 1"
        sqlstr = sqlstr + vbCrLf + " when primtdno = 2 then 2"
        sqlstr = sqlstr + vbCrLf + " when primtdno = 4 then 3"
        sqlstr = sqlstr + vbCrLf + " when primtdno = 5 then 4"
        sqlstr = sqlstr + vbCrLf + " when primtdno = 6 then 5"
        sqlstr = sqlstr + vbCrLf + " when primtdno = 7 then 6"
        sqlstr = sqlstr + vbCrLf + " else 2 "
        sqlstr = sqlstr + vbCrLf + " end" + AppendColName("PriceFlag")

        sqlstr = sqlstr + vbCrLf + " FROM " + fn_TBName("itemdata", "i")
        sqlstr = sqlstr + vbCrLf + " Order by 1 "
        Return CurrentTransfer.TranData(sqlstr)

    End Function

    ''' <summary>
    ''' Warehouses of the ledger with whtype above 0, the same condition TransferICBal uses to
    ''' choose which stock counts.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sqlstr As String = ""
        sqlstr = "SELECT warehouse" + AppendColName("ICStockCode")
        sqlstr = sqlstr + vbCrLf + ",whname" + AppendColName("ICStockName")
        sqlstr = sqlstr + vbCrLf + " FROM " + fn_TBName("warehouse", "")
        sqlstr = sqlstr + vbCrLf + " where whtype > 0"
        sqlstr = sqlstr + vbCrLf + " and ocode='" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    ''' <summary>
    ''' transqual = 1 maps to 0; every other value, NULL included, maps to 1.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sqlstr As String = ""
        sqlstr = "Select transtype" + AppendColName("ICBussCode")
        sqlstr = sqlstr + vbCrLf + ",transname" + AppendColName("ICBussName")
        sqlstr = sqlstr + vbCrLf + ",case "
        sqlstr = sqlstr + vbCrLf + "   when transqual = 1 then 0"
        sqlstr = sqlstr + vbCrLf + "   else 1"
        sqlstr = sqlstr + vbCrLf + " end" + AppendColName("ICBussTypeFlag")
        sqlstr = sqlstr + vbCrLf + " from " + fn_TBName("transtype", "")
        sqlstr = sqlstr + vbCrLf + " order by 1"
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    ''' <summary>
    ''' One branch per period from BegPeriod to EndPeriod, joined by UNION ALL and sorted by period,
    ''' then item. For period p it reads the year's ec_invtory rows up to p, in the ledger's
    ''' warehouses with whtype above 0, summed per item across all those warehouses. Opening covers
    ''' the periods before p, movement covers period p alone and closing covers everything up to p,
    ''' so closing = opening + received - sent.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim itemPeriod As Integer
        Dim strSQL As String = ""
        For itemPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            If itemPeriod > CurrentRowItem.BegPeriod Then
                strSQL = strSQL + vbCrLf + vbCrLf + " union all " + vbCrLf
            End If

            strSQL = strSQL + vbCrLf + " SELECT " + CStr(itemPeriod) + AppendColName("ICBalPeriod")
            strSQL = strSQL + vbCrLf + ",b.itemno" + AppendColName("ICItemCode")

            ' Example, p = 2, an item with inqty 10 and outqty 4 in period 1 and inqty 5 in period
            ' 2: ICBegQty 6, ICRecQty 5, ICSendQty 0, ICEndQty 11. Costs follow the same pattern.
            strSQL = strSQL + vbCrLf + ",sum(case when b.accper < " + CStr(itemPeriod) + " then " + N2Z("b.inqty") + " else 0 end)"
            strSQL = strSQL + vbCrLf + "-sum(case when b.accper < " + CStr(itemPeriod) + " then " + N2Z("b.outqty") + " else 0 end)" + AppendColName("ICBegQty")
            strSQL = strSQL + vbCrLf + ",sum(case when b.accper < " + CStr(itemPeriod) + " then " + N2Z("b.incost") + " else 0 end)"
            strSQL = strSQL + vbCrLf + "-sum(case when b.accper < " + CStr(itemPeriod) + " then " + N2Z("b.outcost") + " else 0 end)" + AppendColName("ICBegBal")
            ' The cumulative received and sent columns are sent as 0.
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("ICSumRecQty")
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("ICSumRecBal")
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("ICSumSendQty")
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("ICSumSendBal")

            strSQL = strSQL + vbCrLf + ",sum(case when b.accper = " + CStr(itemPeriod) + " then " + N2Z("b.inqty") + "   else 0 end)" + AppendColName("ICRecQty")
            strSQL = strSQL + vbCrLf + ",sum(case when b.accper = " + CStr(itemPeriod) + " then " + N2Z("b.incost") + "  else 0 end)" + AppendColName("ICRecBal")
            strSQL = strSQL + vbCrLf + ",sum(case when b.accper = " + CStr(itemPeriod) + " then " + N2Z("b.outqty") + "  else 0 end)" + AppendColName("ICSendQty")
            strSQL = strSQL + vbCrLf + ",sum(case when b.accper = " + CStr(itemPeriod) + " then " + N2Z("b.outcost") + " else 0 end)" + AppendColName("ICSendBal")
            strSQL = strSQL + vbCrLf + ",sum(" + N2Z("b.inqty") + " - " + N2Z("b.outqty") + ")" + AppendColName("ICEndQty")
            strSQL = strSQL + vbCrLf + ",sum(" + N2Z("b.incost") + "- " + N2Z("b.outcost") + ")" + AppendColName("ICEndBal")

            ' Differences are counted only for items with primtdno = 1: actual cost minus plan
            ' cost, in minus out, split into the same before-p, at-p and up-to-p windows as the
            ' amounts.
            strSQL = strSQL + vbCrLf + ",sum(case when i.primtdno= 1 and b.accper < " + CStr(itemPeriod) + " then (" + N2Z("b.incost") + " - " + N2Z("b.inplncost") + ") - (" + N2Z("b.outcost") + " - " + N2Z("b.outplncost") + ") else 0 end)" + AppendColName("ICBegDiff")
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("ICSumRecDiff")
            strSQL = strSQL + vbCrLf + ",0" + AppendColName("ICSumSendDiff")
            strSQL = strSQL + vbCrLf + ",sum(case when i.primtdno= 1 and b.accper = " + CStr(itemPeriod) + " then (" + N2Z("b.incost") + " - " + N2Z("b.inplncost") + ") else 0 end)" + AppendColName("ICRecDiff")
            strSQL = strSQL + vbCrLf + ",sum(case when i.primtdno= 1 and b.accper = " + CStr(itemPeriod) + " then (" + N2Z("b.outcost") + "- " + N2Z("b.outplncost") + ") else 0 end)" + AppendColName("ICSendDiff")
            strSQL = strSQL + vbCrLf + ",sum(case when i.primtdno= 1 then (" + N2Z("b.incost") + " - " + N2Z("b.inplncost") + ") - (" + N2Z("b.outcost") + " - " + N2Z("b.outplncost") + ") else 0 end)" + AppendColName("ICEndDiff")

            strSQL = strSQL + vbCrLf + " FROM " + fn_TBName("ec_invtory", "b")
            strSQL = strSQL + vbCrLf + "," + fn_TBName("itemdata", "i")
            strSQL = strSQL + vbCrLf + "," + fn_TBName("warehouse", "w")
            strSQL = strSQL + vbCrLf + " where b.uyear ='" & CurrentRowItem.Year & "'"
            ' accper <= p also bounds the closing sums, so they stop at period p even when later
            ' periods hold data.
            strSQL = strSQL + vbCrLf + " and b.accper <= " + CStr(itemPeriod)
            strSQL = strSQL + vbCrLf + " and b.itemno = i.itemno"
            strSQL = strSQL + vbCrLf + " and b.warehouse = w.warehouse"
            strSQL = strSQL + vbCrLf + " and w.whtype >0 "
            strSQL = strSQL + vbCrLf + " and w.ocode='" + CurrentRowItem.Code + "'"

            strSQL = strSQL + vbCrLf + " group by b.itemno"

        Next
        strSQL = strSQL + vbCrLf & " ORDER BY 1,2"
        Return CurrentTransfer.TranData(strSQL)
    End Function

    ''' <summary>
    ''' Sends every bill line of the ledger whose head lies in the year and in BegPeriod to
    ''' EndPeriod, both ends included by BETWEEN. Head fields repeat on each line, and the customer
    ''' name is looked up in enterprise by compno, giving NULL when none matches. ICListID and the
    ''' second-warehouse column are sent empty.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sqlstr As String = ""

        sqlstr = "SELECT NULL" + AppendColName("ICListID")
        sqlstr = sqlstr + vbCrLf + ",m.transno" + AppendColName("ICTypeCode")
        sqlstr = sqlstr + vbCrLf + ",m.billno" + AppendColName("ICListNo")
        sqlstr = sqlstr + vbCrLf + ",m.transdt" + AppendColName("ICListDate")
        sqlstr = sqlstr + vbCrLf + ",m.warehouse" + AppendColName("ICStockCode")
        sqlstr = sqlstr + vbCrLf + ",'' " + AppendColName("ICSendStockCode")
        sqlstr = sqlstr + vbCrLf + ",(select compname from " + fn_TBName("enterprise", "") + " where compno = m.compno )" & AppendColName("ICCustomName")

        sqlstr = sqlstr + vbCrLf + ",b.itemno" + AppendColName("ICItemCode")
        sqlstr = sqlstr + vbCrLf + ",b.prc" + AppendColName("ICPrice")
        sqlstr = sqlstr + vbCrLf + ",b.qty" + AppendColName("ICQty")
        sqlstr = sqlstr + vbCrLf + ",b.mony" + AppendColName("ICAmount")

        sqlstr = sqlstr + vbCrLf + ",i.planprc" + AppendColName("ICPlanPrice")

        sqlstr = sqlstr + vbCrLf + ",b.plnmony" + AppendColName("ICPlanAmount")

        sqlstr = sqlstr + vbCrLf + ",m.descript" + AppendColName("ICSummary")
        sqlstr = sqlstr + vbCrLf + ",m.filinpsn" + AppendColName("ICMaker")
        sqlstr = sqlstr + vbCrLf + ",b.lineid"

        sqlstr = sqlstr + vbCrLf + " FROM " + fn_TBName("ec_billhead", "m")
        sqlstr = sqlstr + vbCrLf + "," + fn_TBName("ec_billbody", "b")
        sqlstr = sqlstr + vbCrLf + "," + fn_TBName("itemdata", "i")
        sqlstr = sqlstr + vbCrLf + " where m.ocode = '" + CurrentRowItem.Code + "'"
        sqlstr = sqlstr + vbCrLf + " and m.uyear = '" & CurrentRowItem.Year & "'"
        sqlstr = sqlstr + vbCrLf + " and m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sqlstr = sqlstr + vbCrLf + " and m.transid = b.transid"
        sqlstr = sqlstr + vbCrLf + " and b.itemno = i.itemno"
        ' Column 1 is the NULL ICListID, so lines are in effect ordered by column 16, the unnamed
        ' b.lineid.
        sqlstr = sqlstr + vbCrLf + " Order By 1,16"

        Return CurrentTransfer.TranData(sqlstr)

    End Function


    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sqlstr As String = ""
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sqlstr As String = ""
        Return CurrentTransfer.TranData(sqlstr)
    End Function
    ''' <summary>
    ''' 工资的转换 注意对象的双方
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sqlstr As String = ""
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sqlstr As String = ""
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sqlstr As String = ""
        Return CurrentTransfer.TranData(sqlstr)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sqlstr As String = ""
        Return CurrentTransfer.TranData(sqlstr)
    End Function
End Class
