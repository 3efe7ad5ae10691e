' Reads general ledger, inventory and fixed asset data from Sybase account databases and passes it
' to CurrentTransfer.TranData as SQL text. InstallResults finds an installed server through an ini
' file located from the registry, and AutoGet records the database type from the chosen parameter.
' GetAccounts then lists account databases through OnLoadAcct or OnLoadAcctMore. It gives each
' FinRowItem its own connection and a DBType entry in ExpPara. Every later query runs on
' CurrentRowItem.ItemConn, and the fragment helpers N2Z, GetSQLCase and GetSQLSubString read that
' DBType, so the Get and Transfer methods need CurrentRowItem to come from GetAccounts.
Imports System.IO
Imports Core
Imports Core.SQLOperator
Imports Core.Enums
Imports Extend
Imports Std


Public Class GrandA3Sybase
    Inherits Std.LibFinCollect
  
    ''' <summary>
    ''' Set by OnLoadAcct to the name of the directory database when the configured type is
    ''' SQLServer, and to an empty string for any other type.
    ''' </summary>
    Private m_DBName As String

    ''' <summary>
    ''' Fixes the database type to Sybase first, then fills the three checker lists of CheckService.
    ''' Each Checker pairs a numeric code with a name. Most names are tables that the Transfer
    ''' methods below query, such as fg_acco, gl_quan and gl_trtype, and one table can appear under
    ''' several codes, as fg_acco does.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase
        '总账检查项
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "cu_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "cu_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "ve_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "ve_total"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_indi"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_dequan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "gl_proj"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "fg_acco"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "gl_quan"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, "accper"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "customfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "supplyfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "employee"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "fg_item"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "customfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "supplyfile"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "employee"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "dept"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "fg_item"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "gl_trtype"))

        '再加上库存检查项
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "ICBal"))
        ' The inventory entries name the tables read by the IC transfers: ec_invtory, itemdata and
        ' warehouse for TransferICBal, and billhead, billbody and enterprise for TransferICList.
        ' ICBal and ICVch are not table names in any query here.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "ICVch"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, "prdclass"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, "itemtype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "msunit"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, "warehouse"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "transtype"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "ec_invtory"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "warehouse"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "billhead"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "billbody"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "itemdata"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "enterprise"))

        '加入固定资产检查项
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, "fa_class"))
        ' Together with the fa_class entry these name the three tables read by the fixed asset
        ' transfers; fa_method, which TransferFA_Card also reads, has no entry.
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "fa_card"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "fa_change"))
    End Sub

    ''' <summary>
    ''' Expects CurrentSearchResult.Parameter in the "server|type" form built by InstallResults and
    ''' copies the second field into DataBaseType. An empty parameter, which InstallResults produces
    ''' when the ini vendor is not SYB, leaves the type unchanged. The function returns False on
    ''' both paths.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim Result As Boolean = False
        If CurrentSearchResult.Parameter = "" Then Return Result
        Dim sTempArray As Object = Split(CurrentSearchResult.Parameter, "|")
        ' Split gives a zero-based array, so index 1 is the text after the first bar: for "SRV1|x"
        ' it is "x", converted to the enum on assignment. A parameter with no bar has no element
        ' 1, and the indexing throws.
        CurrentMainConfig.DataBaseType = sTempArray(1)
        Result = False
        Return Result
    End Function

    ''' <summary>
    ''' Returns at most one search entry, and only when Database.ini exists under the root folder
    ''' read from the registry.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim Results As List(Of Std.SearchParameter) = Nothing
        Dim ResultItems As New List(Of Std.SearchParameter)
        Dim strLMDBServer As String
        Dim sLMDBFile As String
        Dim strName As String
        Dim strPath As String
        Dim strSoft As String
        Dim sTmp As String
        Dim strVer As String
        Dim sKeepFolder As New ArrayList
        strName = ""
        ' The client key is read first, and an empty result falls back to the middle-server key.
        ' If both are empty the ini path becomes "\DBcnt\Database.ini", which is rooted at the
        ' current drive.
        strPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\A3Client", "Root")
        If strPath = "" Then
            '有可能是管理前台 或者是二级中心站框架安装
            strPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\A3MidServer", "Root")
        End If
        sLMDBFile = strPath & "\DBcnt\Database.ini"

        If File.Exists(sLMDBFile) Then
            '先处理国际版
            strName = "A3-ERP国际版"
            sTmp = ""
            ' Fullname holds the name of the ini section with the server settings; it is used
            ' below as the section for ServerName.
            strSoft = FileOperator.ReadProFile(sLMDBFile, "Database", "Fullname")
            strLMDBServer = ""
            ' Only the first three upper-cased letters of Vendor are compared, so "sybase" becomes
            ' "SYBASE", then "SYB", and matches.
            strVer = UCase(FileOperator.ReadProFile(sLMDBFile, "Database", "Vendor"))
            strVer = Left(strVer, 3)
            If strVer = "SYB" Then
                strName = strName & "@(" & GetDatabaseDisplayName(DataProvider.DbCate.Sybase) & ")"
                strLMDBServer = FileOperator.ReadProFile(sLMDBFile, strSoft, "ServerName")
                ' Joins the server name and the Sybase enum value with a bar, which is the layout
                ' AutoGet splits.
                sTmp = strLMDBServer & "|" & DataProvider.DbCate.Sybase
            End If
            ' strName already holds the base label before the vendor test, so this condition holds
            ' here in every case. A vendor other than SYB still adds an entry, with an empty
            ' parameter.
            If strName <> "" Then ResultItems.Add(New Std.SearchParameter(strName, sTmp))
        End If

        Results = ResultItems
        Return Results
    End Function

    ''' <summary>
    ''' Picks the account source by AccountLoadCate: the first load reads the user and year tables
    ''' through OnLoadAcct, and any other load scans the server through OnLoadAcctMore. Both build
    ''' the same nine columns, which this loop maps onto FinRowItem. An empty or missing table
    ''' returns Nothing, not an empty list.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim Results As List(Of Std.FinRowItem) = Nothing
        Dim ResultItems As New List(Of Std.FinRowItem)
        Dim loadRow As FinRowItem
        Dim tb As DataTable = Nothing

        If AccountLoadCate = StdEnum.LoadCate.First Then
            tb = OnLoadAcct()
        Else
            tb = OnLoadAcctMore()
        End If
        If Common.CheckEmpty(tb) Then Return Results

        For i = 0 To tb.Rows.Count - 1
            loadRow = New FinRowItem()
            loadRow.Code = tb.Rows(i)("ZtBh")
            loadRow.Name = tb.Rows(i)("ZtName")
            loadRow.CompanyName = tb.Rows(i)("DispName")
            ' DBType is kept in ExpPara because N2Z, GetSQLCase and GetSQLSubString calls read it
            ' back with CInt to build database-specific SQL for this account.
            loadRow.ExpPara.Add("DBType", tb.Rows(i)("DBType"))
            ' Each account gets its own provider aimed at the database in its row, so later
            ' queries run against that account and not against the MainConn used for listing.
            loadRow.ItemConn = ConnectService.Instance.CreateProvider(CInt(tb.Rows(i)("DBType")), tb.Rows(i)("Database"), tb.Rows(i)("ServerName"), tb.Rows(i)("UID"), tb.Rows(i)("PWD"))
            ResultItems.Add(loadRow)
        Next
        Results = ResultItems
        Return Results
    End Function

    ''' <summary>
    ''' Describes one database file as a one-row account table, or defers to OnLoadAcct when the
    ''' name matches the directory database in any letter case. An empty argument falls back to the
    ''' configured DataBase name. A path that does not exist yields the columns with no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim TempTB As New DataTable
        Dim AcctTB As DataTable = Nothing
        Dim Row As DataRow

        AcctTB = New DataTable
        AcctTB.TableName = "AcctData"
        AcctTB.Columns.Add("ZtBh")
        AcctTB.Columns.Add("ZtName")
        AcctTB.Columns.Add("Database")
        AcctTB.Columns.Add("ServerName")
        AcctTB.Columns.Add("DBType")
        ' The DBType column gets an explicit type, and GetAccounts converts whatever is stored in
        ' it with CInt.
        AcctTB.Columns("DBType").DataType = GetType(System.Data.DbType)
        AcctTB.Columns.Add("UID")
        AcctTB.Columns.Add("PWD")
        AcctTB.Columns.Add("DispName")

        If sFile = "" Then sFile = CurrentMainConfig.ConnectParamter.DataBase
        If UCase(sFile) = "NGSOFT" Then
            Return OnLoadAcct()
        Else
            If File.Exists(sFile) Then
                Row = AcctTB.NewRow
                ' ZtBh takes two characters from the fifth position of the file name without
                ' extension, and DispName takes the last four. For ACCT07XY.db the name is
                ' ACCT07XY, so ZtBh is "07" and DispName is "07XY".
                Row.Item("ZtBh") = Mid(FileOperator.GetFileNameWOExt(sFile), 5, 2)
                Row.Item("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                ' ServerName and Database both hold the full file path, so the provider made in
                ' GetAccounts receives the file in both arguments.
                Row.Item("ServerName") = sFile
                Row.Item("Database") = sFile
                Row.Item("DBType") = CurrentMainConfig.DataBaseType
                Row.Item("UID") = CurrentMainConfig.ConnectParamter.User
                Row.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                Row.Item("DispName") = Microsoft.VisualBasic.Right(FileOperator.GetFileNameWOExt(sFile), 4)
                AcctTB.Rows.Add(Row)
            End If
            Return AcctTB
        End If
    End Function

    ''' <summary>
    ''' Finds account databases by their content. It lists every database on the server except the
    ''' named system and sample ones, then keeps those that hold a user table named ACCPER. Each
    ''' found name fills ZtName, Database and DispName, the server and login come from
    ''' ConnectParamter, and ZtBh stays empty.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim DBName As String
        Dim sTmp As String
        Dim ArrayName As ArrayList
        Dim TempTB As New DataTable
        Dim DataTb As New DataTable
        Dim Row As DataRow
        Dim i As Integer
        
        ArrayName = New ArrayList
        TempTB = New DataTable
        DataTb = New DataTable
        TempTB.TableName = "AcctData"
        TempTB.Columns.Add("ZtBh")
        TempTB.Columns.Add("ZtName")
        TempTB.Columns.Add("Database")
        TempTB.Columns.Add("ServerName")
        TempTB.Columns.Add("DBType")
        TempTB.Columns("DBType").DataType = GetType(System.Data.DbType)
        TempTB.Columns.Add("UID")
        TempTB.Columns.Add("PWD")
        TempTB.Columns.Add("DispName")

        DBName = ""
        ' Assigning the function name makes TempTB the return value. The Exit Function taken when
        ' no databases are listed therefore returns the empty column layout instead of Nothing.
        OnLoadAcctMore = TempTB

        With CurrentMainConfig
            ' MainConn is replaced with a connection to master because sysdatabases is read there.
            ' The per-database checks below reach each database by three-part names through this
            ' same connection.
            .MainConn = ConnectService.Instance.CreateProvider(.DataBaseType, "master", .ConnectParamter.Server, .ConnectParamter.User, .ConnectParamter.Password)
            '再取所有的NGsoft库
            sTmp = " Select name "
            sTmp = sTmp & " from sysdatabases "
            ' The exclusion compares upper-cased names, so these system and sample names are
            ' skipped in any letter case.
            sTmp = sTmp & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sTmp = sTmp & " Order by name "
            .MainConn.CommandText = sTmp
            DataTb = .MainConn.GetDataTable

            sTmp = ""
            For i = 0 To DataTb.Rows.Count - 1
                ' Builds one SELECT per database, joined by union all. For databases A and B the
                ' text is select 'A' n1 from [A].dbo.sysobjects where ... union all select 'B' n1
                ' from [B].dbo.sysobjects where .... Each database with an ACCPER user table
                ' contributes one row that carries its own name.
                If sTmp <> "" Then sTmp = sTmp & vbCrLf & " union all "
                sTmp = sTmp & " select '" & Common.FormatValue(DataTb.Rows(i)(0), iDataFormat.StringFormat, Nothing, -1) & "' n1"
                sTmp = sTmp & " from [" & Common.FormatValue(DataTb.Rows(i)(0), iDataFormat.StringFormat, Nothing, -1) & "].dbo.sysobjects "
                sTmp = sTmp & " where upper(name) ='ACCPER' and type ='U'"
            Next
        ' Order by 1 is appended once after the last branch and sorts the whole union by database
        ' name. An empty string here means sysdatabases returned no rows.
        If sTmp <> "" Then sTmp = sTmp & " order by 1" Else Exit Function
        .MainConn.CommandText = sTmp
        DataTb = .MainConn.GetDataTable
        If Common.CheckEmpty(DataTb) Then Return TempTB
        For i = 0 To DataTb.Rows.Count - 1
            Row = TempTB.NewRow
            Row("ZtBh") = ""
            Row("ZtName") = DataTb.Rows(i)(0)
            Row.Item("ServerName") = .ConnectParamter.Server
            Row.Item("Database") = DataTb.Rows(i)(0)
            Row.Item("DBType") = .DataBaseType
            Row.Item("UID") = .ConnectParamter.User
            Row.Item("PWD") = .ConnectParamter.Password
            Row.Item("DispName") = DataTb.Rows(i)(0)
            TempTB.Rows.Add(Row)
        Next
        End With

        Return TempTB
    End Function

    ''' <summary>
    ''' Reads the account list from the directory database opened below: one row per user code and
    ''' year, joined from ngusers and ngyeardb and ordered by code, then year. The latest year of
    ''' each code uses the stored database name, and every earlier year uses that name with the year
    ''' appended.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim sUcode As String
        Dim sDBName As String
        Dim sUName As String
        Dim sTmp As String
        Dim lyear As Long
        Dim TempTB As New DataTable
        Dim AcctTB As DataTable = Nothing
        Dim Row As DataRow
        Dim i As Integer

        AcctTB = Nothing
        With CurrentMainConfig
            .MainConn = ConnectService.Instance.CreateProvider(.DataBaseType, "NGSoft", .ConnectParamter.Server, .ConnectParamter.User, .ConnectParamter.Password)

            ' Under the Sybase type set in Initial this leaves m_DBName empty.
            m_DBName = IIf(CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer, "NGSoft", "")
            sTmp = "SELECT u.ucode"
            sTmp = sTmp & ",u.uname"
            sTmp = sTmp & ",y.uyear"
            sTmp = sTmp & ",u.dbname"
            ' The correlated subquery finds the highest uyear for the same ucode, which the loop
            ' compares with each row's year to choose the database name.
            sTmp = sTmp & ",(select max(uyear) from " & fn_TBName("ngyeardb") & " where ucode = u.ucode) myear"
            sTmp = sTmp & " FROM " & fn_TBName("ngusers", "u")
            sTmp = sTmp & "," & fn_TBName("ngyeardb", "y")
            sTmp = sTmp & " WHERE u.ucode = y.ucode "
            sTmp = sTmp & " ORDER BY u.ucode,y.uyear"
            .MainConn.CommandText = sTmp
            TempTB = .MainConn.GetDataTable

            AcctTB = New DataTable
            AcctTB.TableName = "AcctData"
            AcctTB.Columns.Add("ZtBh")
            AcctTB.Columns.Add("ZtName")
            AcctTB.Columns.Add("Database")
            AcctTB.Columns.Add("ServerName")
            AcctTB.Columns.Add("DBType")
            AcctTB.Columns("DBType").DataType = GetType(System.Data.DbType)
            AcctTB.Columns.Add("UID")
            AcctTB.Columns.Add("PWD")
            AcctTB.Columns.Add("DispName")

            ' Exit Function returns the function's own return variable, which is never assigned,
            ' so an empty query result gives Nothing rather than the empty AcctTB.
            If Common.CheckEmpty(TempTB) Then Exit Function
            For i = 0 To TempTB.Rows.Count - 1
                ' Rows whose ucode formats to an empty string are skipped.
                If Common.FormatValue(TempTB.Rows(i)(0), iDataFormat.StringFormat, Nothing, -1) <> "" Then
                    sUcode = Common.FormatValue(TempTB.Rows(i)(0), iDataFormat.StringFormat, Nothing, -1)
                    lyear = Common.FormatValue(TempTB.Rows(i)(2), iDataFormat.StringFormat, Nothing, -1)
                    sUName = Common.FormatValue(TempTB.Rows(i)(1), iDataFormat.StringFormat, Nothing, -1)
                    sDBName = Common.FormatValue(TempTB.Rows(i)(3), iDataFormat.StringFormat, Nothing, -1)

                    Row = AcctTB.NewRow
                    Row.Item("ZtBh") = sUcode
                    ' ZtName joins code, year and user name: ucode 001, uyear 7 and uname Main
                    ' give "001|7 Main".
                    Row.Item("ZtName") = sUcode & "|" & lyear & " " & sUName
                    Row.Item("ServerName") = .ConnectParamter.Server
                    ' For dbname acct with years 7 and 8 under one code, myear is 8. The year 8
                    ' row gets Database acct and the year 7 row gets acct7.
                    Row.Item("Database") = IIf(lyear = Common.FormatValue(TempTB.Rows(i)(4), iDataFormat.IntFormat, Nothing, -1), sDBName, sDBName & lyear)
                    Row.Item("DBType") = .DataBaseType
                    Row.Item("UID") = .ConnectParamter.User
                    Row.Item("PWD") = .ConnectParamter.Password
                    Row.Item("DispName") = sUName
                    AcctTB.Rows.Add(Row)
                End If
            Next
        End With
        Return AcctTB

    End Function
    ''' <summary>
    ''' Returns the table name unchanged, or followed by a space and the alias, so
    ''' fn_TBName("fg_acco", "b") gives "fg_acco b". No owner or database prefix is added.
    ''' </summary>
    Private Function fn_TBName(sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sRet As String
        sRet = sTableName

        If sAliasName <> "" Then
            sRet = sRet & " " & sAliasName
        End If

        Return sRet
    End Function
    ''' <summary>
    ''' No company name is read for this source; an empty string is returned.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' Takes the distinct first four characters of tr_date in style 102, which starts with the
    ''' year, from the period 1 voucher table gl_trn01. It then returns every year from the lowest
    ''' to the highest found and fills gaps: years Y and Y+2 in the data give Y, Y+1 and Y+2.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim Results As List(Of Integer) = Nothing
        Dim begyear As Integer, endyear As Integer
        Dim iROW As Integer
        Dim ResultItems As New List(Of Integer)
        Dim sTmp As String
        sTmp = "select distinct " & GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), "convert(varchar(10),tr_date,102)", 1, 4)
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("gl_trn01")
        sTmp = sTmp & vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sTmp
        Dim tb = CurrentRowItem.ItemConn.GetDataTable
        ' A voucher table with no rows returns Nothing.
        If Common.CheckEmpty(tb) Then Return Results

        ' The query sorts on this column, so the first and last rows hold the lowest and highest
        ' years; the text converts to Integer on assignment.
        begyear = tb.Rows(0)(0)
        endyear = tb.Rows(tb.Rows.Count - 1)(0)

        For iROW = begyear To endyear
            ResultItems.Add(iROW)
        Next

        Results = ResultItems
        Return Results
    End Function

    ''' <summary>
    ''' Returns the periods listed in accper for BegYear, in ascending order, starting from the
    ''' value stored as option 1 in gl_def. With option 1 equal to 3 and periods 1 to 12 defined,
    ''' the result is 3 through 12.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim Results As List(Of Integer) = Nothing
        Dim sTmp As String = ""
        Dim datatmp As DataTable = Nothing
        Dim ResultItems As New List(Of Integer)

        sTmp = "select accper "
        sTmp = sTmp + " from " & fn_TBName("accper")
        sTmp = sTmp + " where uyear= " & CurrentRowItem.BegYear
        ' A3_Option runs its own query on the same ItemConn while this string is still being
        ' built, so it finishes before CommandText is set for this query.
        sTmp = sTmp + " and accper >=" & Common.FormatValue(A3_Option("1"), iDataFormat.IntFormat, 0, -1)
        sTmp = sTmp + " order by accper"

        CurrentRowItem.ItemConn.CommandText = sTmp
        datatmp = CurrentRowItem.ItemConn.GetDataTable

        If Common.CheckEmpty(datatmp) Then Return Results

        For i = 0 To datatmp.Rows.Count - 1
            ResultItems.Add(datatmp.Rows(i)(0))
        Next

        Results = ResultItems
        Return Results
    End Function

    ''' <summary>
    ''' Reads the title of the gl_def row whose id is sID, with the id inserted unquoted. When no
    ''' row matches, Rows(0) throws.
    ''' </summary>
    Private Function A3_Option(ByVal sID As String) As String
        Dim dtTmp As DataTable
        Dim sTmp As String

        sTmp = "select title from gl_def where id = " & sID
        CurrentRowItem.ItemConn.CommandText = sTmp
        dtTmp = CurrentRowItem.ItemConn.GetDataTable
        Return dtTmp.Rows(0)(0)
    End Function
    Protected Overrides Function TransferDefine() As Boolean
        ' Passes the data from GetDefineData straight to TranData, with no query of its own.
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Selects the number, start date and end date of each period of CurrentRowItem.Year, with the
    ''' year written as a quoted literal.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String

        sTmp = "SELECT accper" & AppendColName("IntPeriod")
        sTmp = sTmp & vbCrLf & ",begindt" & AppendColName("StartPeriod")
        sTmp = sTmp & vbCrLf & ",enddt " & AppendColName("EndPeriod")
        sTmp = sTmp & vbCrLf & " FROM " & fn_TBName("accper")
        sTmp = sTmp & vbCrLf & " Where uyear = '" & CurrentRowItem.Year & "'"
        sTmp = sTmp & vbCrLf & " ORDER BY accper"

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' Unions customers, suppliers, employees, departments and project items into one flat list
    ''' tagged C, S, E, D and P. Each item is level 1, marked as detail, with no parent. Only the
    ''' first SELECT carries AppendColName labels because a union takes its column names from its
    ''' first branch; the other branches only keep the same six positions.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sTmp As String = ""
        sTmp = ""

        sTmp = sTmp & vbCrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")
        sTmp = sTmp & vbCrLf & ",compno" & AppendColName("ProjCode")
        sTmp = sTmp & vbCrLf & ",compname" & AppendColName("ProjName")
        sTmp = sTmp & vbCrLf & ",''" & AppendColName("ProjParentCode")
        sTmp = sTmp & vbCrLf & ",1" & AppendColName("ProjLevel")
        sTmp = sTmp & vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sTmp = sTmp & vbCrLf & " FROM " & fn_TBName("customfile")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT 'S'"
        sTmp = sTmp & vbCrLf & ",compno"
        sTmp = sTmp & vbCrLf & ",compname"
        sTmp = sTmp & vbCrLf & ",''"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & " FROM " & fn_TBName("supplyfile")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT 'E'"
        sTmp = sTmp & vbCrLf & ",empno"
        sTmp = sTmp & vbCrLf & ",lastname"
        sTmp = sTmp & vbCrLf & ",''"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("employee")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT 'D'"
        sTmp = sTmp & vbCrLf & ",deptno"
        sTmp = sTmp & vbCrLf & ",deptname"
        sTmp = sTmp & vbCrLf & ",''"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("dept")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT 'P'"
        sTmp = sTmp & vbCrLf & ",proj_code"
        sTmp = sTmp & vbCrLf & ",proj_name"
        sTmp = sTmp & vbCrLf & ",''"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & ",1"
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fg_item")
        ' Sorting by type letter and then code keeps each type's items together.
        sTmp = sTmp & vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(sTmp)
    End Function

    ''' <summary>
    ''' Emits one row per type from the same five tables. DISTINCT over constant columns collapses
    ''' each table to a single row, so a table with no rows contributes no type. The letters match
    ''' those used by TransferProject and TransferAccount.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sTmp As String = ""
        sTmp = ""

        sTmp = sTmp & vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        sTmp = sTmp & vbCrLf & " ,'客户核算'" & AppendColName("ProjTypeName")
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("customfile")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT distinct 'S','供应商核算'"
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("supplyfile")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT distinct 'E','人员核算'"
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("employee")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT distinct 'D','部门核算'"
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("dept")
        sTmp = sTmp & vbCrLf & " union all"
        sTmp = sTmp & vbCrLf & " SELECT distinct 'P','项目核算'"
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fg_item")
        sTmp = sTmp & vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(sTmp)
    End Function

    ''' <summary>
    ''' Maps fg_acco to the chart of accounts. AcctCate is the first character of ac_code, and
    ''' AcctDC is 1 when ac_bala is '1' and -1 otherwise. Five CASE columns place the letters C, S,
    ''' E, D and P in fixed slots 1 to 5.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "SELECT ac_code" & AppendColName("AcctCode")
        sTmp = sTmp & vbCrLf & ",ac_name" & AppendColName("AcctName")
        sTmp = sTmp & vbCrLf & "," & GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), "ac_code", 1, 1) & AppendColName("AcctCate")
        sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_bala='1'", "1", "-1") & AppendColName("AcctDC")
        ' AcctProjCount adds one for each flag that is set: ac_char '3' with ac_dept '1' gives 1 +
        ' 0 + 0 + 1 + 0 = 2. Because ac_char holds a single value, at most one of the first three
        ' terms is 1.
        sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='3'", "1", "0")
        sTmp = sTmp & vbCrLf & "+" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='4'", "1", "0")
        sTmp = sTmp & vbCrLf & "+" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='5'", "1", "0")
        sTmp = sTmp & vbCrLf & "+" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_dept='1'", "1", "0")
        sTmp = sTmp & vbCrLf & "+" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_proj='1'", "1", "0") & AppendColName("AcctProjCount")
        ' Each slot holds only its own letter or NULL, so account slots line up with the ProjCode
        ' positions in TransferVoucher and the five code columns in TransferBalance.
        sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='3'", "'C'", "NULL") & AppendColName("AcctProjTypeCode1")
        sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='4'", "'S'", "NULL") & AppendColName("AcctProjTypeCode2")
        sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_char='5'", "'E'", "NULL") & AppendColName("AcctProjTypeCode3")
        sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_dept='1'", "'D'", "NULL") & AppendColName("AcctProjTypeCode4")
        sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ac_proj='1'", "'P'", "NULL") & AppendColName("AcctProjTypeCode5")
        sTmp = sTmp & vbCrLf & " From " & fn_TBName("fg_acco")
        sTmp = sTmp & vbCrLf & " Order by ac_code"

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' Builds one union of six branches for the opening position at BegPeriod: account totals
    ''' rolled up over child accounts, then customer, supplier, individual, department and project
    ''' detail. Each branch returns the account code, five type slots, an opening amount and an
    ''' opening quantity, and the union goes to TranData in a single call.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "SELECT p.ac_code " & AppendColName("AcctCode")
        ' The account branch has no type detail, so its five slots are NULL. These columns are
        ' where the union gets its slot names.
        For i = 1 To 5
            sTmp = sTmp & vbCrLf & ",NULL"
            Select Case i
                Case 1
                    sTmp = sTmp & vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 2
                    sTmp = sTmp & vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 3
                    sTmp = sTmp & vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 4
                    sTmp = sTmp & vbCrLf & AppendColName("AcctProjTypeCode4")
                Case 5
                    sTmp = sTmp & vbCrLf & AppendColName("AcctProjTypeCode5")
            End Select
        Next

        Dim sImp As String = ""
        ' sImp adds the movement of every period before BegPeriod. With BegPeriod 3 it holds +
        ' de_ap01 - cr_ap01 + de_ap02 - cr_ap02, each field wrapped by N2Z. With BegPeriod 1 it
        ' stays empty.
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        ' For a child b the amount is bf_bala plus its net movement times b's sign, and the sum is
        ' then multiplied by the parent p's sign. For bf_bala 100, movement 20 and b sign 1 under
        ' a parent with sign -1, the result is (100 + 20 * 1) * -1 = -120.
        sTmp = sTmp & vbCrLf & ",sum(" & N2Z("b.bf_bala")
        sTmp = sTmp & vbCrLf & " + (" & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
        sTmp = sTmp & vbCrLf & ")"

        sTmp = sTmp & vbCrLf & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegBal")
        
        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & N2Z("s.bf_bala")
        sTmp = sTmp & vbCrLf & "+ (" & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & "* " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
        sTmp = sTmp & vbCrLf & ")"

        sTmp = sTmp & vbCrLf & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegQty")

        sTmp = sTmp & vbCrLf & " From (" & fn_TBName("fg_acco", "b")
        ' gl_quan is left-joined so accounts without quantity rows still appear; their null fields
        ' become 0 through N2Z.
        sTmp = sTmp & vbCrLf & " left join " & fn_TBName("gl_quan", "s")
        sTmp = sTmp & vbCrLf & " on b.ac_code = s.ac_code )"
        sTmp = sTmp & vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
        ' Like with a trailing % matches p itself and every account whose code starts with p's
        ' code, so parent 1001 sums 1001, 100101, 100102 and so on.
        sTmp = sTmp & vbCrLf & " on b.ac_code Like p.ac_code + '%' "
        sTmp = sTmp & vbCrLf & " Group by p.ac_code,p.ac_bala "

        '客户
        sTmp = sTmp & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Customer detail puts compno in slot 1 and joins only accounts with ac_char '3'.
        sTmp = sTmp & vbCrLf & " SELECT f.ac_code "
        sTmp = sTmp & vbCrLf & ",b.compno,'','','',''"

        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next
        ' Here the account sign multiplies the whole bracket, baln_init included, and there is no
        ' second parent factor.
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        ' Quantity comes from cu_quan matched on both compno and ac_code. The left join keeps
        ' customers with no quantity row, and they add 0.
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("s.bf_init") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sTmp = sTmp & vbCrLf & "From (" & fn_TBName("cu_total", "b")
        sTmp = sTmp & vbCrLf & " left join " & fn_TBName("cu_quan", "s")
        sTmp = sTmp & vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code )"
        sTmp = sTmp & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sTmp = sTmp & vbCrLf & " on f.ac_char='3' and f.ac_code=b.ac_code"
        sTmp = sTmp & vbCrLf & " group by f.ac_code,b.compno"

        '供应商
        sTmp = sTmp & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Supplier detail follows the customer branch using ve_total and ve_quan, puts compno in
        ' slot 2, and requires ac_char '4'.
        sTmp = sTmp & vbCrLf & " SELECT f.ac_code "
        sTmp = sTmp & vbCrLf & ",'',b.compno,'','',''"

        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("s.bf_init") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sTmp = sTmp & vbCrLf & " From (" & fn_TBName("ve_total", "b")
        sTmp = sTmp & vbCrLf & " left join " & fn_TBName("ve_quan", "s")
        sTmp = sTmp & vbCrLf & " on b.compno = s.compno and b.ac_code = s.ac_code)"
        sTmp = sTmp & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sTmp = sTmp & vbCrLf & " on f.ac_char='4' and f.ac_code=b.ac_code"
        sTmp = sTmp & vbCrLf & " group by f.ac_code,b.compno"

        '外部往来
        sTmp = sTmp & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Individual detail from gl_indi fills slot 3 for ac_char '5' accounts. The comma join
        ' drops accounts without rows, and the quantity column is a fixed 0.
        sTmp = sTmp & vbCrLf & " SELECT f.ac_code "
        sTmp = sTmp & vbCrLf & ",'','',b.indivi,'',''"
        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"
        sTmp = sTmp & vbCrLf & ",0"
        sTmp = sTmp & vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sTmp = sTmp & vbCrLf & " ," & fn_TBName("gl_indi", "b")
        sTmp = sTmp & vbCrLf & " where f.ac_char='5'"
        sTmp = sTmp & vbCrLf & " and f.ac_code=b.ac_code"
        sTmp = sTmp & vbCrLf & " group by f.ac_code,b.indivi"

        '部门账
        sTmp = sTmp & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Department detail fills slot 4 from gl_dept for accounts with ac_dept '1', with
        ' quantities from gl_dequan matched on deptno and ac_code.
        sTmp = sTmp & vbCrLf & " SELECT f.ac_code "
        sTmp = sTmp & vbCrLf & ",'','','',b.deptno,''"
        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("s.bf_bala") & " + " & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sTmp = sTmp & vbCrLf & " From (" & fn_TBName("gl_dept", "b")
        sTmp = sTmp & vbCrLf & " left join " & fn_TBName("gl_dequan", "s")
        sTmp = sTmp & vbCrLf & " on b.deptno = s.deptno and b.ac_code = s.ac_code )"
        sTmp = sTmp & vbCrLf & " inner join " & fn_TBName("fg_acco", "f")
        sTmp = sTmp & vbCrLf & " on f.ac_dept='1' and f.ac_code=b.ac_code"
        sTmp = sTmp & vbCrLf & " group by f.ac_code,b.deptno"

        '项目账
        sTmp = sTmp & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Project detail puts deptno in slot 4 and proj_code in slot 5. Its quantities come from
        ' gl_proj's own qu columns rather than from a separate quantity table.
        sTmp = sTmp & vbCrLf & " SELECT f.ac_code "
        sTmp = sTmp & vbCrLf & ",'','','',b.deptno,b.proj_code"
        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sImp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sImp = sImp & " + " & N2Z("b.de_quap" & Format(i, "00")) & " - " & N2Z("b.cr_quap" & Format(i, "00"))
        Next
        sTmp = sTmp & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "f.ac_bala='1'", "1", "-1") & vbCrLf & " * (" & N2Z("b.bf_qubala") & " + " & N2Z("b.de_qusum") & " - " & N2Z("b.cr_qusum") & sImp & ")"
        sTmp = sTmp & vbCrLf & ")"

        sTmp = sTmp & vbCrLf & " From " & fn_TBName("fg_acco", "f")
        sTmp = sTmp & vbCrLf & " ," & fn_TBName("gl_proj", "b")
        sTmp = sTmp & vbCrLf & " where f.ac_proj='1'"
        sTmp = sTmp & vbCrLf & " and f.ac_code=b.ac_code"
        sTmp = sTmp & vbCrLf & " group by f.ac_code,b.deptno,b.proj_code"
        ' The loop appends ,2 through ,6 after Order By 1, so the union is sorted by account code
        ' and then by all five slots.
        sTmp = sTmp & vbCrLf & " Order By 1"
        For i = 1 To 5
            sTmp = sTmp & vbCrLf & "," & i + 1
        Next

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' Wraps a column in the null-replacement expression returned by GetSQLIsNull for this
    ''' account's DBType, with "0" as the default. It needs CurrentRowItem.ExpPara to hold DBType.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return GetSQLIsNull(CInt(CurrentRowItem.ExpPara("DBType")), sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each query gives that period's
    ''' opening amount and quantity plus its own debit and credit, rolled up over child accounts as
    ''' in TransferBalance. The first failed TranData ends the loop and returns False; True comes
    ''' only after every period has succeeded.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        For iPER As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sTmp = "SELECT p.ac_code " & AppendColName("Code")
            sTmp = sTmp & vbCrLf & "," & iPER & AppendColName("IntPeriod")
            Dim sImp As String = ""
            Dim sIac As String = "", sOac As String = ""

            ' The movements added before the current period start at period 1, as in
            ' TransferBalance. For example, iPER 3 adds periods 1 and 2 to de_sum - cr_sum.
            For i = 1 To iPER - 1
                sImp = sImp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
            Next
            ' sIac and sOac are the current period's own debit and credit columns, b.de_ap04 and
            ' b.cr_ap04 for iPER 4. Summed over child accounts, they become DebitBal and CreditBal
            ' without any sign factor.
            sIac = N2Z("b.de_ap" & Format(iPER, "00"))
            sOac = N2Z("b.cr_ap" & Format(iPER, "00"))
            sTmp = sTmp & vbCrLf & ",sum(" & N2Z("b.bf_bala")
            sTmp = sTmp & vbCrLf & " + (" & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & sImp & ")"
            sTmp = sTmp & vbCrLf & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
            sTmp = sTmp & vbCrLf & ")"
            sTmp = sTmp & vbCrLf & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegBal")
            sImp = ""
            Dim sIQAc As String = "", sOQAc As String = ""
            For i = 1 To iPER - 1
                sImp = sImp & " + " & N2Z("s.acp_ap" & Format(i, "00")) & " - " & N2Z("s.pay_ap" & Format(i, "00"))
            Next
            ' The current period's quantity movement comes from acp_apNN and pay_apNN of gl_quan;
            ' accounts without a gl_quan row add 0 through N2Z.
            sIQAc = N2Z("s.acp_ap" & Format(iPER, "00"))
            sOQAc = N2Z("s.pay_ap" & Format(iPER, "00"))
            sTmp = sTmp & vbCrLf & ",sum(" & N2Z("s.bf_bala")
            sTmp = sTmp & vbCrLf & "+ (" & N2Z("s.acp_sum") & " - " & N2Z("s.pay_sum") & sImp & ")"
            sTmp = sTmp & vbCrLf & "* " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "b.ac_bala='1'", "1", "-1")
            sTmp = sTmp & vbCrLf & ")"
            sTmp = sTmp & vbCrLf & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.ac_bala='1'", "1", "-1") & AppendColName("BegQty")
            sTmp = sTmp & vbCrLf & "," & "sum(" & sIac & ")" & AppendColName("DebitBal")
            sTmp = sTmp & vbCrLf & "," & "sum(" & sOac & ")" & AppendColName("CreditBal")

            sTmp = sTmp & vbCrLf & "," & "sum(" & sIQAc & ")" & AppendColName("DebitQty")
            sTmp = sTmp & vbCrLf & "," & "sum(" & sOQAc & ")" & AppendColName("CreditQty")

            sTmp = sTmp & vbCrLf & " From (" & fn_TBName("fg_acco", "b")
            sTmp = sTmp & vbCrLf & " left join " & fn_TBName("gl_quan", "s")
            sTmp = sTmp & vbCrLf & " on b.ac_code = s.ac_code )"
            sTmp = sTmp & vbCrLf & " inner join " & fn_TBName("fg_acco", "p")
            sTmp = sTmp & vbCrLf & " on b.ac_code Like p.ac_code + '%' "
            sTmp = sTmp & vbCrLf & " Group by p.ac_code,p.ac_bala "
            sTmp = sTmp & vbCrLf & " Order by 1 "
            If Not CurrentTransfer.TranData(sTmp) Then Return Result
        Next
        Result = True
        Return Result
    End Function

    ''' <summary>
    ''' Unions the voucher lines of each period's table, named gl_trn followed by the two-digit
    ''' period, so periods 2 to 3 read gl_trn02 and gl_trn03. IntPeriod is the loop's period written
    ''' as a literal, not a column.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sTmp As String = ""

        For iROW As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If iROW > CurrentRowItem.BegPeriod Then sTmp = sTmp & vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            sTmp = sTmp & vbCrLf & " Select null" & AppendColName("Flag")
            sTmp = sTmp & vbCrLf & ",a.tr_date" & AppendColName("MakeDate")
            sTmp = sTmp & vbCrLf & "," & iROW & AppendColName("IntPeriod")
            ' The group name is looked up for each line from gl_trtype by tr_type and is NULL when
            ' no type matches.
            sTmp = sTmp & vbCrLf & ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) " & AppendColName("VchGroup")
            sTmp = sTmp & vbCrLf & ",a.tr_num" & AppendColName("GroupNum")
            sTmp = sTmp & vbCrLf & ",a.tr_bills" & AppendColName("AttachmentCount")
            sTmp = sTmp & vbCrLf & ",a.ac_code" & AppendColName("AcctCode")
            ' A3_IsOldVer runs its query again for every period, and its answer chooses the column
            ' source for that whole branch.
            If A3_IsOldVer() Then
                '判断是通用版本还是新增项目的版本
                '这是通用版本的数据取法
                sTmp = sTmp & vbCrLf & ",a.tr_custom" & AppendColName("ProjCode1")
                sTmp = sTmp & vbCrLf & ",a.tr_vendor" & AppendColName("ProjCode2")
                sTmp = sTmp & vbCrLf & ",a.tr_indivi" & AppendColName("ProjCode3")
                sTmp = sTmp & vbCrLf & ",a.tr_dept" & AppendColName("ProjCode4")
                sTmp = sTmp & vbCrLf & ",a.tr_proj" & AppendColName("ProjCode5")
                sTmp = sTmp & vbCrLf & ",a.tr_note" & AppendColName("Summary")
                sTmp = sTmp & vbCrLf & ",a.tr_de" & AppendColName("DebitBal")
                sTmp = sTmp & vbCrLf & ",a.tr_cr" & AppendColName("CreditBal")
                ' Quantity goes to the debit side when tr_de is present and to the credit side
                ' when tr_cr is present; a side that is null gets 0.
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_de is null", "0", "a.quantity") & AppendColName("DebitQty")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_cr is null", "0", "a.quantity") & AppendColName("CreditQty")
                sTmp = sTmp & vbCrLf & ",a.producer" & AppendColName("MakeUser")
                ' a.id and the constant 0 take positions 19 and 20, which the final ORDER BY uses.
                ' This matches the other branch, where p.id sits in position 20.
                sTmp = sTmp & vbCrLf & ",a.id,0 "
                sTmp = sTmp & vbCrLf & " From " & fn_TBName("gl_trn" & Format(iROW, "00"), "a")
            Else
                ' When a gl_projtr row matches, its type codes, note, amounts and quantity replace
                ' the line's own; with no match, the line's own values are kept.
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_custom", "p.tr_custom")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_dept", "p.tr_dept")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_proj", "p.tr_proj")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_note", "p.tr_note")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_de", "p.tr_de")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.tr_cr", "p.tr_cr")
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_de is null", "0", _
                    GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.quantity", "p.quantity"))
                sTmp = sTmp & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "a.tr_cr is null", "0", _
                    GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.trn_id is null", "a.quantity", "p.quantity"))
                sTmp = sTmp & vbCrLf & ",a.producer"
                sTmp = sTmp & vbCrLf & ",a.id,p.id "
                sTmp = sTmp & vbCrLf & " From " & fn_TBName("gl_trn" & Format(iROW, "00"), "a")
                ' The join matches on line id and date and takes only gl_projtr rows with a
                ' nonzero amount. A line with several such rows yields one output row for each,
                ' and a line with none yields one row with p.id null.
                sTmp = sTmp & vbCrLf & " left join " & fn_TBName("gl_projtr", "p")
                sTmp = sTmp & vbCrLf & " on a.id=p.trn_id and a.tr_date=p.tr_date"
                sTmp = sTmp & vbCrLf & " and (p.tr_cr<>0 or p.tr_de<>0)"
            End If
        Next
        ' Positions 2, 4, 5, 19 and 20 are MakeDate, VchGroup, GroupNum, a.id and the gl_projtr id
        ' or 0, so lines follow voucher order and split lines keep a fixed order.
        sTmp = sTmp & vbCrLf & " Order by 2,4,5"
        sTmp = sTmp & vbCrLf & "," & 19
        sTmp = sTmp & vbCrLf & "," & 20
        Return CurrentTransfer.TranData(sTmp)
    End Function

    ''' <summary>
    ''' Counts gl_projtr rows with tr_id 0. Returns True when the result table is empty or its first
    ''' cell has empty text; any value in that cell, a count of 0 included, gives False.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean
        Dim tb As DataTable = Nothing

        Dim sTmp As String = "select count(*)  from " & fn_TBName("gl_projtr") & " where tr_id=0"
        CurrentRowItem.ItemConn.CommandText = sTmp
        tb = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(tb) Then Return True

        If tb.Rows(0)(0).ToString = "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Product classes are sent as a flat list: each prdclass is level 1, marked as detail, with an
    ''' empty parent.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "SELECT prdclass" & AppendColName("ICCode")
        sTmp = sTmp & vbCrLf & ",prdname" & AppendColName("ICName")
        sTmp = sTmp & vbCrLf & ",''" & AppendColName("ICParent")
        sTmp = sTmp & vbCrLf & ",1" & AppendColName("ICLevel")
        sTmp = sTmp & vbCrLf & ",1" & AppendColName("ICIsDetail")
        sTmp = sTmp & vbCrLf & " From " & fn_TBName("prdclass")
        sTmp = sTmp & vbCrLf & " Order by 1"
        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = ""
        sTmp = "SELECT itemtype" & AppendColName("ICTypeCode")
        sTmp = sTmp & vbCrLf & ",typename" & AppendColName("ICTypeName")
        sTmp = sTmp & vbCrLf & " From " & fn_TBName("itemtype")
        sTmp = sTmp & vbCrLf & " Order by 1"
        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' Item units come from msunit rows where msunit equals um_um; an item whose unit has no such
    ''' row is dropped by the inner join.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "SELECT i.itemno" & AppendColName("ICItemCode")
        sTmp = sTmp & vbCrLf & ",i.itemname" & AppendColName("ICItemName")
        sTmp = sTmp & vbCrLf & ",i.prdclass" & AppendColName("ICCateCode")
        sTmp = sTmp & vbCrLf & ",i.itemtype" & AppendColName("ICTypeCode")
        sTmp = sTmp & vbCrLf & ",i.descript" & AppendColName("ICItemModel")
        sTmp = sTmp & vbCrLf & ",u.msname" & AppendColName("ICItemUnit")
        sTmp = sTmp & vbCrLf & ",i.planprc" & AppendColName("PlanPrice")
        sTmp = sTmp & vbCrLf & ",0" & AppendColName("SalePrice")
        sTmp = sTmp & vbCrLf & ",0" & AppendColName("BuyPrice")

        ' PriceFlag renumbers primtdno: 1 and 2 stay, 4 to 7 become 3 to 6, and any other value, 3
        ' or NULL included, becomes 2.
        sTmp = sTmp & vbCrLf & ",case "
        sTmp = sTmp & vbCrLf & " when primtdno = 1 then 1"
        sTmp = sTmp & vbCrLf & " when primtdno = 2 then 2"
        sTmp = sTmp & vbCrLf & " when primtdno = 4 then 3"
        sTmp = sTmp & vbCrLf & " when primtdno = 5 then 4"
        sTmp = sTmp & vbCrLf & " when primtdno = 6 then 5"
        sTmp = sTmp & vbCrLf & " when primtdno = 7 then 6"
        sTmp = sTmp & vbCrLf & " else 2 "
        sTmp = sTmp & vbCrLf & " end" & AppendColName("PriceFlag")
        sTmp = sTmp & vbCrLf & " FROM " & fn_TBName("itemdata", "i")
        sTmp = sTmp & vbCrLf & ", " & fn_TBName("msunit", "u")
        sTmp = sTmp & vbCrLf & " where i.msunit=u.msunit"
        sTmp = sTmp & vbCrLf & " and u.msunit=u.um_um "
        sTmp = sTmp & vbCrLf & " Order by 1 "
        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' Only warehouses with whtype above 0 are sent, the same filter TransferICBal applies when it
    ''' sums stock.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "SELECT warehouse" & AppendColName("ICStockCode")
        sTmp = sTmp & vbCrLf & ",whname" & AppendColName("ICStockName")
        sTmp = sTmp & vbCrLf & " FROM " & fn_TBName("warehouse")
        sTmp = sTmp & vbCrLf & " where whtype > 0"
        sTmp = sTmp & vbCrLf & " Order by 1"
        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""

        sTmp = "Select transtype" & AppendColName("ICBussCode")
        sTmp = sTmp & vbCrLf & ",transname" & AppendColName("ICBussName")

        ' ICBussTypeFlag is 0 for transqual 1 and 1 for every other value, NULL included.
        sTmp = sTmp & vbCrLf & ",case "
        sTmp = sTmp & vbCrLf & "   when transqual = 1 then 0"
        sTmp = sTmp & vbCrLf & "   else 1"
        sTmp = sTmp & vbCrLf & " end" & AppendColName("ICBussTypeFlag")

        sTmp = sTmp & vbCrLf & " from " & fn_TBName("transtype")
        sTmp = sTmp & vbCrLf & " order by 1"
        Result = CurrentTransfer.TranData(sTmp)

        Return Result
    End Function

    ''' <summary>
    ''' For each period iPER, one branch sums every ec_invtory row up to iPER per item, across
    ''' warehouses with whtype above 0. Rows before iPER form the opening, rows of iPER the receipts
    ''' and issues, and all of them the closing. For iPER 3, with inqty 10 in period 1 and inqty 5
    ''' and outqty 2 in period 3, ICBegQty is 10, ICRecQty 5, ICSendQty 2 and ICEndQty 13.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sTmp As String = ""
        For iPER As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If iPER > CurrentRowItem.BegPeriod Then sTmp = sTmp & vbCrLf & vbCrLf & " union all " & vbCrLf
            sTmp = sTmp & vbCrLf & " SELECT " & iPER & AppendColName("ICBalPeriod")
            sTmp = sTmp & vbCrLf & ",b.itemno" & AppendColName("ICItemCode")
            sTmp = sTmp & vbCrLf & ",sum(case when b.accper < " & iPER & " then " & N2Z("b.inqty") & " else 0 end)"
            sTmp = sTmp & vbCrLf & "-sum(case when b.accper < " & iPER & " then " & N2Z("b.outqty") & " else 0 end)" & AppendColName("ICBegQty")
            sTmp = sTmp & vbCrLf & ",sum(case when b.accper < " & iPER & " then " & N2Z("b.incost") & " else 0 end)"
            sTmp = sTmp & vbCrLf & "-sum(case when b.accper < " & iPER & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICBegBal")
            ' The cumulative receipt and issue columns are fixed at 0; only the period and closing
            ' figures are computed.
            sTmp = sTmp & vbCrLf & ",0" & AppendColName("ICSumRecQty")
            sTmp = sTmp & vbCrLf & ",0" & AppendColName("ICSumRecBal")
            sTmp = sTmp & vbCrLf & ",0" & AppendColName("ICSumSendQty")
            sTmp = sTmp & vbCrLf & ",0" & AppendColName("ICSumSendBal")
            sTmp = sTmp & vbCrLf & ",sum(case when b.accper = " & iPER & " then " & N2Z("b.inqty") & "   else 0 end)" & AppendColName("ICRecQty")
            sTmp = sTmp & vbCrLf & ",sum(case when b.accper = " & iPER & " then " & N2Z("b.incost") & "  else 0 end)" & AppendColName("ICRecBal")
            sTmp = sTmp & vbCrLf & ",sum(case when b.accper = " & iPER & " then " & N2Z("b.outqty") & "  else 0 end)" & AppendColName("ICSendQty")
            sTmp = sTmp & vbCrLf & ",sum(case when b.accper = " & iPER & " then " & N2Z("b.outcost") & " else 0 end)" & AppendColName("ICSendBal")
            sTmp = sTmp & vbCrLf & ",sum(" & N2Z("b.inqty") & " - " & N2Z("b.outqty") & ")" & AppendColName("ICEndQty")
            sTmp = sTmp & vbCrLf & ",sum(" & N2Z("b.incost") & "- " & N2Z("b.outcost") & ")" & AppendColName("ICEndBal")

            ' The difference columns count only items with primtdno 1. Each is actual cost minus
            ' planned cost, received minus issued, split by period in the same way as the
            ' quantities; other items give 0.
            sTmp = sTmp & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper < " & iPER &
            " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICBegDiff")
            sTmp = sTmp & vbCrLf & ",0" & AppendColName("ICSumRecDiff")
            sTmp = sTmp & vbCrLf & ",0" & AppendColName("ICSumSendDiff")
            sTmp = sTmp & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & iPER & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") else 0 end)" & AppendColName("ICRecDiff")
            sTmp = sTmp & vbCrLf & ",sum(case when i.primtdno= 1 and b.accper = " & iPER & " then (" & N2Z("b.outcost") & "- " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICSendDiff")
            sTmp = sTmp & vbCrLf & ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)" & AppendColName("ICEndDiff")

            sTmp = sTmp & vbCrLf & " FROM " & fn_TBName("ec_invtory", "b")
            sTmp = sTmp & vbCrLf & "," & fn_TBName("itemdata", "i")
            sTmp = sTmp & vbCrLf & "," & fn_TBName("warehouse", "w")
            sTmp = sTmp & vbCrLf & " where b.accper <= " & iPER
            sTmp = sTmp & vbCrLf & " and b.itemno = i.itemno"
            sTmp = sTmp & vbCrLf & " and b.warehouse = w.warehouse"
            sTmp = sTmp & vbCrLf & " and w.whtype >0 "
            sTmp = sTmp & vbCrLf & " group by b.itemno"
        Next
        ' Ordering by period and then item keeps each period's rows together.
        sTmp = sTmp & vbCrLf & " ORDER BY 1,2"
        Return CurrentTransfer.TranData(sTmp)
    End Function

    ''' <summary>
    ''' Lists the bill lines of periods BegPeriod to EndPeriod, one row per billbody line, with the
    ''' item plan price and customer name added. All joins are left joins, so a head without lines
    ''' still gives one row with null line fields, and a missing item or customer leaves that field
    ''' null.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "SELECT m.transid" & AppendColName("ICListID")
        sTmp = sTmp & vbCrLf & ",m.transno" & AppendColName("ICTypeCode")
        sTmp = sTmp & vbCrLf & ",m.billno" & AppendColName("ICListNo")
        sTmp = sTmp & vbCrLf & ",m.transdt" & AppendColName("ICListDate")
        sTmp = sTmp & vbCrLf & ",m.warehouse" & AppendColName("ICStockCode")
        sTmp = sTmp & vbCrLf & ",'' " & AppendColName("ICSendStockCode")
        sTmp = sTmp & vbCrLf & ",c.compname" & AppendColName("ICCustomName")
        sTmp = sTmp & vbCrLf & ",b.itemno" & AppendColName("ICItemCode")
        sTmp = sTmp & vbCrLf & ",b.prc" & AppendColName("ICPrice")
        sTmp = sTmp & vbCrLf & ",b.qty" & AppendColName("ICQty")
        sTmp = sTmp & vbCrLf & ",b.mony" & AppendColName("ICAmount")
        sTmp = sTmp & vbCrLf & ",i.planprc" & AppendColName("ICPlanPrice")
        sTmp = sTmp & vbCrLf & ",b.plnmony" & AppendColName("ICPlanAmount")
        sTmp = sTmp & vbCrLf & ",m.descript" & AppendColName("ICSummary")
        sTmp = sTmp & vbCrLf & ",m.filinpsn" & AppendColName("ICMaker")
        sTmp = sTmp & vbCrLf & ",b.lineid"
        sTmp = sTmp & vbCrLf & " FROM " & fn_TBName("billhead", "m")
        sTmp = sTmp & vbCrLf & " left join " & fn_TBName("billbody", "b") & " on m.transid = b.transid "
        sTmp = sTmp & vbCrLf & " left join " & fn_TBName("itemdata", "i") & " on b.itemno = i.itemno "
        sTmp = sTmp & vbCrLf & " left join " & fn_TBName("enterprise", "c") & " on m.compno = c.compno "
        sTmp = sTmp & vbCrLf & " Where m.accper between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        ' Position 16 is b.lineid, so lines come out in order within each bill id.
        sTmp = sTmp & vbCrLf & " Order By 1,16"

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function


    ''' <summary>
    ''' TranData gets an empty query string, so the result is whatever TranData returns for it.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' The sales transfer also passes an empty query, and TranData alone decides the result.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' The wage transfer passes an empty query, and its result comes from TranData.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' Builds the tree from code prefixes. FAParent is the highest other class code that starts c's
    ''' code, FALevel counts the codes that start c's code including its own, and FAIsDetail is 1
    ''' only when no other code starts with c's code. With 01, 0101 and 010101, class 010101 gets
    ''' parent 0101 and level 3, and class 01 is not detail.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "select c.class_code" & AppendColName("FACode")
        sTmp = sTmp & vbCrLf & ",c.class_name" & AppendColName("FAName")
        sTmp = sTmp & vbCrLf & ",(select max(class_code) "
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fa_class")
        sTmp = sTmp & vbCrLf & " where c.class_code like class_code+'%'"
        sTmp = sTmp & vbCrLf & " and class_code <>c.class_code)" & AppendColName("FAParent")
        sTmp = sTmp & vbCrLf & ",(select count(*) "
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fa_class")
        sTmp = sTmp & vbCrLf & " where c.class_code like class_code+'%')" & AppendColName("FALevel")
        sTmp = sTmp & vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fa_class")
        sTmp = sTmp & vbCrLf & " where class_code like c.class_code+'%')" & AppendColName("FAIsDetail")
        ' The alias travels inside the table argument, and fn_TBName returns "fa_class c"
        ' unchanged.
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fa_class c")
        sTmp = sTmp & vbCrLf & " order by 1"
        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "select c.class_code" & AppendColName("FACate")
        sTmp = sTmp & vbCrLf & ",c.fa_code" & AppendColName("FACardNO")
        sTmp = sTmp & vbCrLf & ",c.fa_code" & AppendColName("FACode")
        sTmp = sTmp & vbCrLf & ",c.fa_name" & AppendColName("FAName")
        sTmp = sTmp & vbCrLf & ",c.spec" & AppendColName("FAModel")
        sTmp = sTmp & vbCrLf & ",c.unit" & AppendColName("FAUnit")
        sTmp = sTmp & vbCrLf & ",c.quantity" & AppendColName("FAQty")
        sTmp = sTmp & vbCrLf & ",c.begindate" & AppendColName("FADate")
        ' The method name is looked up in fa_method by code and is NULL when no row matches.
        sTmp = sTmp & vbCrLf & ",(select meth_name from " & fn_TBName("fa_method") & " where meth_code = c.method)" & AppendColName("FADeprMethod")
        ' depyears becomes months, so 5 years gives 60.
        sTmp = sTmp & vbCrLf & ",c.depyears*12" & AppendColName("FAYear")
        sTmp = sTmp & vbCrLf & ",c.cost" & AppendColName("FAOrgValue")
        sTmp = sTmp & vbCrLf & ",c.accumu" & AppendColName("FASumDepr")
        sTmp = sTmp & vbCrLf & ",c.rate" & AppendColName("FARate")
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fa_card", "c")
        sTmp = sTmp & vbCrLf & " order by 1,2"
        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

    ''' <summary>
    ''' Reads depreciation entries from fa_change where chan_type is 11, way is null and mon falls
    ''' between BegPeriod and EndPeriod, sorted by month and then card. Group and group number are
    ''' sent empty.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim Result As Boolean = False
        Dim sTmp As String = ""
        sTmp = "select mon" & AppendColName("FAPeriod")
        sTmp = sTmp & vbCrLf & ",enterdate" & AppendColName("FADate")
        sTmp = sTmp & vbCrLf & ",fa_code" & AppendColName("FACardNo")
        sTmp = sTmp & vbCrLf & ",newcost" & AppendColName("FABegOrgValue")
        ' For example, newcost 1000, newremain 100 and newdepvalu 18 give a rate of 18 / 900 =
        ' 0.02. A row with newcost equal to newremain gets a NULL rate.
        sTmp = sTmp & vbCrLf & ",newdepvalu/nullif(newcost-newremain,0)" & AppendColName("FACurRate")
        sTmp = sTmp & vbCrLf & ",newdepvalu" & AppendColName("FACurDepr")
        sTmp = sTmp & vbCrLf & ",''" & AppendColName("FAGroup")
        sTmp = sTmp & vbCrLf & ",''" & AppendColName("FAGroupNum")
        sTmp = sTmp & vbCrLf & " from " & fn_TBName("fa_change")
        sTmp = sTmp & vbCrLf & " where chan_type=11"
        sTmp = sTmp & vbCrLf & " and way is null"
        sTmp = sTmp & vbCrLf & " and mon between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sTmp = sTmp & vbCrLf & " order by 1,3"

        Result = CurrentTransfer.TranData(sTmp)
        Return Result
    End Function

End Class
