' Gathers accounting, inventory and fixed-asset data from one ledger database and passes it on to
' the shared transfer step, by overriding the hooks of LibFinCollect. Initial sets the database
' type and registers the tables to check. InstallResults finds an installation through the
' registry and an ini file and builds a "database|type" search parameter. GetAccounts turns that
' parameter, through OnLoadDataFile or OnLoadAcct, into FinRowItem entries that each carry a
' connection and a DBType entry in ExpPara. The Get and Transfer methods then run against
' CurrentRowItem.ItemConn or hand SQL text to CurrentTransfer.TranData. They build the
' dialect-specific pieces through SQLOperator from that DBType, so they need a current row item
' made by GetAccounts.
Imports Std
Imports System.Data
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Core.SQLOperator
Imports System.Collections.Generic
Imports Objects
Imports System.Windows.Forms
Imports System.IO
Imports Extend

''' <summary>
''' Collector for one ledger format; most members build SQL text whose output columns are named
''' through AppendColName, so the transfer step can match columns by name rather than by position.
''' </summary>
Public Class GrandA3Anywhere
    Inherits LibFinCollect

    ''' <summary>
    ''' Set by OnLoadAcct to "NGSoft" when the configured type is Oracle and to an empty string
    ''' otherwise.
    ''' </summary>
    Private m_DBName As String
    ''' <summary>
    ''' Runs before searching: it fixes the default provider to Access2003, adds a file filter for
    ''' *.DB files in the connect dialog, then registers Checker entries. Each entry pairs a numeric
    ''' code with a source table name.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Access2003
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("A3数据文件 (*.DB)", "*.DB", False))

        ' General-ledger checks; the tables listed here are the ones read by GetPeriods,
        ' TransferAccount, TransferBalance, TransferProject and TransferVoucher.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "cu_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ve_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_indi"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_dequan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "gl_proj"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "gl_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "accper"))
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
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "gl_trtype"))


        ' Inventory checks for the tables read by the IC transfer methods further down.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ICBal"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "ICVch"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "prdclass"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, "itemtype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "msunit"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "warehouse"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "transtype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ec_invtory"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "warehouse"))

        ' The bill tables and lookups joined by TransferICList are grouped under a single code.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "billhead"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "billbody"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "enterprise"))

        ' Fixed-asset checks, one per table read by TransferFA_Cate, TransferFA_Card and
        ' TransferFA_Depreciation.
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "fa_class"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "fa_card"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "fa_change"))


    End Sub



    ''' <summary>
    ''' Restores connection settings from a saved search result. The parameter has the form written
    ''' by InstallResults, database name then "|" then the integer provider type. Every path returns
    ''' False.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim bReturn As Boolean = False
        ' An empty parameter, which InstallResults produces for a non-matching vendor, leaves the
        ' configuration untouched.
        If CurrentSearchResult.Parameter = "" Then
            Return bReturn
        End If
        Dim sSplitArr As Object
        ' sSplitArr is an Object, so the indexing below is late-bound; the parameter must contain
        ' at least one "|" for index 1 to exist.
        sSplitArr = Split(CurrentSearchResult.Parameter, "|")

        ' Part 1 is the integer of a DbCate value, converted back into the enum-typed setting;
        ' part 0 becomes the database name that OnLoadDataFile later tests.
        CurrentMainConfig.DataBaseType = sSplitArr(1)
        CurrentMainConfig.ConnectParamter.DataBase = sSplitArr(0)

        bReturn = False
        Return bReturn
    End Function

    ''' <summary>
    ''' Looks for a local installation and returns at most one SearchParameter. An empty list means
    ''' no ini file was found under the install root.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of SearchParameter)
        InstallResults = Nothing
        Dim result As New List(Of SearchParameter)

        Dim sDispName As String
        Dim sPath As String
        Dim sFile As String
        Dim sDataBase As String
        Dim sServer As String
        Dim sAParameter As String

        Dim CollectArr As New ArrayList
        sDispName = ""
        ' The install root is read from the client key first, and the mid-server key is used only
        ' when the client key gives an empty string.
        sPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, _
                                        "SOFTWARE\NG\A3Client", _
                                        "Root")
        If sPath = "" Then
            sPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, _
                                            "SOFTWARE\NG\A3MidServer", _
                                            "Root")
        End If
        ' The connection ini sits in the DBcnt folder under the install root; with an empty root
        ' the path becomes a relative "\DBcnt\Database.ini".
        sFile = sPath & "\DBcnt\Database.ini"
        If System.IO.File.Exists(sFile) = True Then
            sDispName = "A3-ERP国际版"
            sAParameter = ""
            sServer = FileOperator.ReadProFile(sFile, "Database", "Fullname")
            sDataBase = ""
            Dim sVendorName As String
            ' Only the first three letters of the upper-cased Vendor value are compared, so any
            ' vendor text starting with "asa" in any case matches.
            sVendorName = Left(UCase(FileOperator.ReadProFile(sFile, "Database", "Vendor")), 3)
            If sVendorName = "ASA" Then
                ' The display name gains the provider's display text in "@(...)" so the user can
                ' see which provider the entry will use.
                sDispName = sDispName & "@(" + SQLOperator.GetDatabaseDisplayName(DataProvider.DbCate.Access2003) & ")"

                sDataBase = "NGSOFT"
                ' Builds the parameter that AutoGet and OnLoadDataFile split on "|": the fixed
                ' database name, then the integer value of Access2003.
                sAParameter = sDataBase & "|" & CType(DataProvider.DbCate.Access2003, Int32)

            End If
            ' sDispName is already set once the ini file exists, so an entry is added even for a
            ' non-matching vendor; its parameter is then empty.
            If sDispName <> "" Then
                Dim objMyAcco As New SearchParameter(sDispName, sAParameter)
                result.Add(objMyAcco)
            End If
        End If
        InstallResults = result
    End Function

    ''' <summary>
    ''' Produces one FinRowItem per row of the account table; each item gets its own provider, built
    ''' from that row's type, database, server and credentials. Returns Nothing when no account
    ''' table or no rows come back.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of FinRowItem)
        GetAccounts = Nothing
        Dim datResult As New List(Of FinRowItem)
        Dim tblAcct As DataTable = Nothing
        ' The search parameter decides the source: the fixed database name leads to OnLoadAcct,
        ' while anything else is treated as a data file path.
        tblAcct = OnLoadDataFile(CurrentSearchResult.Parameter)
        ' OnLoadAcct returns Nothing when its query is empty; this check covers that case before
        ' any row is read.
        If Common.CheckEmpty(tblAcct) Then
            Exit Function
        End If
        Dim i As Integer = 0
        For i = 0 To tblAcct.Rows.Count - 1
            Dim aAcct As New FinRowItem
            aAcct.Code = tblAcct.Rows(i)("ZtBh")
            aAcct.Name = tblAcct.Rows(i)("ZtName")
            aAcct.CompanyName = tblAcct.Rows(i)("DispName")
            ' Later queries read this entry back and cast it to DbCate so that SQLOperator can
            ' emit the right ISNULL, CASE and substring syntax.
            aAcct.ExpPara.Add("DBType", tblAcct.Rows(i)("DBType"))
            ' Server and database come from the same row, so for the file branch both are the file
            ' path; for OnLoadAcct the database is the per-year name chosen there.
            aAcct.ItemConn = ConnectService.Instance.CreateProvider(CType(tblAcct.Rows(i)("DBType"), DataProvider.DbCate), tblAcct.Rows(i)("Database"), tblAcct.Rows(i)("ServerName"), tblAcct.Rows(i)("UID"), tblAcct.Rows(i)("PWD"))
            datResult.Add(aAcct)
        Next
        GetAccounts = datResult
    End Function
    ''' <summary>
    ''' Builds the account table for GetAccounts. When the parameter names the fixed database it
    ''' defers to OnLoadAcct; otherwise it makes one row for an existing data file, or returns a
    ''' table with no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tblSource As New DataTable
        Dim aResult As DataTable = Nothing
        Dim tblAcct As DataTable
        tblAcct = New DataTable
        tblAcct.TableName = "AcctData"
        tblAcct.Columns.Add("ZtBh")
        tblAcct.Columns.Add("ZtName")
        tblAcct.Columns.Add("Database")
        tblAcct.Columns.Add("ServerName")
        tblAcct.Columns.Add("DBType")
        ' The DBType column gets a non-string data type so that it holds the provider enum value
        ' instead of its text.
        tblAcct.Columns("DBType").DataType = GetType(System.Data.DbType)
        tblAcct.Columns.Add("UID")
        tblAcct.Columns.Add("PWD")
        tblAcct.Columns.Add("DispName")

        Dim rowNew As DataRow
        ' With no parameter, the database name from the configuration (set by AutoGet) is used.
        If sFile = "" Then
            sFile = CurrentMainConfig.ConnectParamter.DataBase
        End If
        ' Only the part before the first "|" is compared, upper-cased, so "ngsoft|8" and "NGSOFT"
        ' both take this branch.
        If UCase(Split(sFile, "|")(0)) = "NGSOFT" Then
            aResult = OnLoadAcct()
        Else
            ' A path that does not exist yields the empty table, and GetAccounts then gives no
            ' accounts.
            If System.IO.File.Exists(sFile) = True Then
                rowNew = tblAcct.NewRow
                ' The code is characters 5 and 6 of the file name without extension, and the
                ' display name is its last four characters: "acct07x1.DB" gives code "07" and
                ' display "07x1". Names shorter than that give shorter strings, not an error.
                rowNew("ZtBh") = Mid(FileOperator.GetFileNameWOExt(sFile), 5, 2)
                rowNew("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                rowNew("ServerName") = sFile
                rowNew("Database") = sFile
                ' File rows use the configured provider type and credentials; the file path serves
                ' as both server and database.
                rowNew("DBType") = CurrentMainConfig.DataBaseType
                rowNew("UID") = CurrentMainConfig.ConnectParamter.User
                rowNew("PWD") = CurrentMainConfig.ConnectParamter.Password
                rowNew("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)

                tblAcct.Rows.Add(rowNew)
            End If
            aResult = tblAcct
        End If
        Return aResult
    End Function

    ''' <summary>
    ''' Lists candidate account databases on a server: SQL Server and Sybase configurations are
    ''' searched through the master catalog, Oracle through table owners. A database or owner
    ''' qualifies when it holds a table named ACCPER, and each one becomes a row with an empty code.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim sSql As String = ""
        Dim tblSysDB As DataTable
        Dim aCollect As New ArrayList
        Dim tblAcct As DataTable
        Dim tblAcctParse As New DataTable
        tblAcct = New DataTable
        tblAcct.TableName = "AcctData"
        tblAcct.Columns.Add("ZtBh")
        tblAcct.Columns.Add("ZtName")
        tblAcct.Columns.Add("Database")
        tblAcct.Columns.Add("ServerName")
        tblAcct.Columns.Add("DBType")
        tblAcct.Columns("DBType").DataType = GetType(System.Data.DbType)
        tblAcct.Columns.Add("UID")
        tblAcct.Columns.Add("PWD")
        tblAcct.Columns.Add("DispName")

        Dim tblTemp As New DataTable
        Dim rowNew As DataRow
        Dim sTableName As String = ""
        ' tblTemp starts as the empty table, so each jump to Here returns a table with the right
        ' columns and no rows.
        tblTemp = tblAcct

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer2008 Or _
                CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase Then
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer2008 Then
                ' Both server branches connect to the master database through the SqlServer2008
                ' provider with the configured server and credentials.
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.SqlServer2008, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            Else
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.SqlServer2008, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            End If

            sSql = " Select name "
            sSql = sSql & " from sysdatabases "
            ' System and sample databases are excluded by upper-cased name, so the later probe
            ' runs only against user databases.
            sSql = sSql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sSql = sSql & " Order by name "
            CurrentMainConfig.MainConn.CommandText = sSql
            tblSysDB = CurrentMainConfig.MainConn.GetDataTable

            sSql = ""
            Dim i As Integer = 0
            ' Builds one probe per database that returns the database's own name when its
            ' sysobjects holds a user table ACCPER. For databases a and b the text is "select 'a'
            ' n1 from [a].dbo.sysobjects where ... union all select 'b' n1 from [b].dbo.sysobjects
            ' where ...".
            For i = 0 To tblSysDB.Rows.Count - 1
                If sSql <> "" Then
                    sSql = sSql & vbCrLf & " union all "
                End If
                sSql = sSql & " select '" & FormatValue(tblSysDB.Rows(i).Item(0), iDataFormat.String, Nothing, -1) & "' n1"
                sSql = sSql & " from [" & FormatValue(tblSysDB.Rows(i).Item(0), iDataFormat.String, Nothing, -1) & "].dbo.sysobjects "
                sSql = sSql & " where upper(name) ='ACCPER' and type ='U'"
            Next i
            ' The order clause is added only when at least one probe exists; with no user
            ' databases the method returns the empty table.
            If sSql <> "" Then
                sSql = sSql & " order by 1"
            Else
                GoTo Here
            End If
        Else
            If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
                ' On Oracle each distinct owner of an ACCPER table counts as one account database.
                sSql = " select distinct OWNER "
                sSql = sSql & " from SYS.ALL_TABLES"
                sSql = sSql & " where upper(TABLE_NAME) ='ACCPER'"
                sSql = sSql & " order by OWNER "
            End If
        End If
        CurrentMainConfig.MainConn.CommandText = sSql
        tblSysDB = CurrentMainConfig.MainConn.GetDataTable
        ' No database holds ACCPER, so the empty table is returned.
        If Common.CheckEmpty(tblSysDB) Then
            GoTo Here
        End If
        Dim k As Integer = 0
        ' Name, database and display name all take the database or owner name; server, type and
        ' credentials come from the current configuration.
        For k = 0 To tblSysDB.Rows.Count - 1
            rowNew = tblAcct.NewRow
            rowNew("ZtBh") = ""
            rowNew("ZtName") = tblSysDB.Rows(k)(0)
            rowNew("ServerName") = CurrentMainConfig.ConnectParamter.Server
            rowNew("Database") = tblSysDB.Rows(k)(0)
            rowNew("DBType") = CurrentMainConfig.DataBaseType
            rowNew("UID") = CurrentMainConfig.ConnectParamter.User
            rowNew("PWD") = CurrentMainConfig.ConnectParamter.Password
            rowNew("DispName") = tblSysDB.Rows(k)(0)
            tblAcct.Rows.Add(rowNew)
        Next

        tblTemp = tblAcct

Here:   Return tblTemp
    End Function

    ''' <summary>
    ''' Reads the company list and each company's years from the NGSoft database and makes one
    ''' account row per company and year. The row's Database field names the year's database.
    ''' Returns Nothing when the query gives no rows.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable

        Dim sQuery As String
        Dim tblSysDB As New DataTable
        Dim aResult As DataTable = Nothing
        Dim aSource As DataTable
        aSource = aResult

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            ' Both branches open NGSoft on the configured server; the Oracle branch passes the
            ' Oracle type explicitly, and the other passes whatever type is configured.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        Else
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        End If
        m_DBName = IIf(CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle, "NGSoft", "")
        ' Joins companies with their year rows, one row per company and year, and adds myear, the
        ' latest year recorded for that company, through a correlated subquery on ucode.
        sQuery = "SELECT u.ucode"
        sQuery = sQuery & ",u.uname"
        sQuery = sQuery & ",y.uyear"
        sQuery = sQuery & ",u.dbname"
        sQuery = sQuery & ",(select max(uyear) from " & Me.fn_TBName("ngyeardb", "") & " where ucode = u.ucode) myear"
        sQuery = sQuery & " FROM " & fn_TBName("ngusers", "u")
        sQuery = sQuery & "," & Me.fn_TBName("ngyeardb", "y")
        sQuery = sQuery & " WHERE u.ucode = y.ucode "
        sQuery = sQuery & " ORDER BY u.ucode,y.uyear"

        CurrentMainConfig.MainConn.CommandText = sQuery
        tblSysDB = CurrentMainConfig.MainConn.GetDataTable
        Dim tblAcct As New DataTable
        tblAcct.TableName = "AcctData"
        tblAcct.Columns.Add("ZtBh")
        tblAcct.Columns.Add("ZtName")
        tblAcct.Columns.Add("Database")
        tblAcct.Columns.Add("ServerName")
        tblAcct.Columns.Add("DBType")
        tblAcct.Columns("DBType").DataType = GetType(System.Data.DbType)
        tblAcct.Columns.Add("UID")
        tblAcct.Columns.Add("PWD")
        tblAcct.Columns.Add("DispName")

        Dim i As Integer = 0
        Dim sZtBh As String
        Dim lZy As Long
        Dim sZyMc As String
        Dim sSslxMc As String
        Dim rowNew As DataRow
        ' Jumps past the loop while aResult is still Nothing, which GetAccounts treats as an empty
        ' result.
        If CheckEmpty(tblSysDB) Then
            GoTo Here
        End If
        For i = 0 To tblSysDB.Rows.Count - 1
            ' Rows whose ucode formats to an empty string are skipped.
            If FormatValue(tblSysDB.Rows(i).Item(0), iDataFormat.String, Nothing, -1) <> "" Then
                sZtBh = FormatValue(tblSysDB.Rows(i).Item(0), iDataFormat.String, Nothing, -1)
                ' Column 2 is the year, column 1 the company name and column 3 the base database
                ' name, read in the query's select order.
                lZy = FormatValue(tblSysDB.Rows(i).Item(2), iDataFormat.String, Nothing, -1)
                sSslxMc = FormatValue(tblSysDB.Rows(i).Item(1), iDataFormat.String, Nothing, -1)
                sZyMc = FormatValue(tblSysDB.Rows(i).Item(3), iDataFormat.String, Nothing, -1)
                rowNew = tblAcct.NewRow
                rowNew("ZtBh") = sZtBh
                ' The name joins code, year and company name: ucode "001", year Y and name "Main"
                ' give "001|Y Main".
                rowNew("ZtName") = sZtBh & "|" & lZy & " " & sSslxMc
                rowNew("ServerName") = CurrentMainConfig.ConnectParamter.Server
                ' The latest year uses the database name unchanged, and earlier years append the
                ' year. With dbname "gl" and latest year Y, the row for Y gets "gl" and a row for
                ' an earlier year X gets "glX".
                rowNew("Database") = IIf(lZy = FormatValue(tblSysDB.Rows(i).Item(4), iDataFormat.Integer, Nothing, -1), sZyMc, sZyMc & lZy)
                rowNew("DBType") = CurrentMainConfig.DataBaseType
                rowNew("UID") = CurrentMainConfig.ConnectParamter.User
                rowNew("PWD") = CurrentMainConfig.ConnectParamter.Password
                rowNew("DispName") = sSslxMc
                tblAcct.Rows.Add(rowNew)
            End If
        Next
        aResult = tblAcct
Here:   Return aResult
    End Function

    ''' <summary>
    ''' Returns the table name, followed by a space and the alias when one is given: ("ngusers",
    ''' "u") gives "ngusers u" and ("gl_trn01", "") gives "gl_trn01". No schema or database prefix
    ''' is added.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sReturnTBName As String = sTableName
        If sAliasName <> "" Then
            sReturnTBName = sReturnTBName & " " & sAliasName
        End If
        Return sReturnTBName
    End Function

    ''' <summary>
    ''' No company name is read from the source; an empty string is returned.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Derives the selectable years from the voucher dates in gl_trn01. It returns every integer
    ''' from the earliest to the latest year found, so years with no vouchers in between are
    ''' included. Returns Nothing when the table gives no rows.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        GetYears = Nothing
        Dim i As Integer = 0

        Dim aYears As Integer = 0
        Dim bYears As Integer = 0
        Dim Result As New List(Of Integer)

        Dim sSql As String

        ' Style 102 formats a date as yyyy.mm.dd, so the first four characters are the year; the
        ' substring call is produced for the row item's provider.
        sSql = "select distinct " & SQLOperator.GetSQLSubString(CType(CurrentRowItem.ExpPara("DBType"), DataProvider.DbCate), "convert(varchar(10),tr_date,102)", 1, 4)
        sSql = sSql & vbCrLf & " from " & fn_TBName("gl_trn01", "")
        sSql = sSql & vbCrLf & " order by 1"

        CurrentRowItem.ItemConn.CommandText = sSql
        Dim table As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(table) Then GoTo Here

        ' The query orders by that column, so the first row holds the smallest year and the last
        ' row the largest; first A and last B give A, A+1, ..., B.
        aYears = CInt(table.Rows(0).Item(0))
        bYears = CInt(table.Rows(table.Rows.Count - 1).Item(0))

        For i = aYears To bYears
            Result.Add(i)
        Next
        GetYears = Result
        Exit Function
Here:
        GetYears = Nothing
    End Function

    ''' <summary>
    ''' Lists the period numbers of the starting year that are at or above the first period held in
    ''' setting "1" of gl_def. Returns Nothing when no period qualifies.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        GetPeriods = Nothing
        Dim sSql As String = ""
        Dim table As DataTable = Nothing
        Dim Result As New List(Of Integer)
        sSql = "select accper "
        sSql = sSql & " from " & fn_TBName("accper", "")
        sSql = sSql & " where uyear= " & Me.CurrentRowItem.BegYear
        ' A3_Option runs a query on the same connection before this statement's own query is set;
        ' a value that is not numeric formats to the default 0.
        sSql = sSql & " and accper >=" & Common.FormatValue(Me.A3_Option("1"), iDataFormat.Integer, 0, -1)
        sSql = sSql & " order by accper"

        CurrentRowItem.ItemConn.CommandText = sSql
        table = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(table) Then GoTo Here

        Dim i As Integer = 0
        For i = 0 To table.Rows.Count - 1
            Result.Add(table.Rows(i).Item(0))
        Next
        GetPeriods = Result
