' Plugs an Oracle-hosted ledger, inventory and fixed-asset source into the LibFinCollect
' collection flow. InstallResults finds an install from the registry and an ini file, and AutoGet
' reads the chosen entry back into the configuration. GetAccounts builds one FinRowItem per
' account set, using OnLoadAcct or OnLoadAcctMore, and gives each row its own connection and
' DBType. GetYears, GetPeriods and every Transfer method then build SQL against the current row
' and pass it to CurrentTransfer.TranData under the aliases AppendColName produces. Every table
' name goes through fn_TBName, whose schema depends on the m_DBName value set by whichever loader
' ran last, so a loader must run before any query is built.
Imports System.Collections.Generic
Imports Core
Imports Core.Common
Imports Core.SQLOperator
Imports Extend.FileOperator
Imports Std

Public Class GrandA3Oracle
    Inherits LibFinCollect
    ''' <summary>
    ''' Written only by OnLoadAcct and OnLoadAcctMore, so every later fn_TBName call depends on
    ''' which of the two ran last.
    ''' </summary>
    Dim m_DBName As String

    ''' <summary>
    ''' Registers one Std.Checker per table name and numeric code into the GL, IC and FA checker
    ''' lists of CurrentMainConfig.CheckService. The same table may be registered under several
    ''' codes; fg_acco, for example, goes in under 104, 105 and 110.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' Sets the database type to ORACLE before anything else runs; AutoGet may overwrite it
        ' later from the chosen search parameter.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.ORACLE

        ' sLib is reused for every registration, so each Add call takes the name assigned just
        ' before it.
        Dim sLib As String = "fg_acco"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, sLib))

        sLib = "fg_acco"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "gl_quan"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "cu_total"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "cu_quan"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "ve_quan"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "ve_total"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "gl_indi"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "gl_dept"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "gl_dequan"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "gl_proj"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, sLib))

        sLib = "fg_acco"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, sLib))

        sLib = "gl_quan"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, sLib))

        sLib = "accper"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, sLib))

        sLib = "customfile"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, sLib))

        sLib = "supplyfile"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, sLib))

        sLib = "employee"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, sLib))

        sLib = "dept"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, sLib))

        sLib = "fg_item"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, sLib))

        'Detail
        sLib = "customfile"
        ' The five reference tables already added under code 108 are added again under 109.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, sLib))

        sLib = "supplyfile"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, sLib))

        sLib = "employee"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, sLib))

        sLib = "dept"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, sLib))

        sLib = "fg_item"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, sLib))

        sLib = "gl_trtype"
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, sLib))

        '存货
        sLib = "ICBal"
        ' Inventory checks go to ICChecker rather than GLChecker; ICBal and ICVch sit under
        ' different codes from one another.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, sLib))

        sLib = "ICVch"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, sLib))
        'InputDataStatus
        sLib = "prdclass"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, sLib))

        sLib = "itemtype"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, sLib))

        sLib = "itemdata"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, sLib))

        ' msunit is registered under the same code as itemdata, which matches TransferICItem
        ' reading both tables together.
        sLib = "msunit"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, sLib))

        'DetailStatus
        sLib = "warehouse"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, sLib))

        sLib = "transtype"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, sLib))

        'BalStatus
        sLib = "ec_invtory"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, sLib))

        ' itemdata and warehouse are listed again under 206 next to ec_invtory, the three tables
        ' TransferICBal joins.
        sLib = "itemdata"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, sLib))

        sLib = "warehouse"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, sLib))
        'VchStatus
        sLib = "billhead"
        ' billhead, billbody, itemdata and enterprise under 207 are the four tables TransferICList
        ' joins.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, sLib))

        sLib = "billbody"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, sLib))

        sLib = "itemdata"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, sLib))

        sLib = "enterprise"
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, sLib))

        '固定资产
        sLib = "fa_class"
        ' Fixed-asset checks go to FAChecker, one code per table.
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, sLib))

        sLib = "fa_card"
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, sLib))

        sLib = "fa_change"
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, sLib))

    End Sub

    ''' <summary>
    ''' Returns False on every path. When a search parameter is present it copies the second
    ''' "|"-separated part into DataBaseType, so the value InstallResults built as "server|dbcate"
    ''' sets the provider type.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim ret As Boolean = False
        ' An empty parameter leaves DataBaseType as Initial set it.
        If CurrentSearchResult.Parameter = "" Then
            Return ret
        Else
            ' The parameter must contain at least one "|" for index 1 to exist; with "SRV|x",
            ' arrPars(0) is "SRV" and arrPars(1) is "x".
            Dim arrPars As Object = Split(CurrentSearchResult.Parameter, "|")

            ' The text part is converted to the DbCate type of DataBaseType by implicit
            ' conversion, so it has to hold a value that type accepts.
            CurrentMainConfig.DataBaseType = arrPars(1)

            ret = False
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Builds the list of detected installs from the registry and the Database.ini file under the
    ''' install root. It yields at most one entry, and an empty list when the ini file is not found.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim ret As List(Of Std.SearchParameter) = Nothing
        Dim retList As List(Of Std.SearchParameter) = New List(Of Std.SearchParameter)()

        Dim arrResult As ArrayList = New ArrayList()
        Dim sVer As String = ""
        Dim fildRoot As String
        Dim strIni As String
        Dim dbtype As String
        Dim dbName As String
        Dim sSrvName As String

        ' The client key is tried first; the server key is read only when the client key returns
        ' empty text.
        fildRoot = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\A3Client", "Root")
        If fildRoot = "" Then
            fildRoot = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\NG\A3MidServer", "Root")
        End If

        ' With an empty root the path becomes "\DBcnt\Database.ini", which then resolves against
        ' the current drive.
        strIni = fildRoot + "\DBcnt\Database.ini"

        If IO.File.Exists(strIni) Then
            ' sVer starts non-empty here, so the check further down always passes and an entry is
            ' added whenever the ini file exists, even for a non-Oracle vendor; sResult then stays
            ' empty.
            sVer = "A3-ERP国际版"
            Dim sResult As String = ""
            dbName = ReadProFile(strIni, "Database", "Fullname")
            sSrvName = ""
            ' Only the first three upper-cased letters of Vendor are compared; "oracle" and
            ' "Oracle9" both give "ORA".
            dbtype = Left(UCase(ReadProFile(strIni, "Database", "Vendor")), 3)

            If dbtype = "ORA" Then
                sVer = sVer + "@(" + Core.SQLOperator.GetDatabaseDisplayName(Core.DataProvider.DbCate.ORACLE) + ")"
                ' The server name is read from the ini section named by the Fullname value, not
                ' from the Database section.
                sSrvName = ReadProFile(strIni, dbName, "ServerName")
                ' Concatenating the enum with & writes its numeric value, so AutoGet later gets
                ' back a number it converts to DbCate.
                sResult = sSrvName + "|" & Core.DataProvider.DbCate.ORACLE
            End If

            If sVer <> "" Then
                retList.Add(New Std.SearchParameter(sVer, sResult))
            End If

        End If
        ret = retList

        Return ret
    End Function

    ''' <summary>
    ''' Chooses the loader by AccountLoadCate: Add uses OnLoadAcct (schema fixed by m_DBName); any
    ''' other value uses OnLoadAcctMore (schema taken from each owner). Each table row becomes a
    ''' FinRowItem whose Name later serves as the schema in fn_TBName when m_DBName is empty.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim ret As List(Of Std.FinRowItem) = Nothing
        Dim retList As List(Of FinRowItem) = New List(Of FinRowItem)()
        Dim dt As DataTable = Nothing

        If Me.AccountLoadCate = StdEnum.LoadCate.Add Then
            dt = OnLoadAcct()
        Else
            dt = OnLoadAcctMore()
        End If
        ' An empty or missing table returns Nothing rather than an empty list.
        If Core.Common.CheckEmpty(dt) Then
            Return ret
        End If
        Dim i As Integer
        Dim objAcc As FinRowItem
        For i = 0 To dt.Rows.Count - 1 Step 1
            objAcc = New FinRowItem()
            objAcc.Code = dt.Rows(i)("ZtBh")
            objAcc.Name = dt.Rows(i)("ZtName")
            objAcc.CompanyName = dt.Rows(i)("DispName")
            ' ExpPara "DBType" is what N2Z and every SQLOperator helper call read to pick
            ' database-specific SQL.
            objAcc.ExpPara.Add("DBType", dt.Rows(i)("DBType"))
            ' Each account gets its own provider built from the row's Database, ServerName, UID
            ' and PWD, and every Transfer query runs on it.
            objAcc.ItemConn = Core.ConnectService.Instance.CreateProvider(CType(dt.Rows(i)("DBType"), Core.DataProvider.DbCate), dt.Rows(i)("Database"), dt.Rows(i)("ServerName"), dt.Rows(i)("UID"), dt.Rows(i)("PWD"))
            retList.Add(objAcc)
        Next i

        ret = retList

        Return ret

    End Function

    ''' <summary>
    ''' Builds a one-row account table from a single file path. An empty path falls back to
    ''' ConnectParamter.DataBase, and a missing file yields the empty table.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtMTBL As DataTable = New DataTable()
        Dim dtRet As DataTable = Nothing
        Dim dtAcctData As DataTable = New DataTable()

        dtAcctData.TableName = "AcctData"
        dtAcctData.Columns.Add("ZtBh")
        dtAcctData.Columns.Add("ZtName")
        dtAcctData.Columns.Add("Database")
        dtAcctData.Columns.Add("ServerName")
        dtAcctData.Columns.Add("DBType")
        ' The DBType column is typed before any row is added, so assigned values are converted to
        ' that column type.
        dtAcctData.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtAcctData.Columns.Add("UID")
        dtAcctData.Columns.Add("PWD")
        dtAcctData.Columns.Add("DispName")

        Dim newAcctData As DataRow


        If sFile = "" Then
            sFile = CurrentMainConfig.ConnectParamter.DataBase
        End If

        ' The value "NGSOFT" in any letter case runs OnLoadAcct, which sets MainConn and m_DBName,
        ' and this function then returns Nothing.
        If UCase(sFile) = "NGSOFT" Then
            OnLoadAcct()
        Else
            If IO.File.Exists(sFile) Then
                newAcctData = dtAcctData.NewRow
                ' Code, name and display text all come from the text GetFileNameWOExt returns; for
                ' "ABCD07WXYZ" ZtBh is "07" and DispName is "WXYZ".
                newAcctData("ZtBh") = Mid(GetFileNameWOExt(sFile), 5, 2)
                newAcctData("ZtName") = GetFileNameWOExt(sFile)
                ' The file path is stored as both ServerName and Database, so the provider
                ' GetAccounts creates is pointed at the file.
                newAcctData("ServerName") = sFile
                newAcctData("Database") = sFile
                newAcctData("DBType") = CurrentMainConfig.DataBaseType
                newAcctData("UID") = CurrentMainConfig.ConnectParamter.User
                newAcctData("PWD") = CurrentMainConfig.ConnectParamter.Password
                newAcctData("DispName") = Right(GetFileNameWOExt(sFile), 4)
                dtAcctData.Rows.Add(newAcctData)
            End If

            dtRet = dtAcctData
        End If

        Return dtRet

    End Function

    ''' <summary>
    ''' Lists every Oracle schema owner that has a table named ACCPER and turns each owner into one
    ''' account row whose name, database and display text are the owner. Clearing m_DBName makes
    ''' fn_TBName use CurrentRowItem.Name, which GetAccounts sets from ZtName, so each account's
    ''' queries run in its own schema.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim objList As ArrayList = New ArrayList()
        Dim dtMTBL As DataTable = New DataTable()
        Dim sResult As String
        Dim dtAcctData As DataTable
        Dim dt As DataTable = New DataTable()
        Dim dtRet As DataTable
        Dim newAcctData As DataRow

        dtAcctData = New DataTable()
        dtAcctData.TableName = "AcctData"
        dtAcctData.Columns.Add("ZtBh")
        dtAcctData.Columns.Add("ZtName")
        dtAcctData.Columns.Add("Database")
        dtAcctData.Columns.Add("ServerName")
        dtAcctData.Columns.Add("DBType")
        dtAcctData.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtAcctData.Columns.Add("UID")
        dtAcctData.Columns.Add("PWD")
        dtAcctData.Columns.Add("DispName")

        sResult = ""
        dtRet = dtAcctData
        ' Forcing ORACLE here makes every row's DBType column, and therefore every ExpPara
        ' "DBType", ORACLE.
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE

        ' The connection uses the server and credentials from ConnectParamter with "master" as the
        ' database name.
        CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Core.DataProvider.DbCate.ORACLE, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        m_DBName = ""
        Dim sSQL As String = " select distinct OWNER "
        sSQL = sSQL + " from SYS.ALL_TABLES"
        ' upper() lets the match ignore the case the table name is stored in; distinct gives one
        ' row per owner even if the name matches more than once.
        sSQL = sSQL + " where upper(TABLE_NAME) ='ACCPER'"
        sSQL = sSQL + " order by OWNER "
        CurrentMainConfig.MainConn.CommandText = sSQL

        dt = CurrentMainConfig.MainConn.GetDataTable

        ' With no owners found the empty, column-defined table is returned, not Nothing.
        If CheckEmpty(dt) Then
            Return dtRet
        End If

        Dim i As Integer

        For i = 0 To dt.Rows.Count - 1
            newAcctData = (dtAcctData.NewRow)
            ' ZtBh is left empty, so these accounts carry no code.
            newAcctData("ZtBh") = ""
            newAcctData("ZtName") = dt.Rows(i)(0)
            newAcctData("ServerName") = Me.CurrentMainConfig.ConnectParamter.Server
            newAcctData("Database") = dt.Rows(i)(0)
            newAcctData("DBType") = CurrentMainConfig.DataBaseType
            newAcctData("UID") = CurrentMainConfig.ConnectParamter.User
            newAcctData("PWD") = CurrentMainConfig.ConnectParamter.Password
            newAcctData("DispName") = dt.Rows(i)(0)
            dtAcctData.Rows.Add(newAcctData)
        Next i

        dtRet = dtAcctData

        Return dtRet

    End Function

    ''' <summary>
    ''' Reads every user code and year pair from the fixed schema and makes one account row per
    ''' pair. The latest year keeps the plain dbname as its database; earlier years append the year
    ''' to it. Each row uses the server and credentials from ConnectParamter, and DispName becomes
    ''' the user name.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim dtMTBL As DataTable = New DataTable()
        Dim dtRet As DataTable = Nothing
        Dim dtAcctData As DataTable
        Dim sCode As String
        Dim sName As String
        Dim sDispName As String
        Dim lYear As Long
        Dim newAcctData As DataRow

        ' Opens MainConn on the fixed database name with the server and credentials from
        ' ConnectParamter.
        CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProvider(Core.DataProvider.DbCate.ORACLE, "NGSoft", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        ' m_DBName is the schema prefix fn_TBName puts on every table name; OnLoadAcctMore clears
        ' it, so that the chosen owner is used. It stays empty unless DataBaseType is ORACLE.
        m_DBName = IIf(CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE, "NGSoft", "")

        Dim sSQL As String = "SELECT u.ucode"
        sSQL = sSQL + ",u.uname"
        sSQL = sSQL + ",y.uyear"
        sSQL = sSQL + ",u.dbname"
        ' The correlated subquery puts the highest uyear for the same ucode in column 4 (myear),
        ' which decides the database name below.
        sSQL = sSQL + ",(select max(uyear) from " + fn_TBName("ngyeardb") + " where ucode = u.ucode) myear"
        sSQL = sSQL + " FROM " + fn_TBName("ngusers", "u")
        sSQL = sSQL + "," + fn_TBName("ngyeardb", "y")

        ' The join is an inner one, so a user code with no year row produces no account.
        sSQL = sSQL + " WHERE u.ucode = y.ucode "
        sSQL = sSQL + " ORDER BY u.ucode,y.uyear"

        CurrentMainConfig.MainConn.CommandText = sSQL

        dtMTBL = CurrentMainConfig.MainConn.GetDataTable

        dtAcctData = New DataTable()
        dtAcctData.TableName = "AcctData"
        dtAcctData.Columns.Add("ZtBh")
        dtAcctData.Columns.Add("ZtName")
        dtAcctData.Columns.Add("Database")
        dtAcctData.Columns.Add("ServerName")
        dtAcctData.Columns.Add("DBType")
        dtAcctData.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtAcctData.Columns.Add("UID")
        dtAcctData.Columns.Add("PWD")
        dtAcctData.Columns.Add("DispName")

        ' dtRet is still Nothing here, so an empty result returns Nothing rather than the empty
        ' table.
        If CheckEmpty(dtMTBL) Then
            Return dtRet
        End If

        Dim j As Integer
        For j = 0 To dtMTBL.Rows.Count - 1 Step 1

            ' Rows whose first column formats to empty text are skipped.
            If FormatValue(dtMTBL.Rows(j)(0), Enums.iDataFormat.dfString) <> "" Then
                sCode = FormatValue(dtMTBL.Rows(j)(0), Enums.iDataFormat.dfString)
                ' Columns are read by position (0 ucode, 1 uname, 2 uyear, 3 dbname, 4 myear), so
                ' the select list order must not change.
                lYear = FormatValue(dtMTBL.Rows(j)(2), Enums.iDataFormat.dfString)
                sName = FormatValue(dtMTBL.Rows(j)(1), Enums.iDataFormat.dfString)
                sDispName = FormatValue(dtMTBL.Rows(j)(3), Enums.iDataFormat.dfString)

                newAcctData = dtAcctData.NewRow
                newAcctData("ZtBh") = sCode

                ' ZtName has the form "code|year name"; ucode "01", uyear Y and uname "Main" give
                ' "01|Y Main".
                newAcctData("ZtName") = sCode + "|" + CStr(lYear) + " " + sName
                newAcctData("ServerName") = CurrentMainConfig.ConnectParamter.Server
                ' If the latest year for code 01 is Y, its row keeps dbname "DB01", while a row
                ' for an earlier year X gets "DB01" followed by X.
                newAcctData("Database") = IIf(lYear = FormatValue(dtMTBL.Rows(j)(4), Enums.iDataFormat.dfNumber), sDispName, sDispName & lYear)
                newAcctData("DBType") = CurrentMainConfig.DataBaseType
                newAcctData("UID") = CurrentMainConfig.ConnectParamter.User
                newAcctData("PWD") = CurrentMainConfig.ConnectParamter.Password
                ' DispName holds the user name, which GetAccounts copies to CompanyName.
                newAcctData("DispName") = sName

                dtAcctData.Rows.Add(newAcctData)
            End If
        Next j

        dtRet = dtAcctData

        Return dtRet

    End Function

    ''' <summary>
    ''' Builds "schema.table" plus an optional alias. With m_DBName "NGSoft", ("ngusers", "u") gives
    ''' "NGSoft.ngusers u". With m_DBName empty the schema is the chosen owner, CurrentRowItem.Name.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' With m_DBName empty this reads CurrentRowItem, so a current row must be set before any
        ' such call.
        Dim sRet As String = IIf(m_DBName = "", CurrentRowItem.Name, m_DBName) & "." & sTableName

        If sAliasName <> "" Then
            sRet = sRet & " " & sAliasName
        End If

        Return sRet

    End Function

    ''' <summary>
    ''' Returns empty text; GetAccounts already fills CompanyName on each row from DispName.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every year from the lowest to the highest found in the voucher table, or Nothing
    ''' when it has no rows.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim ret As List(Of Integer) = Nothing
        Dim irow As Integer
        Dim lStDate As Integer
        Dim lEndDate As Integer
        Dim retList As List(Of Integer) = New List(Of Integer)()

        ' Takes the first four characters of each tr_date formatted as yyyy.mm.dd, and reads only
        ' the period 01 voucher table.
        Dim sSQL As String = "select distinct " + SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), "to_char(tr_date,'yyyy.mm.dd')", 1, 4)
        ' The table is named without an alias, so the substring expression refers to tr_date
        ' unqualified.
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("gl_trn01")
        sSQL = sSQL + vbCrLf + " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL

        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable

        If CheckEmpty(dt) Then
            Return ret
        End If

        ' Because the query is ordered by its one column, the first row is the lowest year and the
        ' last row the highest; the text is converted to Integer on assignment.
        lStDate = dt.Rows(0)(0)
        lEndDate = dt.Rows(dt.Rows.Count - 1)(0)

        ' Years with no vouchers between the two ends are still included; lowest Y and highest Y+2
        ' give Y, Y+1 and Y+2.
        For irow = lStDate To lEndDate Step 1
            retList.Add(irow)
        Next irow

        ret = retList

        Return ret
    End Function

    ''' <summary>
    ''' Lists the accper numbers of CurrentRowItem.BegYear that are at or above the starting period
    ''' kept in gl_def, in ascending order, or Nothing when none match.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim ret As List(Of Integer) = Nothing
        Dim retList As List(Of Integer) = New List(Of Integer)()
        Dim dt As DataTable = Nothing

        Dim sSQL As String = "select accper "
        sSQL = sSQL + " from " + fn_TBName("accper")
        sSQL = sSQL + " where uyear= " + CStr(CurrentRowItem.BegYear)

        ' The lower bound comes from A3_Option("1"), so this needs a gl_def row with id 1 in the
        ' current schema.
        sSQL = sSQL + " and accper >=" & FormatValue(A3_Option("1"), Enums.iDataFormat.dfNumber, 0)

        sSQL = sSQL + " order by accper"
        CurrentRowItem.ItemConn.CommandText = sSQL

        dt = CurrentRowItem.ItemConn.GetDataTable

        If CheckEmpty(dt) Then
            Return ret
        End If

        Dim irow As Integer
        For irow = 0 To dt.Rows.Count - 1 Step 1
            ' Each period number is added as read from the first column.
            retList.Add(dt.Rows(irow)(0))
        Next irow
        ret = retList
        Return ret
    End Function

    ''' <summary>
    ''' Returns the title of the gl_def row whose id equals sID. sID is placed into the SQL
    ''' unquoted, so it must be numeric text; the shown code only passes "1".
    ''' </summary>
    Private Function A3_Option(ByVal sID As String) As String
        Dim sSQL As String = "select title from " & fn_TBName("gl_def") & " where id = " & sID
        CurrentRowItem.ItemConn.CommandText = sSQL
        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        ' Reads the first row directly, so the query has to return at least one row.
        Return dt.Rows(0)(0)
    End Function

    ''' <summary>
    ''' The definition data comes from GetDefineData and is handed to TranData as-is.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Sends one row per accounting period of CurrentRowItem.Year with its number and start and end
    ''' dates, ordered by period.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bRet As Boolean = False

        Dim sSQL As String = "SELECT accper" + AppendColName("IntPeriod")
        sSQL = sSQL + vbCrLf + ",begindt" + AppendColName("StartPeriod")
        sSQL = sSQL + vbCrLf + ",enddt " + AppendColName("EndPeriod")
        sSQL = sSQL + vbCrLf + " FROM " + fn_TBName("accper")
        ' The year is written as a quoted literal, so the comparison leaves it to the database to
        ' match it against uyear.
        sSQL = sSQL + vbCrLf + " Where uyear = '" + CStr(CurrentRowItem.Year) + "'"
        sSQL = sSQL + vbCrLf + " ORDER BY accper"

        bRet = CurrentTransfer.TranData(sSQL)

        Return bRet
    End Function


    ''' <summary>
    ''' Merges five reference tables into one flat auxiliary-item list, tagged C (customers), S
    ''' (suppliers), E (employees), D (departments) and P (items). The same letters appear in
    ''' TransferProjectType and in the type columns of TransferAccount and TransferBalance.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        ' Only the first branch carries aliases; a UNION takes its column names from the first
        ' SELECT, so later branches just have to match its column count and order.
        sSQL = sSQL + vbCrLf + " SELECT 'C'" + AppendColName("ProjTypeCode")
        sSQL = sSQL + vbCrLf + ",compno" + AppendColName("ProjCode")
        sSQL = sSQL + vbCrLf + ",compname" + AppendColName("ProjName")
        sSQL = sSQL + vbCrLf + ",''" + AppendColName("ProjParentCode")
        ' Every item is sent as level 1, detail, with an empty parent, so no hierarchy is built.
        sSQL = sSQL + vbCrLf + ",1" + AppendColName("ProjLevel")
        sSQL = sSQL + vbCrLf + ",1" + AppendColName("ProjIsDetail")
        sSQL = sSQL + vbCrLf + " FROM " + fn_TBName("customfile")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT 'S'"
        sSQL = sSQL + vbCrLf + ",compno"
        sSQL = sSQL + vbCrLf + ",compname"
        sSQL = sSQL + vbCrLf + ",''"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + " FROM " + fn_TBName("supplyfile")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT 'E'"
        sSQL = sSQL + vbCrLf + ",empno"
        sSQL = sSQL + vbCrLf + ",lastname"
        sSQL = sSQL + vbCrLf + ",''"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("employee")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT 'D'"
        sSQL = sSQL + vbCrLf + ",deptno"
        sSQL = sSQL + vbCrLf + ",deptname"
        sSQL = sSQL + vbCrLf + ",''"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("dept")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT 'P'"
        sSQL = sSQL + vbCrLf + ",proj_code"
        sSQL = sSQL + vbCrLf + ",proj_name"
        sSQL = sSQL + vbCrLf + ",''"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + ",1"
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("fg_item")
        ' Sorted by type letter and then code.
        sSQL = sSQL + vbCrLf + " order by 1,2"

        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Produces one row per type letter with a fixed Chinese label. Each branch is "distinct" over
    ''' a constant, so a type appears only when its source table has at least one row; an empty dept
    ''' table, for example, yields no D type.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        sSQL = sSQL + vbCrLf + " SELECT distinct 'C'" + AppendColName("ProjTypeCode")
        sSQL = sSQL + vbCrLf + " ,'客户核算'" + AppendColName("ProjTypeName")
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("customfile")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT distinct 'S','供应商核算'"
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("supplyfile")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT distinct 'E','人员核算'"
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("employee")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT distinct 'D','部门核算'"
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("dept")
        sSQL = sSQL + vbCrLf + " union all"
        sSQL = sSQL + vbCrLf + " SELECT distinct 'P','项目核算'"
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("fg_item")
        sSQL = sSQL + vbCrLf + " order by 1"

        Return CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Sends the chart of accounts from fg_acco. AcctCate is the first character of ac_code, and
    ''' AcctDC is 1 when ac_bala is '1' and -1 otherwise. AcctProjCount counts the auxiliary flags
    ''' set, and the five type columns give C, S, E, D or P for each flag and NULL otherwise.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT ac_code" + AppendColName("AcctCode")
        sSQL = sSQL + vbCrLf + ",ac_name" + AppendColName("AcctName")
        sSQL = sSQL + vbCrLf + "," + Core.SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara.Item("DBType"), "ac_code", 1, 1) + AppendColName("AcctCate")
        sSQL = sSQL + vbCrLf + "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_bala='1'", "1", "-1") + AppendColName("AcctDC")
        ' The three ac_char tests can match at most one value, so with the dept and proj flags the
        ' count runs from 0 to 3; ac_char '3' with ac_dept '1' gives 2 and the types C, NULL,
        ' NULL, D, NULL.
        sSQL = sSQL + vbCrLf + "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='3'", "1", "0")
        sSQL = sSQL + vbCrLf + "+" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='4'", "1", "0")
        sSQL = sSQL + vbCrLf + "+" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='5'", "1", "0")
        sSQL = sSQL + vbCrLf + "+" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_dept='1'", "1", "0")
        sSQL = sSQL + vbCrLf + "+" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_proj='1'", "1", "0") + AppendColName("AcctProjCount")
        sSQL = sSQL + vbCrLf + "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='3'", "'C'", "NULL") + AppendColName("AcctProjTypeCode1")
        sSQL = sSQL + vbCrLf + "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='4'", "'S'", "NULL") + AppendColName("AcctProjTypeCode2")
        sSQL = sSQL + vbCrLf + "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_char='5'", "'E'", "NULL") + AppendColName("AcctProjTypeCode3")
        sSQL = sSQL + vbCrLf + "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_dept='1'", "'D'", "NULL") + AppendColName("AcctProjTypeCode4")
        sSQL = sSQL + vbCrLf + "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "ac_proj='1'", "'P'", "NULL") + AppendColName("AcctProjTypeCode5")
        sSQL = sSQL + vbCrLf + " From " + fn_TBName("fg_acco")
        sSQL = sSQL + vbCrLf + " Order by ac_code"

        Return CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Builds the opening balances for BegPeriod as one UNION ALL query: first per account rolled
    ''' up to every ancestor, then per customer, supplier, employee, department and item. Each row
    ''' is AcctCode, five auxiliary code slots in the same C/S/E/D/P order as TransferAccount,
    ''' BegBal and BegQty.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim sSQL As String = ""
        Dim sSQLTmp As String
        Dim i As Integer

        sSQL = "SELECT p.ac_code " + AppendColName("AcctCode")

        ' The account-level branch fills all five auxiliary slots with NULL, each with its alias,
        ' so the branch has the same shape as the ones below.
        For i = 1 To 5
            sSQL = sSQL + vbCrLf + ",NULL"
            Select Case i
                Case 1
                    sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode1")
                Case 2
                    sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode2")
                Case 3
                    sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode3")
                Case 4
                    sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode4")
                Case 5
                    sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode5")
            End Select
        Next i

        '总账期初
        sSQLTmp = ""
        ' For BegPeriod 3 this appends the debit minus credit of periods 01 and 02; for BegPeriod
        ' 1 the loop does not run and nothing is appended.
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("b.de_ap" + Format(i, "00")) + " - " + N2Z("b.cr_ap" + Format(i, "00"))
        Next

        ' Each column reference is wrapped by N2Z, so a NULL column counts as 0 rather than making
        ' the whole sum NULL.
        sSQL = sSQL + vbCrLf + ",sum(" + N2Z("b.bf_bala")
        sSQL = sSQL + vbCrLf + " + (" + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") + sSQLTmp + ")"

        ' The bracket placement means only the movement part is multiplied by the child account's
        ' sign; bf_bala is added unsigned, and the parent's sign then multiplies the whole sum.
        ' bf_bala 100, de_sum 10, cr_sum 30 with both signs -1 gives (100 + (-20) × -1) × -1 =
        ' -120.
        sSQL = sSQL + vbCrLf + " * " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "b.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + ")"
        sSQL = sSQL + vbCrLf + " * " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.ac_bala='1'", "1", "-1") + AppendColName("BegBal")


        '总账数量期初
        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("s.acp_ap" + Format(i, "00")) + " - " + N2Z("s.pay_ap" + Format(i, "00"))
        Next

        ' The quantity opening uses the same shape over gl_quan columns; its movement part is also
        ' multiplied by the child account's b.ac_bala sign.
        sSQL = sSQL + vbCrLf + ",sum(" + N2Z("s.bf_bala")
        sSQL = sSQL + vbCrLf + "+ (" + N2Z("s.acp_sum") + " - " + N2Z("s.pay_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + "* " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "b.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + ")"
        sSQL = sSQL + vbCrLf + " * " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.ac_bala='1'", "1", "-1") + AppendColName("BegQty")

        ' The left join keeps accounts that have no quantity row; their s columns are NULL and N2Z
        ' turns them into 0.
        sSQL = sSQL + vbCrLf + " From (" + fn_TBName("fg_acco", "b")
        sSQL = sSQL + vbCrLf + " left join " + fn_TBName("gl_quan", "s")
        sSQL = sSQL + vbCrLf + " on b.ac_code = s.ac_code )"
        sSQL = sSQL + vbCrLf + " inner join " + fn_TBName("fg_acco", "p")
        ' Oracle "||" concatenation makes each p gather itself and every account whose code starts
        ' with its code: p "1001" sums b "1001", "100101" and "100102", so parent rows hold the
        ' totals of their subtree.
        sSQL = sSQL + vbCrLf + " on b.ac_code Like p.ac_code || '%' "
        sSQL = sSQL + vbCrLf + " Group by p.ac_code,p.ac_bala "

        sSQL = sSQL + vbCrLf + vbCrLf + " union all" + vbCrLf

        'cu_total,cu_quan
        sSQL = sSQL + vbCrLf + " SELECT f.ac_code "
        ' The customer number goes into slot 1 (type C) and the other four slots are empty text.
        sSQL = sSQL + vbCrLf + ",b.compno,'','','',''"

        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("b.den_ap" + Format(i, "00")) + " - " + N2Z("b.crn_ap" + Format(i, "00"))
        Next

        ' Unlike the first branch, here the account's sign multiplies the whole expression,
        ' including the opening column baln_init.
        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("b.baln_init") + " + " + N2Z("b.den_sum") + " - " + N2Z("b.crn_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("s.acp_ap" + Format(i, "00")) + " - " + N2Z("s.pay_ap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("s.bf_init") + " + " + N2Z("s.acp_sum") + " - " + N2Z("s.pay_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        sSQL = sSQL + vbCrLf + "From (" & fn_TBName("cu_total", "b")
        sSQL = sSQL + vbCrLf + " left join " & fn_TBName("cu_quan", "s")
        ' Amount and quantity rows are matched on both customer and account, so quantities from
        ' another customer never mix in.
        sSQL = sSQL + vbCrLf + " on b.compno = s.compno and b.ac_code = s.ac_code )"
        sSQL = sSQL + vbCrLf + " inner join " & fn_TBName("fg_acco", "f")
        ' Only accounts flagged ac_char '3' (the ones TransferAccount tags C) take part.
        sSQL = sSQL + vbCrLf + " on f.ac_char='3' and f.ac_code=b.ac_code"
        sSQL = sSQL + vbCrLf + " group by f.ac_code,b.compno"

        sSQL = sSQL + vbCrLf + vbCrLf + " union all" + vbCrLf

        've_total,ve_quan
        sSQL = sSQL + vbCrLf + " SELECT f.ac_code "
        ' Supplier numbers fill slot 2 and only ac_char '4' accounts are joined, mirroring the
        ' customer branch over ve_total and ve_quan.
        sSQL = sSQL + vbCrLf + ",'',b.compno,'','',''"
        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("b.den_ap" + Format(i, "00")) + " - " + N2Z("b.crn_ap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("b.baln_init") + " + " + N2Z("b.den_sum") + " - " + N2Z("b.crn_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("s.acp_ap" + Format(i, "00")) + " - " + N2Z("s.pay_ap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("s.bf_init") + " + " + N2Z("s.acp_sum") + " - " + N2Z("s.pay_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        sSQL = sSQL + vbCrLf + " From (" & fn_TBName("ve_total", "b")
        sSQL = sSQL + vbCrLf + " left join " & fn_TBName("ve_quan", "s")
        sSQL = sSQL + vbCrLf + " on b.compno = s.compno and b.ac_code = s.ac_code)"
        sSQL = sSQL + vbCrLf + " inner join " & fn_TBName("fg_acco", "f")
        sSQL = sSQL + vbCrLf + " on f.ac_char='4' and f.ac_code=b.ac_code"
        sSQL = sSQL + vbCrLf + " group by f.ac_code,b.compno"

        sSQL = sSQL + vbCrLf + vbCrLf + " union all" + vbCrLf

        'gl_indi
        sSQL = sSQL + vbCrLf + " SELECT f.ac_code "
        ' Employee codes fill slot 3 for ac_char '5' accounts; this branch has no quantity table,
        ' so BegQty is the constant 0.
        sSQL = sSQL + vbCrLf + ",'','',b.indivi,'',''"


        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("b.de_ap" + Format(i, "00")) + " - " + N2Z("b.cr_ap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") + sSQLTmp + ")"

        sSQL = sSQL + vbCrLf + ")"

        sSQL = sSQL + vbCrLf + ",0"

        ' An old-style comma join with the condition in WHERE acts as an inner join, so only
        ' accounts with gl_indi rows appear.
        sSQL = sSQL + vbCrLf + " From " + fn_TBName("fg_acco", "f")
        sSQL = sSQL + vbCrLf + " ," + fn_TBName("gl_indi", "b")
        sSQL = sSQL + vbCrLf + " where f.ac_char='5'"
        sSQL = sSQL + vbCrLf + " and f.ac_code=b.ac_code"
        sSQL = sSQL + vbCrLf + " group by f.ac_code,b.indivi"


        sSQL = sSQL + vbCrLf + vbCrLf + " union all" + vbCrLf

        'gl_dept,gl_dequan
        sSQL = sSQL + vbCrLf + " SELECT f.ac_code "
        ' Department codes fill slot 4 for accounts with ac_dept '1'; quantities come from
        ' gl_dequan matched on department and account.
        sSQL = sSQL + vbCrLf + ",'','','',b.deptno,''"

        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("b.de_ap" + Format(i, "00")) + " - " + N2Z("b.cr_ap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("s.acp_ap" + Format(i, "00")) + " - " + N2Z("s.pay_ap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        ' The quantity opening in this branch starts from s.bf_bala, whereas the customer and
        ' supplier branches start from s.bf_init.
        sSQL = sSQL + vbCrLf + " * (" + N2Z("s.bf_bala") + " + " + N2Z("s.acp_sum") + " - " + N2Z("s.pay_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        sSQL = sSQL + vbCrLf + " From (" & fn_TBName("gl_dept", "b")
        sSQL = sSQL + vbCrLf + " left join " + fn_TBName("gl_dequan", "s")
        sSQL = sSQL + vbCrLf + " on b.deptno = s.deptno and b.ac_code = s.ac_code )"
        sSQL = sSQL + vbCrLf + " inner join " & fn_TBName("fg_acco", "f")
        sSQL = sSQL + vbCrLf + " on f.ac_dept='1' and f.ac_code=b.ac_code"
        sSQL = sSQL + vbCrLf + " group by f.ac_code,b.deptno"

        sSQL = sSQL + vbCrLf + vbCrLf + " union all" + vbCrLf

        'gl_proj
        sSQL = sSQL + vbCrLf + " SELECT f.ac_code "
        ' Item rows carry both the department (slot 4) and the item code (slot 5) and are grouped
        ' by both, so one item split across departments gives several rows.
        sSQL = sSQL + vbCrLf + ",'','','',b.deptno,b.proj_code"
        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("b.de_ap" + Format(i, "00")) + " - " + N2Z("b.cr_ap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("b.bf_bala") + " + " + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        ' Item quantities come from the same gl_proj row, using the quap and qusum columns instead
        ' of a separate quantity table.
        sSQLTmp = ""
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQLTmp = sSQLTmp + " + " + N2Z("b.de_quap" + Format(i, "00")) + " - " + N2Z("b.cr_quap" + Format(i, "00"))
        Next

        sSQL = sSQL + vbCrLf + ",sum(" + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "f.ac_bala='1'", "1", "-1")
        sSQL = sSQL + vbCrLf + " * (" + N2Z("b.bf_qubala") + " + " + N2Z("b.de_qusum") + " - " + N2Z("b.cr_qusum") + sSQLTmp + ")"
        sSQL = sSQL + vbCrLf + ")"

        sSQL = sSQL + vbCrLf + " From " + fn_TBName("fg_acco", "f")
        sSQL = sSQL + vbCrLf + " ," + fn_TBName("gl_proj", "b")
        sSQL = sSQL + vbCrLf + " where f.ac_proj='1'"
        sSQL = sSQL + vbCrLf + " and f.ac_code=b.ac_code"
        sSQL = sSQL + vbCrLf + " group by f.ac_code,b.deptno,b.proj_code"

        sSQL = sSQL + vbCrLf + " Order By 1"

        ' Appends ",2" to ",6", so the final clause is "Order By 1,2,3,4,5,6": account, then the
        ' five auxiliary slots.
        For i = 1 To 5
            sSQL = sSQL & vbCrLf & "," & CStr(i + 1)
        Next

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Wraps a column reference in the null-to-default expression SQLOperator builds for the
    ''' current row's DBType, "0" by default, so it can only run once CurrentRowItem is set.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String

        Return SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)

    End Function

    ''' <summary>
    ''' Builds the account-level balance of each period from BegPeriod to EndPeriod: opening amount
    ''' and quantity plus that period's debit and credit amount and quantity, rolled up to every
    ''' ancestor by the same prefix join TransferBalance uses.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean

        Dim bRet As Boolean = False
        Dim sSQL As String = ""
        Dim sSQLTmp As String

        Dim sSQLJ As String
        Dim sSQLD As String
        Dim sSQLQJ As String
        Dim sSQLQD As String
        Dim i As Integer
        Dim j As Integer

        sSQL = ""
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod Step 1
            ' sSQL is assigned, not appended, at the start of each pass, so each batch holds a
            ' single period's query.
            sSQL = "SELECT p.ac_code " + AppendColName("Code")
            ' The loop counter is written into the SQL as a constant, tagging every row of the
            ' batch with its period.
            sSQL = sSQL + vbCrLf + "," & i & AppendColName("IntPeriod")


            sSQLTmp = ""
            sSQLD = ""
            sSQLJ = ""
            ' The opening for period i adds the movements of periods 01 to i-1 on top of
            ' bf_bala + de_sum - cr_sum, as TransferBalance does. With i 4 it adds periods 01, 02
            ' and 03. When i is 1, nothing is added.
            For j = 1 To i - 1
                sSQLTmp = sSQLTmp + " + " + N2Z("b.de_ap" + Format(j, "00")) + " - " + N2Z("b.cr_ap" + Format(j, "00"))
            Next

            ' Debit and credit for period i alone come from the de_apNN and cr_apNN columns of
            ' that period; for i 4 these are de_ap04 and cr_ap04.
            sSQLD = N2Z("b.de_ap" + Format(i, "00"))

            sSQLJ = N2Z("b.cr_ap" + Format(i, "00"))

            sSQL = sSQL + vbCrLf + ",sum(" + N2Z("b.bf_bala")
            sSQL = sSQL + vbCrLf + " + (" + N2Z("b.de_sum") + " - " + N2Z("b.cr_sum") + sSQLTmp + ")"
            sSQL = sSQL + vbCrLf + " * " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "b.ac_bala='1'", "1", "-1")
            sSQL = sSQL + vbCrLf + ")"
            sSQL = sSQL + vbCrLf + " * " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.ac_bala='1'", "1", "-1") + AppendColName("BegBal")

            sSQLTmp = ""
            sSQLQD = ""
            sSQLQJ = ""
            For j = 1 To i - 1
                sSQLTmp = sSQLTmp + " + " + N2Z("s.acp_ap" + Format(j, "00")) + " - " + N2Z("s.pay_ap" + Format(j, "00"))
            Next

            ' Quantity movements for period i come from acp_apNN and pay_apNN in gl_quan.
            sSQLQD = (N2Z("s.acp_ap" + Format(i, "00")))
            sSQLQJ = (N2Z("s.pay_ap" + Format(i, "00")))

            sSQL = sSQL + vbCrLf + ",sum(" + N2Z("s.bf_bala")
            sSQL = sSQL + vbCrLf + "+ (" + N2Z("s.acp_sum") + " - " + N2Z("s.pay_sum") + sSQLTmp + ")"
            sSQL = sSQL + vbCrLf + "* " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "b.ac_bala='1'", "1", "-1")
            sSQL = sSQL + vbCrLf + ")"
            sSQL = sSQL + vbCrLf + " * " + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.ac_bala='1'", "1", "-1") + AppendColName("BegQty")

            ' The period movements are summed over the subtree with no sign factor, unlike the
            ' opening columns.
            sSQL = sSQL + vbCrLf + ",sum(" + sSQLD + ")" + AppendColName("DebitBal")
            sSQL = sSQL + vbCrLf + ",sum(" + sSQLJ + ")" + AppendColName("CreditBal")
            sSQL = sSQL + vbCrLf + ",sum(" + sSQLQD + ")" + AppendColName("DebitQty")
            sSQL = sSQL + vbCrLf + ",sum(" + sSQLQJ + ")" + AppendColName("CreditQty")

            sSQL = sSQL + vbCrLf + " From (" + fn_TBName("fg_acco", "b")
            sSQL = sSQL + vbCrLf + " left join " + fn_TBName("gl_quan", "s")
            sSQL = sSQL + vbCrLf + " on b.ac_code = s.ac_code )"
            sSQL = sSQL + vbCrLf + " inner join " + fn_TBName("fg_acco", "p")
            sSQL = sSQL + vbCrLf + " on b.ac_code Like p.ac_code || '%' "
            sSQL = sSQL + vbCrLf + " Group by p.ac_code,p.ac_bala "
            sSQL = sSQL + vbCrLf + " Order by 1 "

            ' Each period goes to TranData as a separate batch. A failed batch returns False at
            ' once; bRet is set to True after the loop only when every batch succeeded.
            If Not CurrentTransfer.TranData(sSQL) Then Return False

        Next i

        bRet = True

        Return bRet

    End Function

    ''' <summary>
    ''' Sends the vouchers of periods BegPeriod to EndPeriod as one UNION ALL query, one branch per
    ''' monthly table gl_trnNN. The auxiliary codes, amounts and quantities come either straight
    ''' from the voucher line or, when A3_IsOldVer is False, from split rows in gl_projtr.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer

        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' The first period gets no UNION ALL in front; every later one is joined to the text
            ' built so far.
            If i > CurrentRowItem.BegPeriod Then
                sSQL = sSQL & vbCrLf & vbCrLf & " UNION ALL " + vbCrLf
            End If
            sSQL = sSQL & vbCrLf & " Select null" & AppendColName("Flag")
            sSQL = sSQL + vbCrLf + ",a.tr_date" + AppendColName("MakeDate")

            ' The period number is written as a constant, since each gl_trnNN table holds one
            ' period.
            sSQL = sSQL + vbCrLf & "," & i & AppendColName("IntPeriod")
            ' The voucher group name is looked up per row from gl_trtype; a type code with no
            ' match leaves VchGroup NULL.
            sSQL = sSQL + vbCrLf + ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) " & AppendColName("VchGroup")


            sSQL = sSQL + vbCrLf + ",a.tr_num" + AppendColName("GroupNum")
            sSQL = sSQL + vbCrLf + ",a.tr_bills" + AppendColName("AttachmentCount")

            sSQL = sSQL + vbCrLf + ",a.ac_code" + AppendColName("AcctCode")

            ' A3_IsOldVer runs a query on every pass, so the layout is checked once per period.
            If A3_IsOldVer() Then

                sSQL = sSQL + vbCrLf + ",a.tr_custom" + AppendColName("ProjCode1")

                sSQL = sSQL + vbCrLf + ",a.tr_vendor" + AppendColName("ProjCode2")

                sSQL = sSQL + vbCrLf + ",a.tr_indivi" + AppendColName("ProjCode3")

                sSQL = sSQL + vbCrLf + ",a.tr_dept" + AppendColName("ProjCode4")

                sSQL = sSQL + vbCrLf + ",a.tr_proj" + AppendColName("ProjCode5")

                sSQL = sSQL + vbCrLf + ",a.tr_note" + AppendColName("Summary")
                sSQL = sSQL + vbCrLf + ",a.tr_de" + AppendColName("DebitBal")
                sSQL = sSQL + vbCrLf + ",a.tr_cr" + AppendColName("CreditBal")

                ' The quantity goes to the debit column when tr_de is set and to the credit column
                ' otherwise, with 0 on the other side.
                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_de is null", "0", "a.quantity") + AppendColName("DebitQty")
                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_cr is null", "0", "a.quantity") + AppendColName("CreditQty")
                sSQL = sSQL + vbCrLf + ",a.producer" + AppendColName("MakeUser")
                ' a.id and a constant 0 are columns 19 and 20, which the final ORDER BY uses to
                ' keep a voucher's lines in id order.
                sSQL = sSQL + vbCrLf & ",a.id,0 "

                ' Format(i, "00") builds the table name; period 3 reads gl_trn03.
                sSQL = sSQL + vbCrLf + " From " + fn_TBName("gl_trn" + Format(i, "00"), "a")

            Else
                ' Each field takes the gl_projtr value when a split row matched (p.trn_id not
                ' null) and the voucher line's own value when none did.
                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_custom", "p.tr_custom")

                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_vendor", "p.tr_vendor")

                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_indivi", "p.tr_indivi")

                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_dept", "p.tr_dept")

                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_proj", "p.tr_proj")

                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_note", "p.tr_note")
                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_de", "p.tr_de")
                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.tr_cr", "p.tr_cr")

                ' The debit or credit side is still chosen by a.tr_de or a.tr_cr on the voucher
                ' line, while the quantity itself may come from the split row.
                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_de is null", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.quantity", "p.quantity"))
                sSQL = sSQL + vbCrLf & "," + SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "a.tr_cr is null", "0", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara.Item("DBType"), "p.trn_id is null", "a.quantity", "p.quantity"))
                sSQL = sSQL + vbCrLf + ",a.producer"
                ' Column 20 is the split row's id, so the several rows one voucher line fans out
                ' into keep a stable order.
                sSQL = sSQL + vbCrLf & ",a.id,p.id "

                sSQL = sSQL + vbCrLf + " From " + fn_TBName("gl_trn" + Format(i, "00"), "a")

                ' A voucher line with three matching gl_projtr rows yields three output rows, each
                ' with that split row's codes and amounts; a line with no match yields one row
                ' from its own values.
                sSQL = sSQL + vbCrLf + " left join " & fn_TBName("gl_projtr", "p")
                sSQL = sSQL + vbCrLf + " on a.id=p.trn_id and a.tr_date=p.tr_date"
                ' Split rows whose debit and credit are both zero (or NULL) are ignored.
                sSQL = sSQL + vbCrLf + " and (p.tr_cr<>0 or p.tr_de<>0)"

            End If

        Next

        ' Sorted by date, voucher group and voucher number, then by columns 19 and 20 appended
        ' below.
        sSQL = sSQL + vbCrLf + " Order by 2,4,5"
        sSQL = sSQL + vbCrLf & "," & CStr(19)
        sSQL = sSQL + vbCrLf & "," & CStr(20)

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Decides the voucher layout by counting gl_projtr rows with tr_id 0: it returns True when the
    ''' query gives no rows or an empty first cell, and False when any count, including 0, comes
    ''' back.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean
        Dim dt As DataTable = Nothing
        Dim sSQL As String = "select count(*)  from " & fn_TBName("gl_projtr") & " where tr_id=0"

        CurrentRowItem.ItemConn.CommandText = sSQL
        dt = CurrentRowItem.ItemConn.GetDataTable
        If CheckEmpty(dt) Then
            Return True
        End If
        If dt.Rows(0)(0).ToString = "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends the product classes as a flat list: each is level 1, detail, with an empty parent.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT prdclass" + AppendColName("ICCode")
        sSQL = sSQL + vbCrLf + ",prdname" + AppendColName("ICName")
        sSQL = sSQL + vbCrLf + ",''" + AppendColName("ICParent")
        sSQL = sSQL + vbCrLf + ",1" + AppendColName("ICLevel")
        sSQL = sSQL + vbCrLf + ",1" + AppendColName("ICIsDetail")
        sSQL = sSQL + vbCrLf + " From " + fn_TBName("prdclass")
        sSQL = sSQL + vbCrLf + " Order by 1"

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Sends each item type's code and name, ordered by code.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        sSQL = "SELECT itemtype" + AppendColName("ICTypeCode")
        sSQL = sSQL + vbCrLf + ",typename" + AppendColName("ICTypeName")
        sSQL = sSQL + vbCrLf + " From " + fn_TBName("itemtype")
        sSQL = sSQL + vbCrLf + " Order by 1"

        Return CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Sends items with their unit name, plan price and a price flag derived from primtdno; sale
    ''' and buy prices are sent as 0.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT i.itemno" + AppendColName("ICItemCode")
        sSQL = sSQL + vbCrLf + ",i.itemname" + AppendColName("ICItemName")
        sSQL = sSQL + vbCrLf + ",i.prdclass" + AppendColName("ICCateCode")
        sSQL = sSQL + vbCrLf + ",i.itemtype" + AppendColName("ICTypeCode")
        sSQL = sSQL + vbCrLf + ",i.descript" + AppendColName("ICItemModel")
        sSQL = sSQL + vbCrLf + ",u.msname" + AppendColName("ICItemUnit")
        sSQL = sSQL + vbCrLf + ",i.planprc" + AppendColName("PlanPrice")
        sSQL = sSQL + vbCrLf + ",0" + AppendColName("SalePrice")
        sSQL = sSQL + vbCrLf + ",0" + AppendColName("BuyPrice")
        ' primtdno 1, 2, 4, 5, 6 and 7 map to 1 to 6 in that order; 3, NULL or any other value
        ' gives 2.
        sSQL = sSQL + vbCrLf + ",case "
        sSQL = sSQL + vbCrLf + " when primtdno = 1 then 1"
        sSQL = sSQL + vbCrLf + " when primtdno = 2 then 2"
        sSQL = sSQL + vbCrLf + " when primtdno = 4 then 3"
        sSQL = sSQL + vbCrLf + " when primtdno = 5 then 4"
        sSQL = sSQL + vbCrLf + " when primtdno = 6 then 5"
        sSQL = sSQL + vbCrLf + " when primtdno = 7 then 6"
        sSQL = sSQL + vbCrLf + " else 2 "
        sSQL = sSQL + vbCrLf + " end" + AppendColName("PriceFlag")
        sSQL = sSQL + vbCrLf + " FROM " + fn_TBName("itemdata", "i")
        sSQL = sSQL + vbCrLf + ", " + fn_TBName("msunit", "u")
        ' Inner joins on msunit, so an item whose unit has no row where msunit equals um_um is
        ' left out.
        sSQL = sSQL + vbCrLf + " where i.msunit=u.msunit"
        sSQL = sSQL + vbCrLf + " and u.msunit=u.um_um "
        sSQL = sSQL + vbCrLf + " Order by 1 "

        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT warehouse" + AppendColName("ICStockCode")
        sSQL = sSQL + vbCrLf + ",whname" + AppendColName("ICStockName")
        sSQL = sSQL + vbCrLf + " FROM " + fn_TBName("warehouse")
        ' Only warehouses with whtype above 0 are sent; TransferICBal applies the same filter, so
        ' balances refer only to warehouses listed here.
        sSQL = sSQL + vbCrLf + " where whtype > 0"
        sSQL = sSQL + vbCrLf + " Order by 1"

        Return CurrentTransfer.TranData(sSQL)

    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""

        ' ICBussTypeFlag is 0 when transqual is 1 and 1 for every other value, NULL included.
        sSQL = "Select transtype" + AppendColName("ICBussCode")
        sSQL = sSQL + vbCrLf + ",transname" + AppendColName("ICBussName")
        sSQL = sSQL + vbCrLf + ",case "
        sSQL = sSQL + vbCrLf + "   when transqual = 1 then 0"
        sSQL = sSQL + vbCrLf + "   else 1"
        sSQL = sSQL + vbCrLf + " end" + AppendColName("ICBussTypeFlag")
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("transtype")
        sSQL = sSQL + vbCrLf + " order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends one block of stock balances per period, joined with UNION ALL. Each block sums
    ''' ec_invtory rows of periods up to i per item across all listed warehouses: rows before i form
    ''' the opening, rows of period i the receipts and issues, and all of them the closing.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod Step 1
            If i > CurrentRowItem.BegPeriod Then
                sSQL = sSQL + vbCrLf + vbCrLf + " union all " & vbCrLf
            End If

            ' The period is a constant in each block, so the blocks separate by column 1.
            sSQL = sSQL + vbCrLf + " SELECT " + CStr(i) + AppendColName("ICBalPeriod")
            sSQL = sSQL + vbCrLf + ",b.itemno" + AppendColName("ICItemCode")

            ' For i 3, rows of periods 1 and 2 form the opening and rows of period 3 the movement;
            ' because of the WHERE below, the end columns equal opening plus receipts minus
            ' issues.
            sSQL = sSQL + vbCrLf + ",sum(case when b.accper < " + CStr(i) + " then " + _
            N2Z("b.inqty") + _
                " else 0 " + _
            "end)"

            sSQL = sSQL + vbCrLf + "-sum(case when b.accper < " + CStr(i) + " then " + _
            N2Z("b.outqty") + _
                " else 0 " + _
            "end)" + AppendColName("ICBegQty")

            sSQL = sSQL + vbCrLf + ",sum(case when b.accper < " + CStr(i) + " then " + _
            N2Z("b.incost") + _
                " else 0 " + _
            "end)"

            sSQL = sSQL + vbCrLf + "-sum(case when b.accper < " + CStr(i) + " then " + _
            N2Z("b.outcost") + _
                " else 0 " + _
            "end)" + AppendColName("ICBegBal")

            ' The cumulative receipt and issue columns are sent as 0.
            sSQL = sSQL + vbCrLf + ",0" + AppendColName("ICSumRecQty")
            sSQL = sSQL + vbCrLf + ",0" + AppendColName("ICSumRecBal")
            sSQL = sSQL + vbCrLf + ",0" + AppendColName("ICSumSendQty")
            sSQL = sSQL + vbCrLf + ",0" + AppendColName("ICSumSendBal")

            sSQL = sSQL + vbCrLf + ",sum(case when b.accper = " + CStr(i) + " then " + _
            N2Z("b.inqty") + _
                "   else 0 " + _
            "end)" + AppendColName("ICRecQty")

            sSQL = sSQL + vbCrLf + ",sum(case when b.accper = " + CStr(i) + " then " + _
            N2Z("b.incost") + _
                "  else 0 " + _
            "end)" + AppendColName("ICRecBal")

            sSQL = sSQL + vbCrLf + ",sum(case when b.accper = " + CStr(i) + " then " + _
            N2Z("b.outqty") + _
                "  else 0 " + _
            "end)" + AppendColName("ICSendQty")

            sSQL = sSQL + vbCrLf + ",sum(case when b.accper = " + CStr(i) + " then " + _
            N2Z("b.outcost") + _
                " else 0 " + _
            "end)" + AppendColName("ICSendBal")

            sSQL = sSQL + vbCrLf + ",sum(" + N2Z("b.inqty") + " - " + N2Z("b.outqty") + ")" + AppendColName("ICEndQty")

            sSQL = sSQL + vbCrLf + ",sum(" + N2Z("b.incost") + "- " + N2Z("b.outcost") + ")" + AppendColName("ICEndBal")

            ' Cost differences are counted only for items with primtdno 1: actual cost minus
            ' planned cost, taken on receipts minus issues.
            sSQL = sSQL + vbCrLf + ",sum(case when i.primtdno= 1 and b.accper < " + CStr(i) + " then "
            sSQL = sSQL + "(" + N2Z("b.incost") + " - " + N2Z("b.inplncost") + ") - "
            sSQL = sSQL + "(" + N2Z("b.outcost") + " - " + N2Z("b.outplncost") + ") else 0 end)" + AppendColName("ICBegDiff")
            sSQL = sSQL + vbCrLf + ",0" + AppendColName("ICSumRecDiff")
            sSQL = sSQL + vbCrLf + ",0" + AppendColName("ICSumSendDiff")
            sSQL = sSQL + vbCrLf + ",sum(case when i.primtdno= 1 and b.accper = " + CStr(i) + " then "
            sSQL = sSQL + "(" + N2Z("b.incost") + " - " + N2Z("b.inplncost") + ") else 0 end)" + AppendColName("ICRecDiff")
            sSQL = sSQL + vbCrLf + ",sum(case when i.primtdno= 1 and b.accper = " + CStr(i) + " then "
            sSQL = sSQL + "(" + N2Z("b.outcost") + "- " + N2Z("b.outplncost") + ") else 0 end)" + AppendColName("ICSendDiff")
            sSQL = sSQL + vbCrLf + ",sum(case when i.primtdno= 1 then "
            sSQL = sSQL + "(" + N2Z("b.incost") + " - " + N2Z("b.inplncost") + ") - "
            sSQL = sSQL + "(" + N2Z("b.outcost") + " - " + N2Z("b.outplncost") + ") else 0 end)" + AppendColName("ICEndDiff")
            sSQL = sSQL + vbCrLf + " FROM " + fn_TBName("ec_invtory", "b")
            sSQL = sSQL + vbCrLf + "," + fn_TBName("itemdata", "i")
            sSQL = sSQL + vbCrLf + "," + fn_TBName("warehouse", "w")
            ' Rows after period i are excluded, so the unfiltered end sums stop at period i.
            sSQL = sSQL + vbCrLf + " where b.accper <= " + CStr(i)
            sSQL = sSQL + vbCrLf + " and b.itemno = i.itemno"
            sSQL = sSQL + vbCrLf + " and b.warehouse = w.warehouse"
            sSQL = sSQL + vbCrLf + " and w.whtype >0 "
            ' Grouping by item alone merges all warehouses into one row per item.
            sSQL = sSQL + vbCrLf + " group by b.itemno"

        Next i
        sSQL = sSQL + vbCrLf + " ORDER BY 1,2"

        Return CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Sends inventory bill lines whose header period falls between BegPeriod and EndPeriod, each
    ''' carrying header fields, item, quantities, money, plan price and the customer name.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT m.transid" + AppendColName("ICListID")
        sSQL = sSQL + vbCrLf + ",m.transno" + AppendColName("ICTypeCode")
        sSQL = sSQL + vbCrLf + ",m.billno" + AppendColName("ICListNo")
        sSQL = sSQL + vbCrLf + ",m.transdt" + AppendColName("ICListDate")
        sSQL = sSQL + vbCrLf + ",m.warehouse" + AppendColName("ICStockCode")
        sSQL = sSQL + vbCrLf + ",'' " + AppendColName("ICSendStockCode")
        sSQL = sSQL + vbCrLf + ",c.compname" + AppendColName("ICCustomName")
        sSQL = sSQL + vbCrLf + ",b.itemno" + AppendColName("ICItemCode")
        sSQL = sSQL + vbCrLf + ",b.prc" + AppendColName("ICPrice")
        sSQL = sSQL + vbCrLf + ",b.qty" + AppendColName("ICQty")
        sSQL = sSQL + vbCrLf + ",b.mony" + AppendColName("ICAmount")
        sSQL = sSQL + vbCrLf + ",i.planprc" + AppendColName("ICPlanPrice")
        sSQL = sSQL + vbCrLf + ",b.plnmony" + AppendColName("ICPlanAmount")
        sSQL = sSQL + vbCrLf + ",m.descript" + AppendColName("ICSummary")
        sSQL = sSQL + vbCrLf + ",m.filinpsn" + AppendColName("ICMaker")
        sSQL = sSQL + vbCrLf + ",b.lineid"
        sSQL = sSQL + vbCrLf + " FROM " + fn_TBName("billhead", "m")
        ' Left joins keep a header with no body lines as one row with NULL item columns; a missing
        ' item or enterprise leaves only those columns NULL.
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("billbody", "b") & " on m.transid = b.transid "
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("itemdata", "i") & " on b.itemno = i.itemno "
        sSQL = sSQL & vbCrLf & " left join " & fn_TBName("enterprise", "c") & " on m.compno = c.compno "
        sSQL = sSQL & vbCrLf & " Where m.accper between " & CStr(CurrentRowItem.BegPeriod) & " and " & CStr(CurrentRowItem.EndPeriod)

        ' Column 16 is b.lineid, so lines stay in order within each bill.
        sSQL = sSQL + vbCrLf + " Order By 1,16"

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Hands TranData an empty query string; no purchase rows are built here.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean

        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Hands TranData an empty query string; no sales rows are built here.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean

        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Hands TranData an empty query string; no wage rows are built here.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean

        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Sends the fixed-asset classes and rebuilds their tree from code prefixes. For codes "01",
    ''' "0101" and "010101", "010101" gets parent "0101" (the largest proper prefix), level 3
    ''' (prefixes counted including itself) and detail 1 (no other code starts with it).
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""

        sSQL = "select c.class_code" + AppendColName("FACode")
        sSQL = sSQL + vbCrLf + ",c.class_name" + AppendColName("FAName")
        ' max() picks the longest proper prefix, because a longer prefix of the same code sorts
        ' after a shorter one; a top-level code has none and its parent is NULL.
        sSQL = sSQL + vbCrLf + ",(select max(class_code) "
        sSQL = sSQL + vbCrLf + " from " & fn_TBName("fa_class")
        sSQL = sSQL + vbCrLf + " where c.class_code like class_code || '%'"
        sSQL = sSQL + vbCrLf + " and class_code <>c.class_code)" + AppendColName("FAParent")
        sSQL = sSQL + vbCrLf + ",(select count(*) "
        sSQL = sSQL + vbCrLf + " from " & fn_TBName("fa_class")
        sSQL = sSQL + vbCrLf + " where c.class_code like class_code || '%')" + AppendColName("FALevel")
        ' A code counts as detail only when it is the one code matching its own prefix; "0101"
        ' matches "0101" and "010101", giving 0.
        sSQL = sSQL + vbCrLf + ",(select case when count(*) >1 then 0 else 1 end "
        sSQL = sSQL + vbCrLf + " from " & fn_TBName("fa_class")
        sSQL = sSQL + vbCrLf + " where class_code like c.class_code || '%')" + AppendColName("FAIsDetail")
        ' The alias is passed inside the table name, so the result is "schema.fa_class c".
        sSQL = sSQL + vbCrLf + " from " & fn_TBName("fa_class c")
        sSQL = sSQL + vbCrLf + " order by 1"

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Sends the asset cards; the card number and asset code both come from fa_code, and the method
    ''' name is looked up in fa_method.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""

        sSQL = "select c.class_code" + AppendColName("FACate")


        sSQL = sSQL + vbCrLf + ",c.fa_code" + AppendColName("FACardNO")
        sSQL = sSQL + vbCrLf + ",c.fa_code" + AppendColName("FACode")
        sSQL = sSQL + vbCrLf + ",c.fa_name" + AppendColName("FAName")
        sSQL = sSQL + vbCrLf + ",c.spec" + AppendColName("FAModel")
        sSQL = sSQL + vbCrLf + ",c.unit" + AppendColName("FAUnit")
        sSQL = sSQL + vbCrLf + ",c.quantity" + AppendColName("FAQty")
        sSQL = sSQL + vbCrLf + ",c.begindate" + AppendColName("FADate")
        sSQL = sSQL + vbCrLf + ",(select meth_name from " + fn_TBName("fa_method") + " where meth_code = c.method)" + AppendColName("FADeprMethod")
        ' depyears is multiplied by 12 to give months; 5 gives 60.
        sSQL = sSQL + vbCrLf + ",c.depyears*12" + AppendColName("FAYear")
        sSQL = sSQL + vbCrLf + ",c.cost" + AppendColName("FAOrgValue")
        sSQL = sSQL + vbCrLf + ",c.accumu" + AppendColName("FASumDepr")
        sSQL = sSQL + vbCrLf + ",c.rate" + AppendColName("FARate")
        sSQL = sSQL + vbCrLf + " from " & fn_TBName("fa_card", "c")
        sSQL = sSQL + vbCrLf + " order by 1,2"

        Return CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Sends the depreciation rows of fa_change with chan_type 11 and an empty way, for periods
    ''' BegPeriod to EndPeriod; voucher group and number are sent empty.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean

        Dim sSQL As String = ""

        sSQL = "select mon" + AppendColName("FAPeriod")
        sSQL = sSQL + vbCrLf + ",enterdate" + AppendColName("FADate")
        sSQL = sSQL + vbCrLf + ",fa_code" + AppendColName("FACardNo")
        sSQL = sSQL + vbCrLf + ",newcost" + AppendColName("FABegOrgValue")
        ' FACurRate = newdepvalu / (newcost - newremain). newcost 1000, newremain 100 and
        ' newdepvalu 9 give 0.01. When newcost equals newremain, FACurRate is NULL.
        sSQL = sSQL + vbCrLf + ",newdepvalu/nullif(newcost-newremain,0)" + AppendColName("FACurRate")
        sSQL = sSQL + vbCrLf + ",newdepvalu" + AppendColName("FACurDepr")
        sSQL = sSQL + vbCrLf + ",''" + AppendColName("FAGroup")
        sSQL = sSQL + vbCrLf + ",''" + AppendColName("FAGroupNum")
        sSQL = sSQL + vbCrLf + " from " + fn_TBName("fa_change")
        sSQL = sSQL + vbCrLf + " where chan_type=11"
        sSQL = sSQL + vbCrLf + " and way is null"
        ' mon is compared with the period range directly, so it is taken as a period number.
        sSQL = sSQL + vbCrLf + " and mon between " + CStr(CurrentRowItem.BegPeriod) + " and " + CStr(CurrentRowItem.EndPeriod)
        ' Sorted by period, then by card code.
        sSQL = sSQL + vbCrLf + " order by 1,3"

        Return CurrentTransfer.TranData(sSQL)

    End Function

End Class