Here:
    End Function
    ''' <summary>
    ''' Reads the title column of gl_def for the given id. The id is placed into the SQL unquoted,
    ''' so it has to be numeric text, and a row for that id is expected.
    ''' </summary>
    Private Function A3_Option(ByVal sID As String) As String
        Dim aResult As String
        Dim sSql As String = "select title from gl_def where id = " & sID
        CurrentRowItem.ItemConn.CommandText = sSql
        Dim tblResult As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        aResult = tblResult.Rows(0).Item(0)
        Return aResult
    End Function

    ''' <summary>
    ''' The definition data comes from GetDefineData and is passed to TranData unchanged; the result
    ''' is TranData's success flag.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(GetDefineData())
    End Function

    ''' <summary>
    ''' Sends the period number, start date and end date of each period of the row item's year. The
    ''' year is compared as a quoted literal, whereas GetPeriods uses BegYear unquoted.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bReturn As Boolean = False
        Dim sSql As String
        sSql = "SELECT accper" & Me.AppendColName("IntPeriod")
        sSql = sSql & vbCrLf & ",begindt" & Me.AppendColName("StartPeriod")
        sSql = sSql & vbCrLf & ",enddt " & Me.AppendColName("EndPeriod")
        sSql = sSql & vbCrLf & " FROM " & fn_TBName("accper", "")
        sSql = sSql & vbCrLf & " Where uyear = '" & CurrentRowItem.Year & "'"
        sSql = sSql & vbCrLf & " ORDER BY accper"
        bReturn = Me.CurrentTransfer.TranData(sSql)
        Return bReturn
    End Function

    ''' <summary>
    ''' Sends one flat list of auxiliary items from five sources. Customers are typed C, suppliers
    ''' S, employees E, departments D and projects P, and every item is level 1 with no parent and
    ''' is a detail item.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSql As String = ""

        sSql = ""
        ' Only the first branch carries column aliases; UNION takes its output column names from
        ' the first SELECT, so the other branches only have to match position and count.
        sSql = sSql & vbCrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")
        sSql = sSql & vbCrLf & ",compno" & Me.AppendColName("ProjCode")
        sSql = sSql & vbCrLf & ",compname" & Me.AppendColName("ProjName")
        sSql = sSql & vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        sSql = sSql & vbCrLf & ",1" & Me.AppendColName("ProjLevel")
        sSql = sSql & vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
        sSql = sSql & vbCrLf & " FROM " & fn_TBName("customfile", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT 'S'"
        sSql = sSql & vbCrLf & ",compno"
        sSql = sSql & vbCrLf & ",compname"
        sSql = sSql & vbCrLf & ",''"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & " FROM " & fn_TBName("supplyfile", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT 'E'"
        sSql = sSql & vbCrLf & ",empno"
        sSql = sSql & vbCrLf & ",lastname"
        sSql = sSql & vbCrLf & ",''"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & " from " & fn_TBName("employee", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT 'D'"
        sSql = sSql & vbCrLf & ",deptno"
        sSql = sSql & vbCrLf & ",deptname"
        sSql = sSql & vbCrLf & ",''"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & " from " & fn_TBName("dept", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT 'P'"
        sSql = sSql & vbCrLf & ",proj_code"
        sSql = sSql & vbCrLf & ",proj_name"
        sSql = sSql & vbCrLf & ",''"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & " from " & fn_TBName("fg_item", "")
        ' Sorted by type code and then item code, so the order is C, D, E, P, S rather than the
        ' order of the branches.
        sSql = sSql & vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Sends the five auxiliary types, one row for each type whose source table has at least one
    ''' row. DISTINCT over a constant collapses each table to one row, and an empty table gives no
    ''' row for its type.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""

        sSql = ""
        sSql = sSql & vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        sSql = sSql & vbCrLf & " ,'Customer'" & AppendColName("ProjTypeName")
        sSql = sSql & vbCrLf & " from " & fn_TBName("customfile", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT distinct 'S','Supplier'"
        sSql = sSql & vbCrLf & " from " & fn_TBName("supplyfile", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT distinct 'E','Employee'"
        sSql = sSql & vbCrLf & " from " & fn_TBName("employee", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT distinct 'D','Department'"
        sSql = sSql & vbCrLf & " from " & fn_TBName("dept", "")
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT distinct 'P','Project'"
        sSql = sSql & vbCrLf & " from " & fn_TBName("fg_item", "")
        sSql = sSql & vbCrLf & " order by 1"

        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Sends the chart of accounts with category, balance direction and auxiliary assignments. The
    ''' five AcctProjTypeCode columns line up with the type codes of TransferProject: C, S, E, D, P
    ''' in slots 1 to 5.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSql As String = ""

        sSql = "SELECT ac_code" & AppendColName("AcctCode")
        sSql = sSql & vbCrLf & ",ac_name" & AppendColName("AcctName")
        ' The category is the first character of the account code.
        sSql = sSql & vbCrLf & "," & Core.SQLOperator.GetSQLSubString(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate), _
                                                                     "ac_code", _
                                                                     1, _
                                                                     1) & _
                                                                     Me.AppendColName("AcctCate")
        ' Accounts with ac_bala '1' get direction 1 and all others get -1.
        sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "ac_bala='1'" _
                                                            , "1" _
                                                            , "-1" _
                                                            ) & _
                                AppendColName("AcctDC")
        ' This expression and the four after it are added together into one column: each assigned
        ' auxiliary adds 1. An account with ac_char '3' and ac_dept '1' counts 2 and gets type
        ' codes C, NULL, NULL, D, NULL. Because ac_char holds one value, at most one of C, S and E
        ' applies.
        sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_char='3'" _
                                                        , "1" _
                                                        , "0" _
                                                        )
        sSql = sSql & vbCrLf & "+" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_char='4'" _
                                                        , "1" _
                                                        , "0" _
                                                        )
        sSql = sSql & vbCrLf & "+" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_char='5'" _
                                                        , "1" _
                                                        , "0" _
                                                        )
        sSql = sSql & vbCrLf & "+" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_dept='1'" _
                                                        , "1" _
                                                        , "0" _
                                                        )
        sSql = sSql & vbCrLf & "+" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_proj='1'" _
                                                        , "1" _
                                                        , "0" _
                                                        ) & AppendColName("AcctProjCount")
        sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_char='3'" _
                                                        , "'C'" _
                                                        , "NULL" _
                                                        ) & AppendColName("AcctProjTypeCode1")
        sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_char='4'" _
                                                        , "'S'" _
                                                        , "NULL" _
                                                        ) & AppendColName("AcctProjTypeCode2")
        sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_char='5'" _
                                                        , "'E'" _
                                                        , "NULL" _
                                                        ) & AppendColName("AcctProjTypeCode3")
        sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_dept='1'" _
                                                        , "'D'" _
                                                        , "NULL" _
                                                        ) & AppendColName("AcctProjTypeCode4")
        sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "ac_proj='1'" _
                                                        , "'P'" _
                                                        , "NULL" _
                                                        ) & AppendColName("AcctProjTypeCode5")
        sSql = sSql & vbCrLf & " From " & fn_TBName("fg_acco", "")
        sSql = sSql & vbCrLf & " Order by ac_code"

        Return Me.CurrentTransfer.TranData(sSql)


    End Function

    ''' <summary>
    ''' Sends opening balances and quantities as one UNION ALL of six branches. The first rolls each
    ''' account up over its sub-accounts, and the rest give per-auxiliary balances for customers,
    ''' suppliers, employees, departments and projects. All figures include movements of the periods
    ''' before BegPeriod.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSql As String = ""
        Dim sDeAP As String
        Dim i As Integer
        ' Each branch yields eight columns in the same order: account code, five auxiliary slots,
        ' balance and quantity.
        sSql = "SELECT p.ac_code " & AppendColName("AcctCode")
        ' The summary branch leaves all five auxiliary slots empty, so its rows are account
        ' totals.
        For i = 1 To 5
            sSql = sSql & vbCrLf & ",NULL"
            Select Case i
                Case 1
                    sSql = sSql & vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 2
                    sSql = sSql & vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 3
                    sSql = sSql & vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 4
                    sSql = sSql & vbCrLf & AppendColName("AcctProjTypeCode4")
                Case 5
                    sSql = sSql & vbCrLf & AppendColName("AcctProjTypeCode5")
            End Select
        Next

        sDeAP = ""
        ' Adds debit minus credit of each earlier period to the year's movement. With BegPeriod 3
        ' it becomes "+ de_ap01 - cr_ap01 + de_ap02 - cr_ap02", each term wrapped by N2Z; with
        ' BegPeriod 1 it stays empty.
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("b.de_ap" & Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(i, "00"), "0")
        Next i
        ' Inside the sum, the year-start balance is added unsigned, while the movement is first
        ' multiplied by the sign of the sub-account b. The total is then multiplied by the sign of
        ' the parent account p.
        sSql = sSql & vbCrLf & ",sum(" & N2Z("b.bf_bala", "0")
        sSql = sSql & vbCrLf & " + (" & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & " * " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "b.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )
        sSql = sSql & vbCrLf & ")"
        sSql = sSql & vbCrLf & " * " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "p.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    ) & AppendColName("BegBal")

        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("s.acp_ap" & Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" & Format(i, "00"), "0")
        Next i
        ' The quantity follows the same shape from gl_quan, using accepted and paid quantities.
        ' Accounts with no gl_quan row contribute 0 through N2Z.
        sSql = sSql & vbCrLf & ",sum(" & N2Z("s.bf_bala", "0")
        sSql = sSql & vbCrLf & "+ (" & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & "* " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "b.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )
        sSql = sSql & vbCrLf & ")"
        sSql = sSql & vbCrLf & " * " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "p.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    ) & AppendColName("BegQty")
        ' fg_acco b is left-joined to gl_quan so that accounts without quantity data still count
        ' toward the balance.
        sSql = sSql & vbCrLf & " From (" & fn_TBName("fg_acco", "b")
        sSql = sSql & vbCrLf & " left join " & fn_TBName("gl_quan", "s")
        sSql = sSql & vbCrLf & " on b.ac_code = s.ac_code )"
        sSql = sSql & vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
        ' Each parent p collects every account whose code starts with p's code, itself included: p
        ' "1001" gathers "1001" and "100101".
        sSql = sSql & vbCrLf & " on b.ac_code Like p.ac_code + '%' "
        sSql = sSql & vbCrLf & " Group by p.ac_code,p.ac_bala "
        ' Customer branch: accounts with ac_char '3', one row per account and customer with the
        ' customer code in slot 1. Unlike the first branch, the sign of the account is applied
        ' once to the whole expression.
        sSql = sSql & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSql = sSql & vbCrLf & " SELECT f.ac_code "
        sSql = sSql & vbCrLf & ",b.compno,'','','',''"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("b.den_ap" & Format(i, "00"), "0") & " - " & N2Z("b.crn_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )
        ' Customer balances start from baln_init and use the den_/crn_ column family rather than
        ' bf_bala and de_/cr_.
        sSql = sSql & vbCrLf & " * (" & N2Z("b.baln_init", "0") & " + " & N2Z("b.den_sum", "0") & " - " & N2Z("b.crn_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("s.acp_ap" & Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )

        sSql = sSql & vbCrLf & " * (" & N2Z("s.bf_init", "0") & " + " & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sSql = sSql & vbCrLf & "From (" & fn_TBName("cu_total", "b")
        sSql = sSql & vbCrLf & " left join " & fn_TBName("cu_quan", "s")
        ' The quantity table is matched on both customer and account, so a customer's quantity
        ' stays on its own account.
        sSql = sSql & vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code )"
        sSql = sSql & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSql = sSql & vbCrLf & " on f.ac_char='3' and f.ac_code=b.ac_code"
        sSql = sSql & vbCrLf & " group by f.ac_code,b.compno"
        ' Supplier branch: the same calculation over ve_total and ve_quan for accounts with
        ' ac_char '4', with the supplier code in slot 2.
        sSql = sSql & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSql = sSql & vbCrLf & " SELECT f.ac_code "
        sSql = sSql & vbCrLf & ",'',b.compno,'','',''"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("b.den_ap" & Format(i, "00"), "0") & " - " & N2Z("b.crn_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )

        sSql = sSql & vbCrLf & " * (" & N2Z("b.baln_init", "0") & " + " & N2Z("b.den_sum", "0") & " - " & N2Z("b.crn_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("s.acp_ap" & Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                     , "f.ac_bala='1'" _
                                                     , "1" _
                                                     , "-1" _
                                                     )
        sSql = sSql & vbCrLf & " * (" & N2Z("s.bf_init", "0") & " + " & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sSql = sSql & vbCrLf & " From (" & fn_TBName("ve_total", "b")
        sSql = sSql & vbCrLf & " left join " & fn_TBName("ve_quan", "s")
        sSql = sSql & vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code)"
        sSql = sSql & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSql = sSql & vbCrLf & " on f.ac_char='4' and f.ac_code=b.ac_code"
        sSql = sSql & vbCrLf & " group by f.ac_code,b.compno"
        ' Employee branch: accounts with ac_char '5' joined to gl_indi, with the employee in slot
        ' 3. The quantity is fixed at 0 because no quantity table is joined.
        sSql = sSql & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSql = sSql & vbCrLf & " SELECT f.ac_code "
        sSql = sSql & vbCrLf & ",'','',b.indivi,'',''"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("b.de_ap" & Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )

        sSql = sSql & vbCrLf & " * (" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sSql = sSql & vbCrLf & ",0"
        sSql = sSql & vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sSql = sSql & vbCrLf & " ," & fn_TBName("gl_indi", "b")
        sSql = sSql & vbCrLf & " where f.ac_char='5'"
        sSql = sSql & vbCrLf & " and f.ac_code=b.ac_code"
        sSql = sSql & vbCrLf & " group by f.ac_code,b.indivi"
        ' Department branch: accounts with ac_dept '1', with the department in slot 4 and quantity
        ' taken from gl_dequan.
        sSql = sSql & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSql = sSql & vbCrLf & " SELECT f.ac_code "
        sSql = sSql & vbCrLf & ",'','','',b.deptno,''"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("b.de_ap" & Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )
        sSql = sSql & vbCrLf & " * (" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("s.acp_ap" & Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & "," & "sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )
        sSql = sSql & vbCrLf & " * (" & N2Z("s.bf_bala", "0") & " + " & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sSql = sSql & vbCrLf & "From (" & fn_TBName("gl_dept", "b")
        sSql = sSql & vbCrLf & " left join " & fn_TBName("gl_dequan", "s")
        sSql = sSql & vbCrLf & " on b.deptno = s.deptno and b.ac_code = s.ac_code )"
        sSql = sSql & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sSql = sSql & vbCrLf & " on f.ac_dept='1' and f.ac_code=b.ac_code"
        sSql = sSql & vbCrLf & " group by f.ac_code,b.deptno"
        ' Project branch: accounts with ac_proj '1'. It fills the department in slot 4 and the
        ' project in slot 5, and reads the quantity from the qu-named columns of gl_proj itself.
        sSql = sSql & vbCrLf & vbCrLf & " union all" & vbCrLf
        sSql = sSql & vbCrLf & " SELECT f.ac_code "
        sSql = sSql & vbCrLf & ",'','','',b.deptno,b.proj_code"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("b.de_ap" & Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )
        sSql = sSql & vbCrLf & " * (" & N2Z("b.bf_bala", "0") & " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sDeAP = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sDeAP = sDeAP & " + " & N2Z("b.de_quap" & Format(i, "00"), "0") & " - " & N2Z("b.cr_quap" & Format(i, "00"), "0")
        Next i
        sSql = sSql & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                    , "f.ac_bala='1'" _
                                                    , "1" _
                                                    , "-1" _
                                                    )
        sSql = sSql & vbCrLf & " * (" & N2Z("b.bf_qubala", "0") & " + " & N2Z("b.de_qusum", "0") & " - " & N2Z("b.cr_qusum", "0") & sDeAP & ")"
        sSql = sSql & vbCrLf & ")"
        sSql = sSql & vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sSql = sSql & vbCrLf & " ," & fn_TBName("gl_proj", "b")
        sSql = sSql & vbCrLf & " where f.ac_proj='1'"
        sSql = sSql & vbCrLf & " and f.ac_code=b.ac_code"
        sSql = sSql & vbCrLf & " group by f.ac_code,b.deptno,b.proj_code"
        ' The loop appends ",2,3,4,5,6", so rows sort by account code and then by all five
        ' auxiliary slots.
        sSql = sSql & vbCrLf & " Order By 1"
        For i = 1 To 5
            sSql = sSql & vbCrLf & "," & i + 1
        Next
        Return Me.CurrentTransfer.TranData(sSql)

    End Function
    ''' <summary>
    ''' Wraps a column in the null-replacement syntax of the row item's provider, so that a missing
    ''' amount counts as the given default (0 throughout) in the sums.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return Core.SQLOperator.GetSQLIsNull(CType(CurrentRowItem.ExpPara("DBType"), Core.DataProvider.DbCate), sField, sDevalutValue)

    End Function
    ''' <summary>
    ''' Sends account balances for each period from BegPeriod to EndPeriod, one TranData call per
    ''' period. Each query gives opening balance and quantity plus that period's debit and credit,
    ''' rolled up from sub-accounts. It returns False at the first call that fails, leaving later
    ''' periods unsent.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim bReturn As Boolean = False
        Dim sSql As String
        Dim sDeAP As String
        Dim sDeCurAP As String
        Dim sDeQuAP As String
        Dim sCrAP As String
        Dim sCrQuAP As String
        Dim i As Integer
        sSql = ""

        ' Every period gets a fresh query text; nothing is carried over except the row item
        ' settings.
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSql = "SELECT p.ac_code " & AppendColName("Code")
            sSql = sSql & vbCrLf & "," & i & AppendColName("IntPeriod")
            sDeAP = ""
            sDeCurAP = ""
            sCrAP = ""
            ' The opening balance for period i adds movements from period 1 through i - 1 on top
            ' of de_sum - cr_sum. For example, i 4 adds periods 01, 02 and 03. When i
            ' is 1, nothing is added.
            For j = 1 To i - 1
                sDeAP = sDeAP & " + " & N2Z("b.de_ap" & Format(j, "00"), "0") & " - " & N2Z("b.cr_ap" & Format(j, "00"), "0")

            Next
            ' The period's own movement columns: for i 4 these are de_ap04 and cr_ap04, and for
            ' quantities acp_ap04 and pay_ap04.
            sDeCurAP = N2Z("b.de_ap" & Format(i, "00"), "0")
            sCrAP = N2Z("b.cr_ap" & Format(i, "00"), "0")

            sSql = sSql & vbCrLf & ",sum(" & N2Z("b.bf_bala", "0")
            sSql = sSql & vbCrLf & " + (" & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & sDeAP & ")"
            sSql = sSql & vbCrLf & " * " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "b.ac_bala='1'" _
                                                        , "1" _
                                                        , "-1" _
                                                        )
            sSql = sSql & vbCrLf & ")"
            sSql = sSql & vbCrLf & " * " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "p.ac_bala='1'" _
                                                        , "1" _
                                                        , "-1" _
                                                        ) & AppendColName("BegBal")

            ' The opening quantity is built like the opening balance but from gl_quan's accepted
            ' and paid columns for periods 1 through i - 1.
            sDeAP = ""
            sDeQuAP = ""
            sCrQuAP = ""
            For j = 1 To i - 1
                sDeAP = sDeAP & " + " & N2Z("s.acp_ap" & Format(j, "00"), "0") & " - " & N2Z("s.pay_ap" & Format(j, "00"), "0")
            Next

            sDeQuAP = N2Z("s.acp_ap" & Format(i, "00"), "0")
            sCrQuAP = N2Z("s.pay_ap" & Format(i, "00"), "0")


            sSql = sSql & vbCrLf & ",sum(" & N2Z("s.bf_bala", "0")
            sSql = sSql & vbCrLf & "+ (" & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & sDeAP & ")"
            sSql = sSql & vbCrLf & "* " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "b.ac_bala='1'" _
                                                        , "1" _
                                                        , "-1" _
                                                        )
            sSql = sSql & vbCrLf & ")"
            sSql = sSql & vbCrLf & " * " & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                        , "p.ac_bala='1'" _
                                                        , "1" _
                                                        , "-1" _
                                                        ) & AppendColName("BegQty")

            ' The period debit, credit and quantity sums are added over all sub-accounts without
            ' any sign adjustment, unlike BegBal and BegQty.
            sSql = sSql & vbCrLf & ",sum(" & sDeCurAP & ")" & AppendColName("DebitBal")
            sSql = sSql & vbCrLf & ",sum(" & sCrAP & ")" & AppendColName("CreditBal")

            sSql = sSql & vbCrLf & ",sum(" & sDeQuAP & ")" & AppendColName("DebitQty")
            sSql = sSql & vbCrLf & ",sum(" & sCrQuAP & ")" & AppendColName("CreditQty")

            sSql = sSql & vbCrLf & " From (" & fn_TBName("fg_acco", "b")
            sSql = sSql & vbCrLf & " left join " & fn_TBName("gl_quan", "s")
            sSql = sSql & vbCrLf & " on b.ac_code = s.ac_code )"
            sSql = sSql & vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
            ' The same prefix roll-up as in TransferBalance: each parent sums its own code and
            ' every code that starts with it.
            sSql = sSql & vbCrLf & " on b.ac_code Like p.ac_code + '%' "
            sSql = sSql & vbCrLf & " Group by p.ac_code,p.ac_bala "
            sSql = sSql & vbCrLf & " Order by 1 "

            If Not Me.CurrentTransfer.TranData(sSql) Then
                Return bReturn
            End If
        Next
        bReturn = True
        Return bReturn

    End Function

    ''' <summary>
    ''' Sends voucher lines for the period range as one UNION ALL, with one branch per period table
    ''' gl_trn01, gl_trn02 and so on. BegPeriod 2 to EndPeriod 3 reads gl_trn02 and gl_trn03.
    ''' IntPeriod is set to the loop value rather than read from the table.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' The separator goes before every branch after the first, so the text never starts or
            ' ends with UNION ALL.
            If i > CurrentRowItem.BegPeriod Then
                sSql = sSql & vbCrLf & vbCrLf + " UNION ALL " + vbCrLf
            End If
            sSql = sSql & vbCrLf & " Select null" & AppendColName("Flag")
            sSql = sSql & vbCrLf & ",a.tr_date" & AppendColName("MakeDate")
            sSql = sSql & vbCrLf & "," & i & AppendColName("IntPeriod")
            ' The voucher group name is looked up from gl_trtype by type code for each line.
            sSql = sSql & vbCrLf & ",(select type_name from " & fn_TBName("gl_trtype", "") & " Where type_code = a.tr_type) " & Me.AppendColName("VchGroup")
            sSql = sSql & vbCrLf & ",a.tr_num" & AppendColName("GroupNum")
            sSql = sSql & vbCrLf & ",a.tr_bills" & AppendColName("AttachmentCount")
            sSql = sSql & vbCrLf & ",a.ac_code" & AppendColName("AcctCode")

            ' A3_IsOldVer decides which layout is used, and it runs its query again on every
            ' period.
            If A3_IsOldVer() Then
                sSql = sSql & vbCrLf & ",a.tr_custom" & AppendColName("ProjCode1")
                sSql = sSql & vbCrLf & ",a.tr_vendor" & AppendColName("ProjCode2")
                sSql = sSql & vbCrLf & ",a.tr_indivi" & AppendColName("ProjCode3")
                sSql = sSql & vbCrLf & ",a.tr_dept" & AppendColName("ProjCode4")
                sSql = sSql & vbCrLf & ",a.tr_proj" & AppendColName("ProjCode5")
                sSql = sSql & vbCrLf & ",a.tr_note" & AppendColName("Summary")
                sSql = sSql & vbCrLf & ",a.tr_de" & AppendColName("DebitBal")
                sSql = sSql & vbCrLf & ",a.tr_cr" & AppendColName("CreditBal")

                ' The quantity goes to the debit side when tr_de is not null and to the credit
                ' side when tr_cr is not null; a null side gets 0.
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "a.tr_de is null" _
                                                            , "0" _
                                                            , "a.quantity" _
                                                            ) & AppendColName("DebitQty")

                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "a.tr_cr is null" _
                                                            , "0" _
                                                            , "a.quantity" _
                                                            ) & AppendColName("CreditQty")
                sSql = sSql & vbCrLf & ",a.producer" & AppendColName("MakeUser")
                ' The unaliased line id and the constant 0 are columns 19 and 20, so both layouts
                ' yield the same 20 columns that UNION and the final ORDER BY need.
                sSql = sSql & vbCrLf & ",a.id,0 "
                sSql = sSql & vbCrLf & " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
            Else
                ' Each line is left-joined to its split rows in gl_projtr. When a split matches,
                ' its auxiliary codes, note and amounts replace the line's own; an unmatched line
                ' keeps its values. A line with several non-zero splits gives one row per split.
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_custom" _
                                                            , "p.tr_custom" _
                                                            )
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_vendor" _
                                                            , "p.tr_vendor" _
                                                            )
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_indivi" _
                                                            , "p.tr_indivi" _
                                                            )
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_dept" _
                                                            , "p.tr_dept" _
                                                            )
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_proj" _
                                                            , "p.tr_proj" _
                                                            )
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_note" _
                                                            , "p.tr_note" _
                                                            )

                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_de" _
                                                            , "p.tr_de" _
                                                            )
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.tr_cr" _
                                                            , "p.tr_cr" _
                                                            )

                ' A null tr_de on the voucher line still forces 0 here; otherwise the quantity
                ' comes from the split row when there is one.
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "a.tr_de is null" _
                                                            , "0" _
                                                            , SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.quantity" _
                                                            , "p.quantity" _
                                                            ) _
                                                            )
                sSql = sSql & vbCrLf & "," & SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "a.tr_cr is null" _
                                                            , "0" _
                                                            , SQLOperator.GetSQLCase(CType(CurrentRowItem.ExpPara.Item("DBType"), Core.DataProvider.DbCate) _
                                                            , "p.trn_id is null" _
                                                            , "a.quantity" _
                                                            , "p.quantity" _
                                                            ) _
                                                            )

                sSql = sSql & vbCrLf & ",a.producer"
                ' Column 20 carries the split id here, which keeps split rows of the same line in
                ' a stable order.
                sSql = sSql & vbCrLf & ",a.id,p.id "
                sSql = sSql & vbCrLf & " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
                sSql = sSql & vbCrLf & " left join " & fn_TBName("gl_projtr", "p")
                ' Splits are matched on line id and date, and splits with zero debit and zero
                ' credit are left out by the join condition, so those lines keep their own values.
                sSql = sSql & vbCrLf & " on a.id=p.trn_id and a.tr_date=p.tr_date"
                sSql = sSql & vbCrLf & " and (p.tr_cr<>0 or p.tr_de<>0)"
            End If
        Next

        ' Rows sort by date, voucher group and voucher number, then by line id (column 19) and
        ' split id or 0 (column 20).
        sSql = sSql & vbCrLf & " Order by 2,4,5"
        sSql = sSql & vbCrLf & "," & 19
        sSql = sSql & vbCrLf & "," & 20

        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Counts rows of gl_projtr with tr_id 0. The result is True only when the query gives no rows
    ''' or an empty first value, so a count returned as a number, zero included, gives False.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean
        Dim sSql As String
        Dim table As DataTable = Nothing

        sSql = "select count(*)  from " & fn_TBName("gl_projtr", "") & " where tr_id=0"
        CurrentRowItem.ItemConn.CommandText = sSql
        table = CurrentRowItem.ItemConn.GetDataTable()
        If Common.CheckEmpty(table) Then Return True

        If table.Rows(0).Item(0).ToString = "" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sends product classes as a flat list: no parent, level 1, each one a detail class.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean

        Dim sSql As String = ""

        sSql = "SELECT prdclass" & Me.AppendColName("ICCode")
        sSql = sSql & vbCrLf & ",prdname" & Me.AppendColName("ICName")
        sSql = sSql & vbCrLf & ",''" & Me.AppendColName("ICParent")
        sSql = sSql & vbCrLf & ",1" & Me.AppendColName("ICLevel")
        sSql = sSql & vbCrLf & ",1" & Me.AppendColName("ICIsDetail")
        sSql = sSql & vbCrLf & " From " & fn_TBName("prdclass", "")
        sSql = sSql & vbCrLf & " Order by 1"

        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Sends item types as code and name pairs, ordered by code.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim sSql As String = ""

        sSql = ""
        sSql = "SELECT itemtype" & Me.AppendColName("ICTypeCode")
        sSql = sSql & vbCrLf & ",typename" & Me.AppendColName("ICTypeName")
        sSql = sSql & vbCrLf & " From " & fn_TBName("itemtype", "")
        sSql = sSql & vbCrLf & " Order by 1"
        Return Me.CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends items with category, type, model, unit name and plan price; sale and buy prices are
    ''' fixed at 0.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSql As String = ""

        sSql = "SELECT i.itemno" & Me.AppendColName("ICItemCode")
        sSql = sSql & vbCrLf & ",i.itemname" & Me.AppendColName("ICItemName")
        sSql = sSql & vbCrLf & ",i.prdclass" & Me.AppendColName("ICCateCode")
        sSql = sSql & vbCrLf & ",i.itemtype" & Me.AppendColName("ICTypeCode")
        sSql = sSql & vbCrLf & ",i.descript" & Me.AppendColName("ICItemModel")
        sSql = sSql & vbCrLf & ",u.msname" & Me.AppendColName("ICItemUnit")
        sSql = sSql & vbCrLf & ",i.planprc" & Me.AppendColName("PlanPrice")
        sSql = sSql & vbCrLf & ",0" & Me.AppendColName("SalePrice")
        sSql = sSql & vbCrLf & ",0" & Me.AppendColName("BuyPrice")
        ' Maps primtdno to PriceFlag: 1, 2, 4, 5, 6 and 7 become 1, 2, 3, 4, 5 and 6, and every
        ' other value, 3 and NULL included, becomes 2.
        sSql = sSql & vbCrLf & ",case "
        sSql = sSql & vbCrLf & " when primtdno = 1 then 1"
        sSql = sSql & vbCrLf & " when primtdno = 2 then 2"
        sSql = sSql & vbCrLf & " when primtdno = 4 then 3"
        sSql = sSql & vbCrLf & " when primtdno = 5 then 4"
        sSql = sSql & vbCrLf & " when primtdno = 6 then 5"
        sSql = sSql & vbCrLf & " when primtdno = 7 then 6"
        sSql = sSql & vbCrLf & " else 2 "
        sSql = sSql & vbCrLf & " end" & Me.AppendColName("PriceFlag")
        sSql = sSql & vbCrLf & " FROM " & fn_TBName("itemdata", "i")
        sSql = sSql & vbCrLf & ", " & fn_TBName("msunit", "u")
        ' The inner join keeps only units that are their own base unit (msunit equal to um_um), so
        ' an item without such a unit row is not sent.
        sSql = sSql & vbCrLf & " where i.msunit=u.msunit"
        sSql = sSql & vbCrLf & " and u.msunit=u.um_um "
        sSql = sSql & vbCrLf & " Order by 1 "
        Return Me.CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Only warehouses with whtype above 0 are sent; TransferICBal applies the same filter, so
    ''' balances only refer to warehouses that were sent.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSql As String = ""

        sSql = "SELECT warehouse" & Me.AppendColName("ICStockCode")
        sSql = sSql & vbCrLf & ",whname" & Me.AppendColName("ICStockName")
        sSql = sSql & vbCrLf & " FROM " & fn_TBName("warehouse", "")
        sSql = sSql & vbCrLf & " where whtype > 0"
        sSql = sSql & vbCrLf & " Order by 1"
        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    Protected Overrides Function TransferICBussType() As Boolean

        Dim sSql As String = ""
        ' ICBussTypeFlag is 0 for transqual 1 and 1 for every other value, NULL included.
        sSql = "Select transtype" & Me.AppendColName("ICBussCode")
        sSql = sSql & vbCrLf & ",transname" & Me.AppendColName("ICBussName")
        sSql = sSql & vbCrLf & ",case "
        sSql = sSql & vbCrLf & "   when transqual = 1 then 0"
        sSql = sSql & vbCrLf & "   else 1"
        sSql = sSql & vbCrLf & " end" & Me.AppendColName("ICBussTypeFlag")
        sSql = sSql & vbCrLf & " from " & fn_TBName("transtype", "")
        sSql = sSql & vbCrLf & " order by 1"
        Return Me.CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends per-item inventory balances for each period in the range as one UNION ALL, summed over
    ''' all qualifying warehouses. For period 3, rows of periods 1 and 2 form the opening figures,
    ''' period 3 rows form the receipts and issues, and periods 1 to 3 form the closing figures.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSql As String = ""
        Dim i As Integer

        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If i > CurrentRowItem.BegPeriod Then
                sSql = sSql & vbCrLf & vbCrLf + " union all " + vbCrLf
            End If
            sSql = sSql & vbCrLf & " SELECT " & i & AppendColName("ICBalPeriod")
            sSql = sSql & vbCrLf & ",b.itemno" & AppendColName("ICItemCode")
            ' Opening quantity and cost count only rows before period i, as inflow minus outflow.
            sSql = sSql & vbCrLf & ",sum(case when b.accper < " & i & " then " & N2Z("b.inqty", "0") & " else 0 end)"
            sSql = sSql & vbCrLf & "-sum(case when b.accper < " & i & " then " & N2Z("b.outqty", "0") & " else 0 end)" & AppendColName("ICBegQty")
            sSql = sSql & vbCrLf & ",sum(case when b.accper < " & i & " then " & N2Z("b.incost", "0") & " else 0 end)"
            sSql = sSql & vbCrLf & "-sum(case when b.accper < " & i & " then " & N2Z("b.outcost", "0") & " else 0 end)" & AppendColName("ICBegBal")
            ' The cumulative receipt and issue columns are sent as 0 in every branch.
            sSql = sSql & vbCrLf & ",0" & AppendColName("ICSumRecQty")
            sSql = sSql & vbCrLf & ",0" & AppendColName("ICSumRecBal")
            sSql = sSql & vbCrLf & ",0" & AppendColName("ICSumSendQty")
            sSql = sSql & vbCrLf & ",0" & AppendColName("ICSumSendBal")
            sSql = sSql & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.inqty", "0") & "  " & " else 0 end)" & AppendColName("ICRecQty")
            sSql = sSql & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.incost", "0") & " " & " else 0 end)" & AppendColName("ICRecBal")
            sSql = sSql & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.outqty", "0") & " " & " else 0 end)" & AppendColName("ICSendQty")
            sSql = sSql & vbCrLf & ",sum(case when b.accper = " & i & " then " & N2Z("b.outcost", "0") & " else 0 end)" & AppendColName("ICSendBal")
            ' The closing figures need no CASE because the WHERE clause already limits rows to
            ' periods up to i.
            sSql = sSql & vbCrLf & ",sum(" & N2Z("b.inqty", "0") & " - " & N2Z("b.outqty", "0") & ")" & Me.AppendColName("ICEndQty")
            sSql = sSql & vbCrLf & ",sum(" & N2Z("b.incost", "0") & "- " & N2Z("b.outcost", "0") & ")" & Me.AppendColName("ICEndBal")
            ' Cost differences apply only to items with primtdno 1: actual cost minus plan cost,
            ' inflow minus outflow. Other items get 0.
            sSql = sSql & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper < " & i & " then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") - (" & N2Z("b.outcost", "0") & " - " & N2Z("b.outplncost", "0") & ") else 0 end)" & Me.AppendColName("ICBegDiff")
            sSql = sSql & vbCrLf & ",0" & Me.AppendColName("ICSumRecDiff")
            sSql = sSql & vbCrLf & ",0" & Me.AppendColName("ICSumSendDiff")
            sSql = sSql & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") else 0 end)" & Me.AppendColName("ICRecDiff")
            sSql = sSql & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.outcost", "0") & "- " & N2Z("b.outplncost", "0") & ") else 0 end)" & Me.AppendColName("ICSendDiff")
            sSql = sSql & vbCrLf & ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost", "0") & " - " & N2Z("b.inplncost", "0") & ") - (" & N2Z("b.outcost", "0") & " - " & N2Z("b.outplncost", "0") & ") else 0 end)" & Me.AppendColName("ICEndDiff")
            sSql = sSql & vbCrLf & " FROM " & fn_TBName("ec_invtory", "b")
            sSql = sSql & vbCrLf & "," & fn_TBName("itemdata", "i")
            sSql = sSql & vbCrLf & "," & fn_TBName("warehouse", "w")
            ' The period filter makes every branch independent, so one branch per period reuses
            ' the same tables with a different cut-off.
            sSql = sSql & vbCrLf & " where b.accper <= " & i
            sSql = sSql & vbCrLf & " and b.itemno = i.itemno"
            sSql = sSql & vbCrLf & " and b.warehouse = w.warehouse"
            sSql = sSql & vbCrLf & " and w.whtype >0 "
            sSql = sSql & vbCrLf & " group by b.itemno"
        Next i
        ' Sorted by period and then by item code.
        sSql = sSql & vbCrLf & " ORDER BY 1,2"
        Return Me.CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Sends bill lines for the period range: header fields joined with their lines, item plan
    ''' price and partner name. Left joins keep a header without lines, giving a row whose line
    ''' columns are null.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean

        Dim sSql As String = ""
        sSql = "SELECT m.transid" & Me.AppendColName("ICListID")
        sSql = sSql & vbCrLf & ",m.transno" & Me.AppendColName("ICTypeCode")
        sSql = sSql & vbCrLf & ",m.billno" & Me.AppendColName("ICListNo")
        sSql = sSql & vbCrLf & ",m.transdt" & Me.AppendColName("ICListDate")
        sSql = sSql & vbCrLf & ",m.warehouse" & Me.AppendColName("ICStockCode")
        sSql = sSql & vbCrLf & ",'' " & Me.AppendColName("ICSendStockCode")
        sSql = sSql & vbCrLf & ",c.compname" & Me.AppendColName("ICCustomName")
        sSql = sSql & vbCrLf & ",b.itemno" & Me.AppendColName("ICItemCode")
        sSql = sSql & vbCrLf & ",b.prc" & Me.AppendColName("ICPrice")
        sSql = sSql & vbCrLf & ",b.qty" & Me.AppendColName("ICQty")
        sSql = sSql & vbCrLf & ",b.mony" & Me.AppendColName("ICAmount")
        sSql = sSql & vbCrLf & ",i.planprc" & Me.AppendColName("ICPlanPrice")
        sSql = sSql & vbCrLf & ",b.plnmony" & Me.AppendColName("ICPlanAmount")
        sSql = sSql & vbCrLf & ",m.descript" & Me.AppendColName("ICSummary")
        sSql = sSql & vbCrLf & ",m.filinpsn" & Me.AppendColName("ICMaker")
        ' The unaliased line id is column 16, used only so the final ORDER BY keeps lines in order
        ' within each bill.
        sSql = sSql & vbCrLf & ",b.lineid"
        sSql = sSql & vbCrLf & " FROM " & fn_TBName("billhead", "m")
        sSql = sSql & vbCrLf & " left join " & fn_TBName("billbody", "b") & " on m.transid = b.transid "
        sSql = sSql & vbCrLf & " left join " & fn_TBName("itemdata", "i") & " on b.itemno = i.itemno "
        sSql = sSql & vbCrLf & " left join " & fn_TBName("enterprise", "c") & " on m.compno = c.compno "
        ' BETWEEN includes both ends, so BegPeriod 2 to EndPeriod 4 reads periods 2, 3 and 4.
        sSql = sSql & vbCrLf & " Where m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSql = sSql & vbCrLf & " Order By 1,16"
        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' No query is built for purchases; the result is whatever TranData returns for an empty query
    ''' string.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean

        Dim sSql As String = ""
        Return Me.CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' Like TransferIC_Buy, sales send an empty query string and return TranData's result for it.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean

        Dim sSql As String = ""
        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Wages also send an empty query string; the return value is TranData's result.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean

        Dim sSql As String = ""
        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    ''' <summary>
    ''' Derives the class tree from code prefixes. For codes "01", "0101" and "010101", class
    ''' "010101" gets parent "0101" (the longest proper prefix), level 3 (three codes are prefixes
    ''' of it, itself included) and detail flag 1. "0101" gets detail flag 0 because "010101" starts
    ''' with it.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSql As String = ""

        sSql = "select c.class_code" & Me.AppendColName("FACode")
        sSql = sSql & vbCrLf & ",c.class_name" & Me.AppendColName("FAName")
        ' The unaliased fa_class in each subquery refers to the inner table, and c to the outer
        ' row. A top-level class has no proper prefix, so its parent is NULL.
        sSql = sSql & vbCrLf & ",(select max(class_code) "
        sSql = sSql & vbCrLf & " from " & fn_TBName("fa_class", "")
        sSql = sSql & vbCrLf & " where c.class_code like class_code+'%'"
        sSql = sSql & vbCrLf & " and class_code <>c.class_code)" & Me.AppendColName("FAParent")
        sSql = sSql & vbCrLf & ",(select count(*) "
        sSql = sSql & vbCrLf & " from " & fn_TBName("fa_class", "")
        sSql = sSql & vbCrLf & " where c.class_code like class_code+'%')" & Me.AppendColName("FALevel")
        ' The count includes the class itself, so more than one match means the class has children
        ' and is not a detail class.
        sSql = sSql & vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sSql = sSql & vbCrLf & " from " & fn_TBName("fa_class", "")
        sSql = sSql & vbCrLf & " where class_code like c.class_code+'%')" & Me.AppendColName("FAIsDetail")
        ' The alias is passed inside the table name; fn_TBName returns the text unchanged, giving
        ' "fa_class c".
        sSql = sSql & vbCrLf & " from " & fn_TBName("fa_class c", "")
        sSql = sSql & vbCrLf & " order by 1"

        Return Me.CurrentTransfer.TranData(sSql)

    End Function


    ''' <summary>
    ''' Sends asset cards. The asset code serves as both card number and asset code, and the
    ''' depreciation method name is looked up from fa_method; an unmatched method gives NULL.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean

        Dim sSql As String = ""
        sSql = "select c.class_code" & Me.AppendColName("FACate")
        sSql = sSql & vbCrLf & ",c.fa_code" & Me.AppendColName("FACardNO")
        sSql = sSql & vbCrLf & ",c.fa_code" & Me.AppendColName("FACode")
        sSql = sSql & vbCrLf & ",c.fa_name" & Me.AppendColName("FAName")
        sSql = sSql & vbCrLf & ",c.spec" & Me.AppendColName("FAModel")
        sSql = sSql & vbCrLf & ",c.unit" & Me.AppendColName("FAUnit")
        sSql = sSql & vbCrLf & ",c.quantity" & Me.AppendColName("FAQty")
        sSql = sSql & vbCrLf & ",c.begindate" & Me.AppendColName("FADate")
        sSql = sSql & vbCrLf & ",(select meth_name from " & fn_TBName("fa_method", "") & " where meth_code = c.method)" & Me.AppendColName("FADeprMethod")
        ' depyears is multiplied by 12, so FAYear is a count of months: 5 years gives 60.
        sSql = sSql & vbCrLf & ",c.depyears*12" & Me.AppendColName("FAYear")
        sSql = sSql & vbCrLf & ",c.cost" & Me.AppendColName("FAOrgValue")
        sSql = sSql & vbCrLf & ",c.accumu" & Me.AppendColName("FASumDepr")
        sSql = sSql & vbCrLf & ",c.rate" & Me.AppendColName("FARate")
        sSql = sSql & vbCrLf & " from " & fn_TBName("fa_card", "c")
        sSql = sSql & vbCrLf & " order by 1,2"
        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean

        Dim sSql As String = ""
        ' Sends depreciation records for the period range from fa_change, one row per asset and
        ' month. Voucher group and number are sent empty.
        sSql = "select mon" & Me.AppendColName("FAPeriod")
        sSql = sSql & vbCrLf & ",enterdate" & Me.AppendColName("FADate")
        sSql = sSql & vbCrLf & ",fa_code" & Me.AppendColName("FACardNo")
        sSql = sSql & vbCrLf & ",newcost" & Me.AppendColName("FABegOrgValue")
        ' Example: newdepvalu 100, newcost 12000 and newremain 2000 give a rate of 100 / 10000 =
        ' 0.01. A row where newcost equals newremain gets a NULL rate.
        sSql = sSql & vbCrLf & ",newdepvalu/nullif(newcost-newremain,0)" & Me.AppendColName("FACurRate")
        sSql = sSql & vbCrLf & ",newdepvalu" & Me.AppendColName("FACurDepr")
        sSql = sSql & vbCrLf & ",''" & Me.AppendColName("FAGroup")
        sSql = sSql & vbCrLf & ",''" & Me.AppendColName("FAGroupNum")
        sSql = sSql & vbCrLf & " from " & fn_TBName("fa_change", "")
        ' Only changes of type 11 with no way value are taken, and mon is limited to BegPeriod
        ' through EndPeriod inclusive.
        sSql = sSql & vbCrLf & " where chan_type=11"
        sSql = sSql & vbCrLf & " and way is null"
        sSql = sSql & vbCrLf & " and mon between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSql = sSql & vbCrLf & " order by 1,3"
        Return Me.CurrentTransfer.TranData(sSql)

    End Function
End Class
