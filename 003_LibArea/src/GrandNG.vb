' Reads general-ledger, inventory, wage and fixed-asset data from a family of account-set
' databases and hands each category to CurrentTransfer.TranData as one SQL string built for the
' current provider type. The base class drives the order. InstallResults and AutoGet settle the
' provider type and connection values. GetAccounts then turns each account-set row into a
' FinRowItem that carries its own connection and the ExpPara keys DBType and mDBName, and
' GetYears, GetPeriods and the Transfer overrides read CurrentRowItem for table prefix, dialect
' and period range. State is shared between calls: GetAccounts sets sLoadDBName just before
' OnGetKingDeeOption reads it, TransferWage needs NG_GZ to fill vCase, and TransferFA_Card reuses
' the code-length string sLen that TransferFA_Cate builds.
Imports Std
Imports Core
Imports Extend
''' <summary>
''' Project type codes C, D, E and P tie several overrides together: TransferProject and
''' TransferProjectType emit them, TransferAccount flags them in slots 1 to 4 in the order C, E, D,
''' P, and TransferBalance puts customer, personal, department and project codes in positions 1 to 4
''' in that same order.
''' </summary>
Public Class GrandNG
    Inherits LibFinCollect

    ''' <summary>
    ''' Schema of the account set whose periods are being read while the account sets are loaded.
    ''' </summary>
    Dim sLoadDBName As String = ""

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Initial()
        ' Starts from DbCate.SqlServer; AutoGet overwrites DataBaseType when the search result
        ' carries a parameter, so this value holds only when no parameter is given.
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer
        ' Adds a browse filter for files matching user*.db, the same USER prefix that
        ' OnLoadAcctMore and OnLoadAcct use for account-set database names.
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("新中大Anywhere数据文件(user*.db)", "user*.db", False))
        '科目去重一定要有
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "km"))
        ' Each Checker pairs a number with a table name; the tables registered here are ones the
        ' transfer queries read, such as km in TransferAccount and z_projkm in its project-count
        ' subqueries.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "z_projkm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "km"))
        ' Together with the entries that follow, these name tables the TransferBalance union
        ' reads: km, hz, slhz, z_dwwl, z_gr, bmhz and z_proj.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "hz"))
        '年初余额取自数量汇总才能平账
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "slhz"))
        '辅助余额有时有差异，有时没有
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_dwwl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_gr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "bmhz"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "z_proj"))
        ' The same table may be registered under more than one number, as km, hz and slhz are
        ' here.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "hz"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "slhz"))
        '凭证数据的检查
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "dwtx"))
        ' With dwtx above, these are the four tables behind the C, D, E and P rows of
        ' TransferProject and TransferProjectType.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_bmry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_gr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "z_items"))
    End Sub

    ''' <summary>
    ''' 自动读取，一般根据文件查找定位，主要给数据文件，不用再重新选了
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function AutoGet() As Boolean
        ' Returns False and changes nothing when the search result has no parameter. Otherwise the
        ' parameter is the 'source|type' text that InstallResults builds. It is split on '|' and
        ' the second part becomes DataBaseType. Only for DbCate.Anywhere does the first part
        ' become ConnectParamter.DataBase. For example, 'PUBDATA|n', where n is the numeric value
        ' of DbCate.Anywhere, sets that type and DataBase 'PUBDATA'.
        Dim bReturn As Boolean = False
        '没有参数表示要分配、使用
        '有参数表示，自动加载
        '参数格式  数据源@数据库
        '对于oracle、sybase，数据源指定的就是数据库，因此数据库不用指定
        If CurrentSearchResult.Parameter = "" Then
        Else
            Dim arr As Object
            ' A parameter without '|' gives a one-element array, so reading arr(1) below raises an
            ' exception instead of returning False.
            arr = Split(CurrentSearchResult.Parameter, "|")
            ' arr(1) is text; it is converted to the enum here and again with CLng for the
            ' comparison, so it must hold the enum's number, as InstallResults writes it.
            Me.CurrentMainConfig.DataBaseType = arr(1)
            If CLng(arr(1)) = DataProvider.DbCate.Anywhere Then
                Me.CurrentMainConfig.ConnectParamter.DataBase = arr(0)
            End If
            bReturn = True
        End If
        AutoGet = bReturn
    End Function

    ''' <summary>
    ''' 查找所有的可用数据源
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        ' Returns a list with at most one SearchParameter, and an empty list when no INI file or
        ' recognised vendor is found. Its Parameter is 'server|type', where type is the numeric
        ' DbCate value; AutoGet and GetAccounts both split it on '|'.
        Dim bReturn As List(Of Std.SearchParameter) = Nothing
        Dim vResultValue As List(Of SearchParameter) = New List(Of SearchParameter)
        Dim arr As New ArrayList
        Dim sText As String
        Dim sTextSource1, sTextSource2 As String
        sText = ""
        ' GetUninstallPath gives a folder path. The next steps drop one trailing backslash and
        ' then the last path segment, so the INI is looked up in the parent folder. Example:
        ' 'C:\A\B\' becomes 'C:\A\B'. StrReverse gives 'B\A\:C', whose first backslash is at 2,
        ' and Left keeps 6 - 2 = 4 characters, 'C:\A'.
        Dim sTemp As String = Core.Common.GetUninstallPath("NGPower_ENV", "-f")
        If Right(sTemp, 1) = "\" Then
            sTemp = Left(sTemp, Len(sTemp) - 1)
        End If
        ' A path with no backslash is cleared, so File.Exists below is asked about '\HSDW\NG.INI',
        ' a path from the current drive root.
        If InStr(1, sTemp, "\") = 0 Then
            sTemp = ""
        Else
            sTemp = Left(sTemp, Len(sTemp) - InStr(1, StrReverse(sTemp), "\"))
        End If
        If System.IO.File.Exists(sTemp & "\HSDW\NG.INI") Then
            sTextSource1 = ""
            Dim sAccoutn As String
            ' VENDOR is uppercased before matching, so the tests below ignore case. Servername is
            ' kept exactly as read and becomes the part of the parameter before '|'.
            sAccoutn = UCase(FileOperator.ReadProFile(sTemp & "\HSDW\NG.INI", "Database", "VENDOR"))
            sTextSource2 = FileOperator.ReadProFile(sTemp & "\HSDW\NG.INI", "Database", "Servername")
            ' The vendor tests run in order MSSQL, ORACLE, SYC, each as a substring match, and the
            ' first hit wins. Only when none matches is the registry consulted. A non-empty
            ' DatabaseName under the current user's ODBC data source PUBDATA selects
            ' DbCate.Anywhere with the fixed source 'PUBDATA' instead of the INI server name.
            If InStr(1, sAccoutn, "MSSQL") > 0 Then
                ' Concatenating the DbCate member with & writes its numeric value, which AutoGet
                ' later reads back with CLng.
                sTextSource1 = sTextSource2 & "|" & DataProvider.DbCate.SqlServer
                sText = "SQL Server"
            ElseIf InStr(1, sAccoutn, "ORACLE") > 0 Then
                sTextSource1 = sTextSource2 & "|" & DataProvider.DbCate.Oracle
                sText = "Oracle"
            ElseIf InStr(1, sAccoutn, "SYC") > 0 Then
                sTextSource1 = sTextSource2 & "|" & DataProvider.DbCate.Sybase
                sText = "Sybase"
            ElseIf RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, _
                "Software\ODBC\ODBC.INI\PUBDATA", "DatabaseName") <> "" Then
                sTextSource1 = "PUBDATA|" & DataProvider.DbCate.Anywhere
                sText = "AnyWhere"
            End If
            ' sText stays empty when no branch matched; then nothing is added even though the INI
            ' exists. Otherwise the display text wraps the provider label in the product prefix.
            If sText <> "" Then
                sText = "新中大 NG/SE@(" & sText & ")"
                vResultValue.Add(New SearchParameter(sText, sTextSource1))
            End If
        End If
        bReturn = vResultValue
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds one FinRowItem per account-set row. All three loaders return the same AcctData
    ''' columns, which are read here by name. The result is Nothing, not an empty list, when the
    ''' chosen loader gives no rows.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim bResult As List(Of Std.FinRowItem) = Nothing
        Dim vResultValue As List(Of Std.FinRowItem) = New List(Of Std.FinRowItem)
        Dim dtTemp As DataTable = Nothing
        ' DbCate.Anywhere and DbCate.Access read a single account set from the location in the
        ' part of the search parameter before '|'. Otherwise, ddsGLData load mode reads the unit
        ' and year catalogue through OnLoadAcct, and any other mode scans the server for USER
        ' databases through OnLoadAcctMore.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Anywhere Or CurrentMainConfig.DataBaseType = DataProvider.DbCate.Access Then
            dtTemp = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
        ElseIf AccountLoadCate = Std.StdEnum.LoadCate.ddsGLData Then
            dtTemp = OnLoadAcct()
        Else
            '常规加载
            dtTemp = OnLoadAcctMore()
        End If
        If Common.CheckEmpty(dtTemp) Then
            Exit Function
        End If
        Dim cItem As Std.FinRowItem
        Dim cRes As Core.DataProvider
        ' Each row gets its own DataProvider, built from that row's DBType, Database, ServerName,
        ' UID and PWD and stored as ItemConn. The Transfer methods run their SQL through it once
        ' the item is current.
        For ii As Integer = 0 To dtTemp.Rows.Count - 1
            cItem = New Std.FinRowItem()
            cRes = ConnectService.Instance.CreateProvider(dtTemp.Rows(ii)("DBType"), dtTemp.Rows(ii)("Database"), _
                                                    dtTemp.Rows(ii)("ServerName"), dtTemp.Rows(ii)("UID"), dtTemp.Rows(ii)("PWD"))
            cItem.Code = dtTemp.Rows(ii)("ZtBh")
            cItem.Name = dtTemp.Rows(ii)("ZtName")
            cItem.CompanyName = dtTemp.Rows(ii)("DispName")
            ' The ExpPara keys DBType and mDBName are what the Transfer methods test for dialect
            ' and what fn_TBName uses as the Oracle schema prefix.
            cItem.ExpPara.Add("DBType", dtTemp.Rows(ii)("DBType"))
            cItem.ExpPara.Add("mDBName", dtTemp.Rows(ii)("Database"))
            cItem.ItemConn = cRes
            vResultValue.Add(cItem)
            '因为金碟帐套中间可以调整启用期间，要处理一番
            sLoadDBName = Common.FormatValue(dtTemp.Rows(ii)("Database"), Enums.iDataFormat.String, )
            ' The five ByRef arguments receive the start year and period, the current year and
            ' period, and the year-end flag. All five stay zero when z_jzbz yields no year.
            Me.OnGetKingDeeOption(cRes, cItem.AcctInfo_UseYear, cItem.AcctInfo_UseMonth, cItem.AcctInfo_CurrentYear, cItem.AcctInfo_CurrentMonth, cItem.YearEnd)
        Next
        bResult = vResultValue
        Return bResult
    End Function
    ''' <summary>
    ''' 处理开始年月，避免因为调整启用时间造成期间混乱问题
    ''' </summary>
    ''' <param name="db"></param>
    ''' <param name="FStartYear"></param>
    ''' <param name="FStartPeriod"></param>
    ''' <param name="FCurrYear"></param>
    ''' <param name="FCurrPeriod"></param>
    ''' <param name="FYearEnd"></param>
    ''' <remarks></remarks>
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, _
                                   ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, ByRef FYearEnd As Integer)
        'AnyWhere
        '启用年期间如果没有找到 则用第一个有结账日期的会计期间
        Dim dt As New DataTable
        ' Every output is zeroed first, so either early exit below leaves zeros in whatever was
        ' not yet filled. An empty year query leaves all five at zero; an empty month query leaves
        ' only the two years set.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        FYearEnd = 0
        Dim sSQL As String = ""
        Dim sJZBZ As String = "z_jzbz"
        ' Only Oracle gets the schema prefix, taken from sLoadDBName; other providers use the bare
        ' z_jzbz name on the connection passed in.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then sJZBZ = sLoadDBName & ".z_jzbz"
        ' Builds twelve SELECT DISTINCT branches, one per column yj01 to yj12, joined by UNION so
        ' that duplicates across columns collapse. Each branch converts the date with style 102
        ' (yyyy.mm.dd), keeps characters 1 to 4, the year, and skips NULL columns. Ordered by 1,
        ' the first row holds the earliest year.
        For ii As Integer = 1 To 12
            If ii = 1 Then
                sSQL = "select distinct "
            Else
                sSQL = sSQL & vbCrLf & " UNION "
                sSQL = sSQL & vbCrLf & " select distinct "
            End If
            sSQL = sSQL & vbCrLf & SQLOperator.GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(ii, "00") & ",102)", 1, 4)
            sSQL = sSQL & vbCrLf & " from " & sJZBZ & " where yj" & Format(ii, "00") & " is not null"
        Next
        sSQL = sSQL & vbCrLf & " order by 1"
        db.CommandText = sSQL
        dt = db.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Sub
        ' The start year and the current year both take the first, smallest, year in the list.
        FStartYear = Common.FormatValue(dt.Rows(0).Item(0), Enums.iDataFormat.Int, )
        FCurrYear = Common.FormatValue(dt.Rows(0).Item(0), Enums.iDataFormat.Int, )
        'AnyWhere
        '启用年期间如果没有找到 则用第一个有结账日期的会计期间
        sSQL = ""
        For ii As Integer = 1 To 12
            If ii = 1 Then
                sSQL = "select distinct "
            Else
                sSQL = sSQL & vbCrLf & " UNION "
                sSQL = sSQL & vbCrLf & " select distinct "
            End If
            ' Same union, but characters 6 and 7 of the yyyy.mm.dd text give the month, so months
            ' from all years are pooled. Example: dates 2019.01.31 and 2019.02.28 give rows '01'
            ' and '02'.
            sSQL = sSQL & vbCrLf & SQLOperator.GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(ii, "00") & ",102)", 6, 2)
            sSQL = sSQL & vbCrLf & " from " & sJZBZ & " where yj" & Format(ii, "00") & " is not null"
        Next
        sSQL = sSQL & vbCrLf & " order by 1"
        dt = New DataTable
        db.CommandText = sSQL
        dt = db.GetDataTable
        If Common.CheckEmpty(dt) Then Exit Sub
        ' The smallest month becomes the start period.
        FStartPeriod = Common.FormatValue(dt.Rows(0).Item(0), Enums.iDataFormat.Int, )
        ' The largest month decides the current period. If 12 is present, FYearEnd becomes 1 and
        ' the current period restarts at 1. Otherwise the current period is one past the largest
        ' month, so months 01 to 05 give period 6.
        If Common.FormatValue(dt.Rows(dt.Rows.Count - 1).Item(0), Enums.iDataFormat.Int, ) = 12 Then
            FYearEnd = 1
            FCurrPeriod = 1
        Else
            FCurrPeriod = Common.FormatValue(dt.Rows(dt.Rows.Count - 1).Item(0), Enums.iDataFormat.Int, ) + 1
        End If
    End Sub

    ''' <summary>
    ''' 一般只有一个机构，也不可能让用户再选择预加载
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' Returns at most one row, with code '0001', in the AcctData layout. The DbCate.Anywhere
        ' branch always adds a row, even for a path that does not exist. The DbCate.Access branch
        ' returns Nothing unless sFile is a folder holding KM.DBF, and any other provider type
        ' gets the empty table.
        Dim dt As New DataTable
        Dim dtReturn As DataTable = Nothing
        Dim dr, drNew As DataRow
        dtReturn = New DataTable
        ' AcctData's column names are shared with OnLoadAcctMore and OnLoadAcct, and GetAccounts
        ' reads them by name, so a rename must be made in all four places.
        dtReturn.TableName = "AcctData"
        '公共的
        dtReturn.Columns.Add("ZtBh")
        dtReturn.Columns.Add("ZtName")
        dtReturn.Columns.Add("Database")
        dtReturn.Columns.Add("ServerName")
        dtReturn.Columns.Add("DBType")
        ' DBType is the only typed column; the others default to String, and the DbCate value
        ' stored later is converted to this column's type.
        dtReturn.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtReturn.Columns.Add("UID")
        dtReturn.Columns.Add("PWD")
        dtReturn.Columns.Add("DispName") '用于显示而保留，一般帐套名称一样，显示时会混淆
        'oracle、sybase、sqlserver数据源就是数据库，就以此进行判断
        'access需要查找数据库名称
        '数据库需要指定，并制定filter，必须带 @俗语也是
        If sFile = "" Then sFile = CurrentMainConfig.ConnectParamter.DataBase
        ' An empty sFile falls back to ConnectParamter.DataBase, the value AutoGet fills for
        ' DbCate.Anywhere.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Anywhere Then
            drNew = dtReturn.NewRow
            drNew.Item("ZtBh") = "0001"
            If System.IO.File.Exists(sFile) Then
                ' For an existing file the name is the file name without its extension, and
                ' DispName keeps that name's last four characters. So 'user2019.db' gives ZtName
                ' 'user2019' and DispName '2019'.
                drNew.Item("ZtName") = FileOperator.GetFileNameWOExt(sFile)
                drNew.Item("ServerName") = sFile
                drNew.Item("Database") = sFile
                drNew.Item("DBType") = CurrentMainConfig.DataBaseType
                drNew.Item("UID") = CurrentMainConfig.ConnectParamter.User
                drNew.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                drNew.Item("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
                dtReturn.Rows.Add(drNew)
            Else
                ' A missing file still yields a row, using the whole path as the name; server and
                ' database are the path in both branches.
                drNew.Item("ZtName") = sFile
                drNew.Item("ServerName") = sFile
                drNew.Item("Database") = sFile
                drNew.Item("DBType") = CurrentMainConfig.DataBaseType
                drNew.Item("UID") = CurrentMainConfig.ConnectParamter.User
                drNew.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                drNew.Item("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
                dtReturn.Rows.Add(drNew)
            End If
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.Access Then
            ' The Access case treats sFile as a folder and requires KM.DBF inside it. Without that
            ' file the function exits before assigning its result and returns Nothing.
            If System.IO.File.Exists(sFile & "\KM.DBF") = False Then
                Exit Function
            End If
            dr = dtReturn.NewRow
            dr.Item("ZtBh") = "0001"
            dr.Item("ZtName") = FileOperator.GetFileNameWOExt(sFile)
            dr.Item("ServerName") = FileOperator.GetFileNameWOExt(sFile)
            dr.Item("Database") = sFile
            dr.Item("DBType") = CurrentMainConfig.DataBaseType
            dr.Item("UID") = CurrentMainConfig.ConnectParamter.User
            dr.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
            dr.Item("DispName") = Right(FileOperator.GetFileNameWOExt(sFile), 4)
            dtReturn.Rows.Add(dr)
        End If
        OnLoadDataFile = dtReturn
    End Function

    ''' <summary>
    ''' Lists the account sets found on the server as AcctData rows. On DbCate.SqlServer and
    ''' DbCate.Sybase these are USER-prefixed database names; on DbCate.Oracle they are
    ''' USER-prefixed schema owners.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim sTemp As String = ""
        Dim ArrUserData As New ArrayList '存储帐套数据，稍后组合即可
        Dim dtReturn As New DataTable
        Dim dtServerDName As New DataTable
        '公共的
        dtReturn.TableName = "AcctData"
        dtReturn.Columns.Add("ZtBh")
        dtReturn.Columns.Add("ZtName")
        dtReturn.Columns.Add("Database")
        dtReturn.Columns.Add("ServerName")
        dtReturn.Columns.Add("DBType")
        dtReturn.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtReturn.Columns.Add("UID")
        dtReturn.Columns.Add("PWD")
        dtReturn.Columns.Add("DispName") '用于显示而保留，一般帐套名称一样，显示时会混淆

        Dim sSQL As String = ""
        ' The empty table is set as the result up front, so each Exit Function below returns a
        ' table with the AcctData columns instead of Nothing.
        OnLoadAcctMore = dtReturn
        '加载所有帐套 测试通过 9.13
        Dim DTData As DataTable
        ' For DbCate.SqlServer and DbCate.Sybase, MainConn points at master, and sysdatabases is
        ' listed for names starting with USER in any case. A second query is then built that, for
        ' each such database, returns its name only when its own sysobjects holds a user table
        ' Z_PZ01.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.SqlServer Or CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            sTemp = " Select name "
            sTemp = sTemp & " from sysdatabases "
            sTemp = sTemp & " Where upper(name)  like 'USER%'"
            sTemp = sTemp & " Order by name "
            CurrentMainConfig.MainConn.CommandText = sTemp
            dtServerDName = CurrentMainConfig.MainConn.GetDataTable
            sTemp = ""
            For ii As Integer = 0 To dtServerDName.Rows.Count - 1
                If sTemp <> "" Then
                    sTemp = sTemp & vbCrLf & " union all "
                End If
                ' The database name appears twice: once as a string literal, so the branch returns
                ' it, and once in brackets as the database part of the sysobjects name. For
                ' USER012019 the branch reads select 'USER012019' n1 from
                ' [USER012019].dbo.sysobjects with the Z_PZ01 filter.
                sTemp = sTemp & " select '" & Common.FormatValue(dtServerDName.Rows(ii).Item(0), Enums.iDataFormat.String, ) & "' n1"
                sTemp = sTemp & " from [" & Common.FormatValue(dtServerDName.Rows(ii).Item(0), Enums.iDataFormat.String, ) & "].dbo.sysobjects "
                sTemp = sTemp & " where upper(name) ='Z_PZ01' and type ='U'"
            Next

            If sTemp <> "" Then
                sTemp = sTemp & " order by 1"
            End If
            ' With no USER databases sTemp stays empty, and the method returns the empty table
            ' without running a second query.
            If sTemp = "" Then
                Exit Function
            End If
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            ' On Oracle one query does the whole job: it returns the distinct owners of a table
            ' Z_PZ01 whose names start with USER, and each owner becomes one account set.
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(DataProvider.DbCate.Oracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
            sTemp = " select distinct OWNER "
            sTemp = sTemp & " from SYS.ALL_TABLES"
            sTemp = sTemp & " where upper(TABLE_NAME) ='Z_PZ01'"
            sTemp = sTemp & " and OWNER like 'USER%'"
            sTemp = sTemp & " order by OWNER "
        End If
        ' Runs the discovery query built above; the first column of each row is a database or
        ' owner name.
        CurrentMainConfig.MainConn.CommandText = sTemp
        DTData = CurrentMainConfig.MainConn.GetDataTable

        If Common.CheckEmpty(DTData) Then
            Exit Function
        End If
        For iCnt As Integer = 0 To DTData.Rows.Count - 1
            Dim drNew As DataRow
            drNew = dtReturn.NewRow
            ' ZtBh takes characters 5 and 6 of the name, the two right after USER, so 'USER012019'
            ' gives '01'. The full name serves as ZtName, Database and DispName.
            drNew.Item("ZtBh") = Mid(Common.FormatValue(DTData.Rows(iCnt).Item(0), Enums.iDataFormat.String, ), 5, 2)
            drNew.Item("ZtName") = DTData.Rows(iCnt).Item(0)
            drNew.Item("ServerName") = CurrentMainConfig.ConnectParamter.Server
            drNew.Item("Database") = DTData.Rows(iCnt).Item(0)
            drNew.Item("DBType") = CurrentMainConfig.DataBaseType
            drNew.Item("UID") = CurrentMainConfig.ConnectParamter.User
            drNew.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
            drNew.Item("DispName") = DTData.Rows(iCnt).Item(0)
            dtReturn.Rows.Add(drNew)
        Next
        OnLoadAcctMore = dtReturn
    End Function
    ''' <summary>
    ''' Reads the unit and year catalogue from PUBDATA and returns one AcctData row per unit and
    ''' year. Each row points at a database named USER followed by the unit code and the year.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        Dim sTemp As String = ""
        Dim cls As DataTable = Nothing
        Dim bReturn As DataTable = Nothing
        Dim dtTemp, dtReturn As DataTable
        Dim drNew As DataRow
        Dim dsTemp As DataSet
        ' Chooses the catalogue MainConn opens. DbCate.Anywhere uses the Server text up to its
        ' first comma, DbCate.Access the whole Server text, and the others PUBDATA. An empty
        ' Server makes the method return Nothing in every branch except Oracle, which has no such
        ' check.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Anywhere Then
            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sTemp = CurrentMainConfig.ConnectParamter.Server
            ' Example: Server 'PUBDATA,host' gives 'PUBDATA'. InStr returns the comma's position,
            ' and any non-zero position counts as True.
            If InStr(1, sTemp, ",") Then sTemp = Left(sTemp, InStr(1, sTemp, ",") - 1)
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sTemp, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.Access Then
            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sTemp = CurrentMainConfig.ConnectParamter.Server
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sTemp, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        ElseIf CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        Else
            If CurrentMainConfig.ConnectParamter.Server = "" Then Exit Function
            sTemp = "PUBDATA"
            CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        End If
        ' dwmc is selected twice so that column 1 feeds ZtName and column 2 feeds DispName. Column
        ' 4 joins 'USER', dwdm and year into the account-set database name, so dwdm '01' and year
        ' '2019' give 'USER012019'.
        sTemp = "SELECT u.dwdm"
        sTemp = sTemp & ",u.dwmc"
        sTemp = sTemp & ",u.dwmc"
        sTemp = sTemp & ",y.year"
        ' Oracle concatenates with || and names both tables with the PUBDATA schema. Other
        ' providers use + and fn_TBName, which returns the bare table name there; fn_TBName reads
        ' CurrentRowItem only in its Oracle branch, and this path does not reach it.
        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            sTemp = sTemp & ",'USER'||u.dwdm||y.year"
            sTemp = sTemp & " FROM PUBDATA.unit u"
            sTemp = sTemp & ",PUBDATA.year y"
        Else
            sTemp = sTemp & ",'USER'+u.dwdm+y.year"
            sTemp = sTemp & " FROM " & fn_TBName("unit", "u")
            sTemp = sTemp & "," & fn_TBName("year", "y")
        End If
        sTemp = sTemp & " where u.dwdm=y.dwdm"
        sTemp = sTemp & " ORDER BY u.dwdm,y.dwdm,y.year"
        CurrentMainConfig.MainConn.CommandText = sTemp
        cls = CurrentMainConfig.MainConn.GetDataTable
        dtReturn = New DataTable
        dtReturn.TableName = "AcctData"
        '公共的
        dtReturn.Columns.Add("ZtBh")
        dtReturn.Columns.Add("ZtName")
        dtReturn.Columns.Add("Database")
        dtReturn.Columns.Add("ServerName")
        dtReturn.Columns.Add("DBType")
        dtReturn.Columns("DBType").DataType = GetType(System.Data.DbType)
        dtReturn.Columns.Add("UID")
        dtReturn.Columns.Add("PWD")
        dtReturn.Columns.Add("DispName") '用于显示而保留，一般帐套名称一样，显示时会混淆
        ' An empty catalogue returns Nothing, because the method's result is assigned only after
        ' the loop.
        If Common.CheckEmpty(cls) Then
            Exit Function
        End If
        For ii As Integer = 0 To cls.Rows.Count - 1
            ' Rows with an empty dwdm are skipped. The rest map columns 0, 1, 4 and 2 to ZtBh,
            ' ZtName, Database and DispName, and copy server and credentials from the connection
            ' settings.
            If Common.FormatValue(cls.Rows(ii).Item(0), Enums.iDataFormat.String, ) <> "" Then
                drNew = dtReturn.NewRow
                drNew.Item("ZtBh") = Common.FormatValue(cls.Rows(ii).Item(0), Enums.iDataFormat.String, )
                drNew.Item("ZtName") = Common.FormatValue(cls.Rows(ii).Item(1), Enums.iDataFormat.String, )
                drNew.Item("ServerName") = CurrentMainConfig.ConnectParamter.Server
                drNew.Item("Database") = Common.FormatValue(cls.Rows(ii).Item(4), Enums.iDataFormat.String, )
                drNew.Item("DBType") = CurrentMainConfig.DataBaseType
                drNew.Item("UID") = CurrentMainConfig.ConnectParamter.User
                drNew.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
                drNew.Item("DispName") = Common.FormatValue(cls.Rows(ii).Item(2), Enums.iDataFormat.String, )
                dtReturn.Rows.Add(drNew)
            End If
        Next
        bReturn = dtReturn
        OnLoadAcct = bReturn
    End Function

    ''' <summary>
    ''' Qualifies a table name with the current row's mDBName schema when the configured provider
    ''' type is Oracle, then appends an optional alias after a space. Example: ('km', 'k') gives
    ''' 'USER012019.km k' on Oracle and 'km k' elsewhere. The Oracle test reads
    ''' CurrentMainConfig.DataBaseType, not the row's DBType.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle Then
            fn_TBName = CurrentRowItem.ExpPara("mDBName") & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' Returns an empty name; GetAccounts already fills each item's CompanyName from DispName.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns each year from the earliest to the latest found, as a continuous range. The first
    ''' query takes the distinct years of pzrq across voucher tables z_pz01 to z_pz12. Only when
    ''' that yields nothing does the method fall back to the year part of the yj01 to yj12 dates in
    ''' z_jzbz, and when both are empty the result is Nothing.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim dtTemp As DataTable
        Dim bReturn As List(Of Integer) = Nothing
        Dim vResultValue As List(Of Integer) = New List(Of Integer)
        Dim sSQL As String = ""
        Dim iMaxYear As Integer
        Dim iMinYear As Integer
        For ii As Integer = 1 To 12
            If ii > 1 Then
                sSQL = sSQL & vbCrLf & " union "
            End If
            ' The twelve branches are joined by union, so a year is listed once however many
            ' monthly tables contain it.
            sSQL = sSQL & vbCrLf & " select distinct year(pzrq) from " & fn_TBName("z_pz" & Format(ii, "00"))
        Next
        sSQL = sSQL & vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        dtTemp = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(dtTemp) Then

            sSQL = ""
            For ii As Integer = 1 To 12
                If ii = 1 Then
                    sSQL = "select distinct "
                Else
                    sSQL = sSQL & vbCrLf & " UNION "
                    sSQL = sSQL & vbCrLf & " select distinct "
                End If
                sSQL = sSQL & vbCrLf & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "convert(varchar(10),yj" & Format(ii, "00") & ",102)", 1, 4)
                sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(ii, "00") & " is not null"
            Next
            sSQL = sSQL & vbCrLf & " order by 1"
            CurrentRowItem.ItemConn.CommandText = sSQL
            dtTemp = CurrentRowItem.ItemConn.GetDataTable
            If Common.CheckEmpty(dtTemp) = False Then
                iMinYear = Common.FormatValue(dtTemp.Rows(0).Item(0), Enums.iDataFormat.Int, )
                iMaxYear = Common.FormatValue(dtTemp.Rows(dtTemp.Rows.Count - 1).Item(0), Enums.iDataFormat.Int, )
            Else
                Exit Function
            End If
        Else
            iMinYear = Common.FormatValue(dtTemp.Rows(0).Item(0), Enums.iDataFormat.Int, )
            iMaxYear = Common.FormatValue(dtTemp.Rows(dtTemp.Rows.Count - 1).Item(0), Enums.iDataFormat.Int, )
        End If
        ' The range includes years with no data in between: a minimum of 2017 and a maximum of
        ' 2019 give 2017, 2018 and 2019.
        If iMinYear <= iMaxYear Then
            For ii As Integer = iMinYear To iMaxYear
                vResultValue.Add(ii)
            Next
        End If
        bReturn = vResultValue
        Return bReturn
    End Function

    ''' <summary>
    ''' Lists the distinct months found in any yj01 to yj12 date of z_jzbz, as integers, taken from
    ''' characters 6 and 7 of the style-102 text. The rows sort as two-digit text, which matches
    ''' numeric order, so '01' and '03' give 1 and 3. No rows returns Nothing.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim bResult As List(Of Integer) = Nothing
        Dim vResultValue As List(Of Integer) = New List(Of Integer)
        Dim dtTemp As DataTable = New DataTable
        Dim sSQL As String = ""
        '启用年期间如果没有找到 则用第一个有结账日期的会计期间
        For ii As Integer = 1 To 12
            If ii = 1 Then
                sSQL = "select distinct "
            Else
                sSQL = sSQL & vbCrLf & " UNION "
                sSQL = sSQL & vbCrLf & " select distinct "
            End If
            sSQL = sSQL & vbCrLf & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "convert(varchar(10),yj" & Format(ii, "00") & ",102)", 6, 2)
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(ii, "00") & " is not null"
        Next
        sSQL = sSQL & vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        dtTemp = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(dtTemp) Then
            Exit Function
        End If
        For ii As Integer = 0 To dtTemp.Rows.Count - 1
            vResultValue.Add(Common.FormatValue(dtTemp.Rows(ii).Item(0), Enums.iDataFormat.Int, ))
        Next
        bResult = vResultValue
        Return bResult
    End Function

    ''' <summary>
    ''' Passes GetDefineData's SQL straight to TranData; nothing provider-specific is added here.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim bReturn As Boolean = False
        ' Period data uses the base class's GetPeriodSQL with the ePeriod type and 0.
        bReturn = CurrentTransfer.TranData(GetPeriodSQL(Enums.ePeriodType.ePeriod, 0))
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds one flat list of project items from four tables, each tagged with a type code: C from
    ''' dwtx, D from z_bmry, E from z_gr and P from z_items. Each item has level 1 and no parent,
    ''' and is marked as a detail item. Column names are attached only in the first branch, because
    ''' a UNION takes its column names from its first SELECT.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        sSQL = sSQL & vbCrLf & " SELECT 'C'" & MyBase.AppendColName("ProjTypeCode")
        ' The C item code joins dqh and dwdm. TransferVoucher builds ProjCode1 and TransferBalance
        ' builds the customer code the same way, so the codes match across transfers.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            sSQL = sSQL & vbCrLf & ",dqh || dwdm" & MyBase.AppendColName("ProjCode")
        Else
            sSQL = sSQL & vbCrLf & ",dqh + dwdm" & MyBase.AppendColName("ProjCode")
        End If
        sSQL = sSQL & vbCrLf & ",dwmc" & MyBase.AppendColName("ProjName")
        sSQL = sSQL & vbCrLf & ",''" & MyBase.AppendColName("ProjParentCode")
        sSQL = sSQL & vbCrLf & ",1" & MyBase.AppendColName("ProjLevel")
        sSQL = sSQL & vbCrLf & ",1" & MyBase.AppendColName("ProjIsDetail")
        sSQL = sSQL & vbCrLf & " from " & fn_TBName("dwtx")
        'z_bmry-部门人员核算
        sSQL = sSQL & vbCrLf & " union all"
        sSQL = sSQL & vbCrLf & " SELECT 'D'"
        sSQL = sSQL & vbCrLf & ",dm"
        sSQL = sSQL & vbCrLf & ",xm"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_bmry")
        'z_gr-个人核算
        sSQL = sSQL & vbCrLf & " union all"
        sSQL = sSQL & vbCrLf & " SELECT 'E'"
        sSQL = sSQL & vbCrLf & ",dm"
        sSQL = sSQL & vbCrLf & ",xm"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_gr")
        'Z_Items-项目核算
        sSQL = sSQL & vbCrLf & " union all"
        sSQL = sSQL & vbCrLf & " SELECT 'P'"
        sSQL = sSQL & vbCrLf & ",dm"
        sSQL = sSQL & vbCrLf & ",mc"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & ",1"
        sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_items")

        ' Sorted by type code, then item code.
        sSQL = sSQL & vbCrLf & " order  by 1,2"
        ' Access gets the whole statement uppercased, string literals included; the type codes are
        ' already uppercase, so they do not change.
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then sSQL = UCase(sSQL)
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Emits one row per project type whose source table has at least one row, because each branch
    ''' selects a DISTINCT constant from that table. The codes C, D, E and P are the ones
    ''' TransferProject uses. DbCate.Anywhere gets English type names, and the other providers get
    ''' another set of names.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Anywhere Then
            sSQL = sSQL & vbCrLf & " SELECT distinct 'C'" & MyBase.AppendColName("ProjTypeCode")
            sSQL = sSQL & vbCrLf & " ,'Customer'" & MyBase.AppendColName("ProjTypeName")
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("dwtx")
            'z_bmry-部门人员核算
            sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & vbCrLf & " SELECT distinct 'D','Department'"
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_bmry")
            'z_gr-个人核算
            sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & vbCrLf & " SELECT distinct 'E','Employee'"
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_gr")
            'Z_Items-项目核算
            sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & vbCrLf & " SELECT distinct 'P','Project'"
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_items")
        Else
            sSQL = sSQL & vbCrLf & " SELECT distinct 'C'" & MyBase.AppendColName("ProjTypeCode")
            sSQL = sSQL & vbCrLf & " ,'往来核算'" & MyBase.AppendColName("ProjTypeName")
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("dwtx")
            'z_bmry-部门人员核算
            sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & vbCrLf & " SELECT distinct 'D','部门核算'"
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_bmry")
            'z_gr-个人核算
            sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & vbCrLf & " SELECT distinct 'E','人员核算'"
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_gr")
            'Z_Items-项目核算
            sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & vbCrLf & " SELECT distinct 'P','项目核算'"
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_items")
        End If
        sSQL = sSQL & vbCrLf & " order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Produces one row per km account with its code, name, category (the first character of kmdm),
    ''' balance direction from NG_DC, the number of project dimensions, and up to four type codes in
    ''' fixed slots: 1 C, 2 E, 3 D, 4 P. The left join to z_projkm with GROUP BY lets the Oracle
    ''' branch use max(p.dm) to see whether any project link exists.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT k.kmdm" & MyBase.AppendColName("AcctCode")
        sSQL = sSQL & vbCrLf & ",k.kmmc" & MyBase.AppendColName("AcctName")
        sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), "k.kmdm", 1, 1) & MyBase.AppendColName("AcctCate")
        sSQL = sSQL & vbCrLf & "," & NG_DC("k") & MyBase.AppendColName("AcctDC")
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            '核算项目最多有4个 最少为 0
            sSQL = sSQL & vbCrLf & ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
            ' The Oracle count adds 1 when kmxz is 3, 5 or 6, another 1 when bm is neither NULL
            ' nor 0, and another 1 when a z_projkm row exists. Example: kmxz '3', bm 1 and one
            ' z_projkm row give 3, with slots 'C', '', 'D', 'P'.
            sSQL = sSQL & vbCrLf & "+decode(k.bm,null,0,0,0,1)"
            sSQL = sSQL & vbCrLf & "+decode(max(p.dm),null,0,1)" & MyBase.AppendColName("AcctProjCount")
            sSQL = sSQL & vbCrLf & ",decode(k.kmxz,'3','C','5','C','')" & MyBase.AppendColName("AcctProjTypeCode1")
            sSQL = sSQL & vbCrLf & ",decode(k.kmxz,'6','E','')" & MyBase.AppendColName("AcctProjTypeCode2")
            sSQL = sSQL & vbCrLf & ",decode(k.bm,null,'',0,'','D')" & MyBase.AppendColName("AcctProjTypeCode3")
            sSQL = sSQL & vbCrLf & ",decode(max(p.dm),null,'','P')" & MyBase.AppendColName("AcctProjTypeCode4")

        Else
            ' Here the first term counts kmxz 3 or 5, or any z_proj row for the account. The
            ' second counts kmxz 6, the third bm<>0, and the last any z_projkm row.
            sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "1", "0")
            sSQL = sSQL & vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='6'", "1", "0")
            sSQL = sSQL & vbCrLf & "+" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.bm<>0", "1", "0")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                ' Access uses iif over a count, and the other providers test max(p.dm) for NULL;
                ' both give 0 or 1.
                sSQL = sSQL & vbCrLf & "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm", "p")
                sSQL = sSQL & vbCrLf & " where p.kmdm=k.kmdm)" & MyBase.AppendColName("AcctProjCount")
            Else
                sSQL = sSQL & vbCrLf & " +(case when (select max(p.dm) from " & fn_TBName("z_projkm", "p")
                sSQL = sSQL & " where p.kmdm=k.kmdm) is null then 0 else 1 end)" & _
                    MyBase.AppendColName("AcctProjCount")
            End If
            sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "'C'") & MyBase.AppendColName("AcctProjTypeCode1")
            sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.kmxz='6'", "'E'") & MyBase.AppendColName("AcctProjTypeCode2")
            sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.bm<>0", "'D'") & MyBase.AppendColName("AcctProjTypeCode3")
            ' Slot 4 is 'P' when the account has z_projkm rows and NULL when the subquery returns
            ' no row.
            sSQL = sSQL & vbCrLf & ",(select distinct 'P' from " & fn_TBName("z_projkm", "p") & " where k.kmdm=p.kmdm)" & MyBase.AppendColName("AcctProjTypeCode4")
        End If
        sSQL = sSQL & vbCrLf & " From " & fn_TBName("km", "k")
        sSQL = sSQL & vbCrLf & " left join "
        sSQL = sSQL & vbCrLf & fn_TBName("z_projkm", "p")
        sSQL = sSQL & vbCrLf & " on k.kmdm=p.kmdm "
        ' GROUP BY lists each km column the SELECT uses outside an aggregate, including yefx,
        ' which NG_DC reads.
        sSQL = sSQL & vbCrLf & " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"
        sSQL = sSQL & vbCrLf & " Order by k.kmdm"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then sSQL = UCase(sSQL)

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Returns a SQL expression giving 1 or -1 as the account's balance sign. yefx '1' gives 1 and
    ''' yefx '2' gives -1. Otherwise the first character of kmdm decides: '1' or '4' gives 1,
    ''' anything else -1. Example: yefx NULL and kmdm '2202' give -1. A non-empty alias gets a
    ''' trailing dot, so 'k' yields k.yefx and k.kmdm.
    ''' </summary>
    Private Function NG_DC(Optional ByVal sAlias As String = "") As String
        If sAlias <> "" Then
            sAlias = sAlias & "."
        End If

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
        Else
            Return SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), sAlias & "yefx='1'", "1", sAlias & "yefx='2'", "-1", SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), sAlias & "kmdm", 1, 1) & "= '1'", "1", SQLOperator.GetSQLSubString(CurrentRowItem.ExpPara("DBType"), sAlias & "kmdm", 1, 1) & "= '4'", "1", "-1"))
        End If
    End Function

    ''' <summary>
    ''' Reads the voucher-type setting from the pzlx row marked selected = 1 through GetValue, and
    ''' returns 1 when any exception is thrown. TransferVoucher uses the result to choose between
    ''' NG_PZType and the pzlxzdy names.
    ''' </summary>
    Private Function NG_PZTypeID() As Integer
        Try
            Dim dtTemp As DataTable
            Dim rs As Object
            Dim sSQL As String
            dtTemp = New DataTable
            rs = CreateObject("ADODB.Recordset")
            rs.CursorLocation = 3
            sSQL = "Select type "
            sSQL = sSQL & " From " & fn_TBName("pzlx")
            sSQL = sSQL & " Where selected = 1"
            CurrentRowItem.ItemConn.CommandText = sSQL
            NG_PZTypeID = CurrentRowItem.ItemConn.GetValue
        Catch ex As Exception
            NG_PZTypeID = 1
        End Try
    End Function

    ''' <summary>
    ''' vCase holds alternating condition and value strings ending in one default value. NG_GZ fills
    ''' it and TransferWage turns it into the ItemValue expression, so NG_GZ must succeed first.
    ''' </summary>
    Dim vCase() As String
    Dim iMaxLen As Integer
    Dim iMaxLevel As Integer
    ''' <summary>
    ''' sLen is the concatenated digit string of code segment lengths that TransferFA_Cate derives
    ''' from gd_jzbz. TransferFA_Card reads it too, so it carries that structure only after
    ''' TransferFA_Cate has run on this instance.
    ''' </summary>
    Dim sLen As String = ""
    ''' <summary>
    ''' Collects the distinct seq values of named wage items (id below 81, mc neither NULL nor
    ''' empty) from gz_kx and rebuilds vCase from them. Returns True only when it runs to the end.
    ''' An empty result exits with False, and On Error sends any runtime error to L0 with the result
    ''' still False.
    ''' </summary>
    Private Function NG_GZ() As Boolean
        On Error GoTo L0
        NG_GZ = False
        Dim dtTemp As DataTable = Nothing
        Dim iCnt As Integer

        Dim sSQL = "select distinct seq "
        sSQL = sSQL & " from " & fn_TBName("gz_kx")
        sSQL = sSQL & " where id < 81"
        sSQL = sSQL & " and not mc is null"
        sSQL = sSQL & " and mc <> ''"
        sSQL = sSQL & " order by seq"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then sSQL = UCase(sSQL)
        CurrentRowItem.ItemConn.CommandText = sSQL
        dtTemp = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(dtTemp) Then
            Exit Function
        End If
        ' Worked example for seq 1 and 3. After the loop, vCase(0) = 'k.seq=1', vCase(1) =
        ' 'd.item01', vCase(2) = 'k.seq=3' and vCase(3) = 'd.item03'. The final step sets vCase(4)
        ' = '0' as the default, so UBound is 4.
        ReDim vCase(0)
        iCnt = 0
        For ii As Integer = 0 To dtTemp.Rows.Count - 1
            iCnt = iCnt + 1
            ReDim Preserve vCase(iCnt * 2)
            vCase(iCnt * 2 - 2) = "k.seq=" & Common.FormatValue(dtTemp.Rows(ii).Item(0), Enums.iDataFormat.Int, )
            ' The item column name is the seq value padded to two digits, so seq 3 reads column
            ' d.item03.
            vCase(iCnt * 2 - 1) = "d.item" & Format(dtTemp.Rows(ii).Item(0), "00")
        Next
        ReDim Preserve vCase(iCnt * 2)
        vCase(iCnt * 2) = "0"
        NG_GZ = True
L0:

    End Function
    ''' <summary>
    ''' Returns the SQL expression for the voucher group, chosen by the setting value and the
    ''' provider type. jiezhang gives a constant; the other three settings map p.pzlx values to
    ''' names with a fallback for any other value. DbCate.Anywhere and DbCate.Access produce
    ''' two-letter codes, while Oracle and the remaining providers produce text labels. A setting
    ''' outside these four enum cases returns an empty string.
    ''' </summary>
    Private Function NG_PZType(ByVal iPZTypeID As Long) As String
        NG_PZType = ""
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Anywhere Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'SK'"
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'FK'"
                    NG_PZType = NG_PZType & " else 'ZZ'"
                    NG_PZType = NG_PZType & " end "
                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'XS' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'XF' "
                    NG_PZType = NG_PZType & " when p.pzlx='3' then 'YS' "
                    NG_PZType = NG_PZType & " when p.pzlx='4' then 'YF' "
                    NG_PZType = NG_PZType & " else 'ZZ' "
                    NG_PZType = NG_PZType & " end"
                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then 'XJ' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then 'YH' "
                    NG_PZType = NG_PZType & " else 'ZZ' "
                    NG_PZType = NG_PZType & " end "
            End Select
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " 'JZ' "
                Case eNGPzType.shoufu
                    ' The Access forms use nested iif on pzlx without the p alias.
                    NG_PZType = NG_PZType & " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
                Case eNGPzType.xianshou
                    NG_PZType = NG_PZType & " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
                Case eNGPzType.xianyin
                    NG_PZType = NG_PZType & " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
            End Select
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " '记账' "
                Case eNGPzType.shoufu
                    ' Oracle uses decode, whose last argument is the value for any pzlx not
                    ' listed.
                    NG_PZType = " decode(p.pzlx,'1','收款','2','付款','转帐')"
                Case eNGPzType.xianshou
                    NG_PZType = " decode(p.pzlx,'1','现收','2','现付','3','银收','4','银付','转帐')"
                Case eNGPzType.xianyin
                    NG_PZType = " decode(p.pzlx,'1','现金','2','银行','转帐')"
            End Select
        Else
            Select Case iPZTypeID
                Case eNGPzType.jiezhang
                    NG_PZType = " '记账' "
                Case eNGPzType.shoufu
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '收款'"
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '付款'"
                    NG_PZType = NG_PZType & " else '转帐'"
                    NG_PZType = NG_PZType & " end "
                Case eNGPzType.xianshou
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '现收' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '现付' "
                    NG_PZType = NG_PZType & " when p.pzlx='3' then '银收' "
                    NG_PZType = NG_PZType & " when p.pzlx='4' then '银付' "
                    NG_PZType = NG_PZType & " else '转帐' "
                    NG_PZType = NG_PZType & " end"
                Case eNGPzType.xianyin
                    NG_PZType = " case "
                    NG_PZType = NG_PZType & " when p.pzlx='1' then '现金' "
                    NG_PZType = NG_PZType & " when p.pzlx='2' then '银行' "
                    NG_PZType = NG_PZType & " else '转帐' "
                    NG_PZType = NG_PZType & " end "
            End Select
        End If
    End Function

    ''' <summary>
    ''' Produces opening balances at CurrentRowItem.BegPeriod in one UNION ALL. It starts with one
    ''' row per km account joined to hz, then adds auxiliary rows for customer, personal, department
    ''' and other project balances. Positions 2 to 5 hold the customer, personal, department and
    ''' project codes, matching the slot order of TransferAccount.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""
        Dim sSQLJE As String = ""
        Dim sSQLSL As String = ""
        Dim iCnt As Integer

        ' Adds the movement of each month before the start period. Example: BegPeriod 3 gives +
        ' N2Z(h.jfe01) - N2Z(h.dfe01) + N2Z(h.jfe02) - N2Z(h.dfe02). BegPeriod 1 leaves both
        ' strings empty, so the year-opening figures stand alone.
        For iCnt = 1 To CurrentRowItem.BegPeriod - 1
            sSQLJE = sSQLJE & " + " & N2Z("h.jfe" & Format(iCnt, "00")) & " - " & N2Z("h.dfe" & Format(iCnt, "00"))
            sSQLSL = sSQLSL & " + " & N2Z("s.ssl" & Format(iCnt, "00")) & " - " & N2Z("s.fsl" & Format(iCnt, "00"))
        Next
        sSQL = "SELECT k.kmdm" & MyBase.AppendColName("AcctCode")
        ' The account-level branch has no project codes, so the four code columns are empty
        ' strings named AcctProjTypeCode1 to 4; the later branches fill the same positions with
        ' codes.
        For iCnt = 1 To 4
            sSQL = sSQL & vbCrLf & ",''"
            Select Case iCnt
                Case 1
                    sSQL = sSQL & vbCrLf & MyBase.AppendColName("AcctProjTypeCode1")
                Case 2
                    sSQL = sSQL & vbCrLf & MyBase.AppendColName("AcctProjTypeCode2")
                Case 3
                    sSQL = sSQL & vbCrLf & MyBase.AppendColName("AcctProjTypeCode3")
                Case 4
                    sSQL = sSQL & vbCrLf & MyBase.AppendColName("AcctProjTypeCode4")
            End Select
        Next

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            ' BegBal is ncye signed by jhd, plus jlje, minus dlje, plus the earlier months, all
            ' times NG_DC, so the amount is stated in the account's own direction. Example: ncye
            ' 100 with jhd '1', jlje 20, dlje 5 and no earlier months give 115, which becomes -115
            ' for an account whose NG_DC is -1.
            sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sSQLJE & ") *" & NG_DC("k") & MyBase.AppendColName("BegBal")
            ' BegQty uses the slhz columns with the sign from s.sf and is not multiplied by NG_DC.
            sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sSQLSL & ")" & MyBase.AppendColName("BegQty")
        Else
            sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "h.jhd='1'", "1", "-1") & " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sSQLJE & ") *" & NG_DC("k") & MyBase.AppendColName("BegBal")
            sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "s.sf=1", "1", "-1") & " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sSQLSL & ")" & MyBase.AppendColName("BegQty")
        End If

        sSQL = sSQL & vbCrLf & " from "
        sSQL = sSQL & vbCrLf & " (" & fn_TBName("km", "k")
        ' The inner join drops accounts that have no hz row. The left join keeps accounts without
        ' slhz, and N2Z turns their NULL quantities into 0.
        sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
        sSQL = sSQL & vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

        '辅助 主要原因为往来在科目没有体现，放在客户上
        '客户往来
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Customer branch: accounts with kmxz 3 or 5, summed from z_dwwl for months before the
        ' start period and grouped by account, dqh plus dwdm, and bmry. The amount is j minus d
        ' times NG_DC. The quantity adds sl when j is NULL and subtracts it otherwise, and Access
        ' gets 0 for quantity.
        sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            sSQL = sSQL & vbCrLf & ",d.dqh||d.dwdm"
        Else
            sSQL = sSQL & vbCrLf & ",d.dqh+d.dwdm"
        End If
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",d.bmry"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
            sSQL = sSQL & vbCrLf & ",0"
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            sSQL = sSQL & vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            sSQL = sSQL & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.j is null", "1", " -1") & " * d.sl)"
        End If
        sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_dwwl", "d")
        sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
        sSQL = sSQL & vbCrLf & " where (k.kmxz='3' or k.kmxz='5')"
        sSQL = sSQL & vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
        sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"
        sSQL = sSQL & vbCrLf & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"
        '个人往来 
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Personal branch: kmxz 6 accounts from z_grwl, with the person's bmry looked up in z_gr
        ' through d.xm = e.dm. A z_grwl row without a matching z_gr row is left out.
        sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",d.xm"
        sSQL = sSQL & vbCrLf & ",e.bmry"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
            sSQL = sSQL & vbCrLf & ",0"
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            sSQL = sSQL & vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
        Else
            sSQL = sSQL & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.j is null", "1", " -1") & " * d.sl)"
        End If
        sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_grwl", "d")
        sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
        sSQL = sSQL & vbCrLf & "," & fn_TBName("z_gr", "e")
        sSQL = sSQL & vbCrLf & " where k.kmxz='6'"
        sSQL = sSQL & vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
        sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"
        sSQL = sSQL & vbCrLf & " and d.xm=e.dm"
        sSQL = sSQL & vbCrLf & " group by k.kmdm,d.xm,e.bmry"

        '部门核算
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Department branch: accounts with bm = 1 whose kmxz is not 3, 5 or 6. It reads bmhz with
        ' the same opening formula as the account row but over d columns, so the loop rebuilds
        ' sSQLJE and sSQLSL for alias d. The quantity sign here comes from k.sf.
        sSQL = sSQL & vbCrLf & " SELECT d.kmdm"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",d.dm"
        sSQL = sSQL & vbCrLf & ",''"
        sSQLJE = ""
        sSQLSL = ""
        For iCnt = 1 To CurrentRowItem.BegPeriod - 1
            sSQLJE = sSQLJE & " + " & N2Z("d.jfe" & Format(iCnt, "00")) & " - " & N2Z("d.dfe" & Format(iCnt, "00"))
            sSQLSL = sSQLSL & " + " & N2Z("d.ssl" & Format(iCnt, "00")) & " - " & N2Z("d.fsl" & Format(iCnt, "00"))
        Next

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncye") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & sSQLJE & ") *" & NG_DC("k")
            sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncjcsl") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sSQLSL & ")"
        Else
            sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncye") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.jhd='1'", "1", "-1") & " + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & sSQLJE & ") *" & NG_DC("k")
            sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncjcsl") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "k.sf=1", "1", "-1") & " + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sSQLSL & ")"
        End If

        sSQL = sSQL & vbCrLf & " from " & fn_TBName("bmhz", "d")
        sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
        sSQL = sSQL & vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSQL = sSQL & vbCrLf & " and k.bm=1"
        sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"

        '其它辅助
        sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
        ' Other-project branch: accounts outside kmxz 3, 5 and 6 that do not have bm = 1 (bm NULL
        ' included), summed from z_proj rows dated before the first day of the start period.
        sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",''"
        sSQL = sSQL & vbCrLf & ",d.dm"
        sSQL = sSQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            sSQL = sSQL & vbCrLf & ",sum(decode(d.j,null,1,-1) * d.sl)"
        Else
            sSQL = sSQL & vbCrLf & ",sum(" & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "d.j is null", "1", " -1") & " * d.sl)"
        End If
        sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_proj", "d")
        sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
        sSQL = sSQL & vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
        sSQL = sSQL & vbCrLf & " and (k.bm<>1 or k.bm is null)"
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
            ' The cut-off date is the first day of BegPeriod in CurrentRowItem.Year: year 2019 and
            ' period 4 give 2019-04-01, so rows up to 2019-03-31 count. Oracle and Access convert
            ' the text to a date, and other providers compare against the text from
            ' Common.GetBegDate.
            sSQL = sSQL & vbCrLf & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
        ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
            sSQL = sSQL & vbCrLf & " and d.pzrq < CDate('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "')"
        Else
            sSQL = sSQL & vbCrLf & " and d.pzrq < '" & Common.GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1) & "'"
        End If
        sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"
        sSQL = sSQL & vbCrLf & " group by k.kmdm,d.dm"

        ' The loop extends the sort to Order By 1,2,3,4,5: the account, then the four project code
        ' positions.
        sSQL = sSQL & vbCrLf & vbCrLf & " Order By 1"
        For iCnt = 1 To 4
            sSQL = sSQL & vbCrLf & "," & CStr(iCnt + 1)
        Next

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then sSQL = UCase(sSQL)
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Wraps a column in the provider's null-replacement expression through
    ''' SQLOperator.GetSQLIsNull. The default is the literal 0, but it can be another column, as
    ''' TransferVoucher does when it falls back from p.proj to x.proj.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return SQLOperator.GetSQLIsNull(CurrentRowItem.ExpPara("DBType"), sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each lists the km accounts joined to
    ''' hz with that period's opening amount and quantity, plus that month's jfe, dfe, ssl and fsl
    ''' as debit and credit movements. Unlike TransferBalance, it has no auxiliary project rows.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""
        Dim sSQLJE As String
        Dim sSQLSL As String
        Dim iCnt, iPeriod As Integer
        Dim sTempQCYE1 As String
        Dim sTempQCYE2 As String
        Dim sTempKCYE1 As String
        Dim sTempKCYE2 As String

        For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = "SELECT k.kmdm " & MyBase.AppendColName("Code")
            sSQL = sSQL & vbCrLf & "," & CStr(iPeriod) & MyBase.AppendColName("IntPeriod")
            ' Each accumulator is reset so that nothing from the previous period's query carries
            ' into this one.
            sTempQCYE1 = ""
            sTempQCYE2 = ""
            sSQLJE = ""
            sSQLSL = ""
            sTempKCYE1 = ""
            sTempKCYE2 = ""
            ' The opening figures for period iPeriod include all earlier months. Example:
            ' BegPeriod 2 and EndPeriod 3 send two queries. The first adds month 01 and reports
            ' jfe02 and dfe02; the second adds 01 and 02 and reports jfe03 and dfe03.
            For iCnt = 1 To iPeriod - 1
                sSQLJE = sSQLJE & " + " & N2Z("h.jfe" & Format(iCnt, "00")) & " - " & N2Z("h.dfe" & Format(iCnt, "00"))
                sSQLSL = sSQLSL & " + " & N2Z("s.ssl" & Format(iCnt, "00")) & " - " & N2Z("s.fsl" & Format(iCnt, "00"))
            Next

            ' The movement columns keep their N2Z wrapping, so a NULL month value reaches the
            ' target as 0.
            sTempQCYE1 = N2Z("h.jfe" & Format(iPeriod, "00"))
            sTempQCYE2 = N2Z("h.dfe" & Format(iPeriod, "00"))
            sTempKCYE1 = N2Z("s.ssl" & Format(iPeriod, "00"))
            sTempKCYE2 = N2Z("s.fsl" & Format(iPeriod, "00"))

            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sSQLJE & ") *" & NG_DC("k") & MyBase.AppendColName("BegBal")
                sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sSQLSL & ")" & MyBase.AppendColName("BegQty")
            Else
                sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "h.jhd='1'", "1", "-1") & " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sSQLJE & ") *" & NG_DC("k") & MyBase.AppendColName("BegBal")
                sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * " & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "s.sf=1", "1", "-1") & " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sSQLSL & ")" & MyBase.AppendColName("BegQty")
            End If

            '借方发生价
            sSQL = sSQL & vbCrLf & "," & sTempQCYE1 & MyBase.AppendColName("DebitBal")
            '贷方发生价
            sSQL = sSQL & vbCrLf & "," & sTempQCYE2 & MyBase.AppendColName("CreditBal")
            '借方收量
            sSQL = sSQL & vbCrLf & "," & sTempKCYE1 & MyBase.AppendColName("DebitQty")
            '贷方收量
            sSQL = sSQL & vbCrLf & "," & sTempKCYE2 & MyBase.AppendColName("CreditQty")

            sSQL = sSQL & vbCrLf & " from "
            sSQL = sSQL & vbCrLf & " (" & fn_TBName("km", "k")
            sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
            sSQL = sSQL & vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

            sSQL = sSQL & vbCrLf & vbCrLf & " Order By 1"

            ' A failed period stops the loop and makes the method report failure.
            If Not CurrentTransfer.TranData(sSQL) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds one UNION ALL of voucher lines across the monthly tables z_pz for BegPeriod to
    ''' EndPeriod, and each branch stamps its own period number. Outside Access, each line is
    ''' outer-joined to z_pzxm on pzh, pzlx, id2 and month. A matching z_pzxm row supplies the split
    ''' debit and credit amounts and its own id, and p.proj falls back to x.proj.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""

        Dim iSetting As Integer

        ' The voucher-type setting is read once, before the loop, and shapes the VchGroup column
        ' of each branch.
        iSetting = NG_PZTypeID

        sSQL = ""
        Dim iPeriod As Integer
        For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            If iPeriod > CurrentRowItem.BegPeriod Then
                sSQL = sSQL & vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
            End If

            sSQL = sSQL & vbCrLf & " Select NULL" & MyBase.AppendColName("Flag")
            sSQL = sSQL & vbCrLf & ",p.pzrq" & MyBase.AppendColName("MakeDate")
            sSQL = sSQL & vbCrLf & "," & CStr(iPeriod) & MyBase.AppendColName("IntPeriod")

            ' VchGroup: Access gets an empty string. Setting 5 takes the name from pzlxzdy by
            ' p.pzlx, through the outer-joined alias t on Oracle and a correlated subquery
            ' elsewhere. Any other setting uses the expression from NG_PZType.
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                sSQL = sSQL & vbCrLf & ",''"
            Else
                If iSetting <> 5 Then
                    sSQL = sSQL & vbCrLf & "," & NG_PZType(iSetting)
                Else
                    If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                        sSQL = sSQL & vbCrLf & ",t.mc"
                    Else
                        sSQL = sSQL & vbCrLf & ",(select mc from " & fn_TBName("pzlxzdy") & " where dm=p.pzlx)"
                    End If
                End If
            End If


            sSQL = sSQL & vbCrLf & MyBase.AppendColName("VchGroup")
            sSQL = sSQL & vbCrLf & " ,p.pzh" & MyBase.AppendColName("GroupNum")
            sSQL = sSQL & vbCrLf & " ,p.fj" & MyBase.AppendColName("AttachmentCount")
            sSQL = sSQL & vbCrLf & " ,p.kmdm" & MyBase.AppendColName("AcctCode")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                sSQL = sSQL & vbCrLf & " ,p.dqh || p.dwdm"
            Else
                sSQL = sSQL & vbCrLf & " ,p.dqh + p.dwdm"
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("ProjCode1")
            sSQL = sSQL & vbCrLf & " ,p.lxr" & MyBase.AppendColName("ProjCode2")
            sSQL = sSQL & vbCrLf & " ,p.bmry" & MyBase.AppendColName("ProjCode3")
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.Access Then
                ' ProjCode4 prefers p.proj and falls back to x.proj. The debit and credit columns
                ' below prefer x.j and x.d and fall back to p.j and p.d, so a split line shows its
                ' z_pzxm amount.
                sSQL = sSQL & vbCrLf & " ," & N2Z("p.proj", "x.proj")
            Else
                sSQL = sSQL & vbCrLf & " ,p.proj"
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("ProjCode4")
            sSQL = sSQL & vbCrLf & " ,p.zy" & MyBase.AppendColName("Summary")
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.Access Then
                '对方科目 多项目查询时增加分项的方向
                sSQL = sSQL & vbCrLf & " ," & N2Z("x.j", "p.j") & MyBase.AppendColName("DebitBal")
                sSQL = sSQL & vbCrLf & " ," & N2Z("x.d", "p.d") & MyBase.AppendColName("CreditBal")
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    ' The quantity goes to the debit side when p.j is not NULL and to the credit
                    ' side when p.d is not NULL, otherwise 0. The test is on the voucher line,
                    ' even when x supplies the amount.
                    sSQL = sSQL & vbCrLf & " ,decode(p.j,null,0,p.sl)" & MyBase.AppendColName("DebitQty")
                    sSQL = sSQL & vbCrLf & " ,decode(p.d,null,0,p.sl)" & MyBase.AppendColName("CreditQty")
                Else
                    sSQL = sSQL & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.j is null", "0", "p.sl") & MyBase.AppendColName("DebitQty")
                    sSQL = sSQL & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.d is null", "0", "p.sl") & MyBase.AppendColName("CreditQty")
                End If
            Else
                sSQL = sSQL & vbCrLf & " ,p.j" & MyBase.AppendColName("DebitBal")
                sSQL = sSQL & vbCrLf & " ,p.d" & MyBase.AppendColName("CreditBal")
                sSQL = sSQL & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.j is null", "0", "p.sl") & MyBase.AppendColName("DebitQty")
                sSQL = sSQL & vbCrLf & " ," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "p.d is null", "0", "p.sl") & MyBase.AppendColName("CreditQty")
            End If
            sSQL = sSQL & vbCrLf & " ,p.zdy" & MyBase.AppendColName("MakeUser")
            ' p.id and x.id are extra unnamed columns used by the sort; Access has no z_pzxm join
            ' and selects 0 in the second position.
            sSQL = sSQL & vbCrLf & " ,p.id"
            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.Access Then
                sSQL = sSQL & vbCrLf & " ,x.id"
            Else
                sSQL = sSQL & vbCrLf & " ,0"
            End If
            sSQL = sSQL & vbCrLf & " From " & fn_TBName("z_pz" & Format(iPeriod, "00"), "p")

            If CurrentRowItem.ExpPara("DBType") <> DataProvider.DbCate.Access Then
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    sSQL = sSQL & vbCrLf & "," & fn_TBName("z_pzxm", "x")
                    sSQL = sSQL & vbCrLf & "," & fn_TBName("pzlxzdy", "t")
                    ' Oracle uses (+) outer joins. Putting (+) on x.mon keeps the month filter
                    ' inside the outer join, so voucher lines without a z_pzxm match still appear.
                    ' pzlxzdy is outer-joined the same way for the setting-5 name.
                    sSQL = sSQL & vbCrLf & " where p.pzh=x.pzh(+)"
                    sSQL = sSQL & vbCrLf & " and p.pzlx=x.pzlx(+)"
                    sSQL = sSQL & vbCrLf & " and p.id2=x.id2(+)"
                    sSQL = sSQL & vbCrLf & " and x.mon(+)=" & CStr(iPeriod)
                    sSQL = sSQL & vbCrLf & " and p.pzlx=t.dm(+)"
                Else
                    ' The month condition sits in the ON clause rather than in WHERE, for the same
                    ' reason: unmatched voucher lines survive with NULL x columns.
                    sSQL = sSQL & vbCrLf & " left join " & fn_TBName("z_pzxm", "x")
                    sSQL = sSQL & vbCrLf & " on p.pzh=x.pzh"
                    sSQL = sSQL & vbCrLf & " and p.pzlx=x.pzlx"
                    sSQL = sSQL & vbCrLf & " and p.id2=x.id2"
                    sSQL = sSQL & vbCrLf & " and x.mon=" & CStr(iPeriod)
                End If
            End If
        Next
        ' By ordinal position, 2 is MakeDate, 4 VchGroup, 5 GroupNum, 18 p.id and 19 x.id. Lines
        ' are therefore sorted by date, group and number, then by the two ids in descending order.
        sSQL = sSQL & vbCrLf & " order by 2,4,5,18 desc,19 desc"

        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then sSQL = UCase(sSQL)

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Inventory categories come from kc_chlb as a flat list of level-1 detail items with no
    ''' parent. When fn_Check does not confirm the table, sSQL stays empty and TranData receives an
    ''' empty string; the other inventory and asset transfers follow the same pattern.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""
        If fn_Check(fn_TBName("kc_chlb"), "*") Then
            sSQL = "SELECT dm" & MyBase.AppendColName("ICCode")
            sSQL = sSQL & vbCrLf & ",mc" & MyBase.AppendColName("ICName")
            sSQL = sSQL & vbCrLf & ",''" & MyBase.AppendColName("ICParent")
            sSQL = sSQL & vbCrLf & ",1" & MyBase.AppendColName("ICLevel")
            sSQL = sSQL & vbCrLf & ",1" & MyBase.AppendColName("ICIsDetail")
            sSQL = sSQL & vbCrLf & " From " & fn_TBName("kc_chlb")
            sSQL = sSQL & vbCrLf & " Order by dm"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Types come from the same kc_chlb rows as categories, so a category code doubles as its type
    ''' code. TransferICItem relies on this by using chlb for both.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""
        If fn_Check(fn_TBName("kc_chlb"), "*") Then
            sSQL = "SELECT dm" & MyBase.AppendColName("ICTypeCode")
            sSQL = sSQL & vbCrLf & ",mc" & MyBase.AppendColName("ICTypeName")
            sSQL = sSQL & vbCrLf & " From " & fn_TBName("kc_chlb")
            sSQL = sSQL & vbCrLf & " Order by dm"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Items are the kc_dm rows with ckdm '00' and islb 0, the same filter TransferICBal applies.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""
        '没有库存用户以包括资产，资产无数量！
        If fn_Check(fn_TBName("kc_dm"), "*") Then
            sSQL = "SELECT dm" & MyBase.AppendColName("ICItemCode")
            sSQL = sSQL & vbCrLf & ",mc" & MyBase.AppendColName("ICItemName")
            sSQL = sSQL & vbCrLf & ",chlb" & MyBase.AppendColName("ICCateCode")
            sSQL = sSQL & vbCrLf & ",chlb" & MyBase.AppendColName("ICTypeCode")
            sSQL = sSQL & vbCrLf & ",gg" & MyBase.AppendColName("ICItemModel")
            sSQL = sSQL & vbCrLf & ",dw" & MyBase.AppendColName("ICItemUnit")
            sSQL = sSQL & vbCrLf & ",dj_j" & MyBase.AppendColName("PlanPrice")
            sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("SalePrice")
            sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("BuyPrice")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' PriceFlag maps ffid 1 to 1, 2 to 3, 4 to 2, 5 to 4 and 7 to 6; any other ffid
                ' value becomes 2.
                sSQL = sSQL & vbCrLf & ",decode(ffid,1,1,2,3,4,2,5,4,7,6,2)"
            Else
                sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid = 1", "1", "ffid = 2", "3", "ffid = 4", "2", "ffid = 5", "4", "ffid = 7", "6", "2")
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("PriceFlag")
            sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("kc_dm")
            sSQL = sSQL & vbCrLf & " where ckdm='00'"
            sSQL = sSQL & vbCrLf & " and islb=0 "
            sSQL = sSQL & vbCrLf & " Order by dm "
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                sSQL = UCase(sSQL)
            End If
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Stocks come from kc_ck, excluding code '00', the ckdm value that TransferICItem and
    ''' TransferICBal select from kc_dm.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""
        If fn_Check(fn_TBName("kc_ck"), "*") Then
            sSQL = "SELECT dm" & MyBase.AppendColName("ICStockCode")
            sSQL = sSQL & vbCrLf & ",mc" & MyBase.AppendColName("ICStockName")
            sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("kc_ck")
            sSQL = sSQL & vbCrLf & " Where dm<>'00' "
            sSQL = sSQL & vbCrLf & " Order by dm"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                sSQL = UCase(sSQL)
            End If
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Business types are the kc_ly rows prefixed '01' with flag 0 and the kc_yt rows prefixed '02'
    ''' with flag 1. TransferICList builds the same prefixed codes from lydm or ytdm, so the two
    ''' must stay in step.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""
        If fn_Check(fn_TBName("kc_yt"), "*") Then
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                sSQL = "Select '01' || dm"
            Else
                sSQL = "Select '01' + dm"
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("ICBussCode")
            sSQL = sSQL & vbCrLf & ",mc" & MyBase.AppendColName("ICBussName")
            sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICBussTypeFlag")
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("kc_ly")
            sSQL = sSQL & vbCrLf & " union all"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                sSQL = sSQL & vbCrLf & " Select '02' || dm"
            Else
                sSQL = sSQL & vbCrLf & " Select '02' + dm"
            End If
            sSQL = sSQL & vbCrLf & ",mc"
            sSQL = sSQL & vbCrLf & ",1"
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("kc_yt")
            sSQL = sSQL & vbCrLf & " order by 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                sSQL = UCase(sSQL)
            End If
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function
    ''' <summary>
    ''' For each period from BegPeriod to EndPeriod, one branch lists the kc_dm items with ckdm '00'
    ''' and islb 0. Each row gives opening quantity and amount, this period's receipts and issues,
    ''' closing figures, and difference columns that can be non-zero only for ffid 1. The cumulative
    ''' columns are always 0.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""
        'kc_dmyq-存货期初
        If fn_Check(fn_TBName("kc_dm"), "*") Then
            Dim iPeriod As Integer
            For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

                If iPeriod > CurrentRowItem.BegPeriod Then
                    sSQL = sSQL & vbCrLf & vbCrLf & " union all " & vbCrLf
                End If

                'QCJH-期初结存
                Dim sQCJH As String = N2Z("ncjcsl") & "+" & N2Z("sljsl") & "-" & N2Z("fljsl")
                'QCJE-期初金额
                Dim sQCJE As String = N2Z("ncye") & "+" & N2Z("jje") & "-" & N2Z("dje")
                '默认成本方法的期初 for oracle 默认成本方法9，或者平均法(不一定有)
                Dim sQCJE_ASDJ As String = N2Z("ncye_j") & "+" & N2Z("jje_j") & "-" & N2Z("dje_j")
                Dim iCnt As Integer

                ' Opening figures add each earlier month, and these columns are numbered without
                ' zero padding. Example: period 3 gives
                ' (N2Z(ncjcsl)+N2Z(sljsl)-N2Z(fljsl)+N2Z(ssl1)-N2Z(fsl1)+N2Z(ssl2)-N2Z(fsl2)), and
                ' the closing quantity then adds +N2Z(ssl3)-N2Z(fsl3).
                For iCnt = 1 To iPeriod - 1
                    sQCJH = sQCJH & "+" & N2Z("ssl" & iCnt) & "-" & N2Z("fsl" & iCnt)
                    sQCJE = sQCJE & "+" & N2Z("jje" & iCnt) & "-" & N2Z("dje" & iCnt)
                    sQCJE_ASDJ = sQCJE_ASDJ & "+" & N2Z("jje_j" & iCnt) & "-" & N2Z("dje_j" & iCnt)

                Next

                sQCJH = "(" & sQCJH & ")"
                sQCJE = "(" & sQCJE & ")"
                sQCJE_ASDJ = "(" & sQCJE_ASDJ & ")"

                'KCJH-库存结存
                Dim sKCJH As String = "0"
                Dim sKCSLJEASRDJ As String = "0"
                Dim sKCSLJEASDCDJ As String = "0"
                Dim sKCJE As String = "0"
                Dim sKCJEASRDJ As String = "0"
                Dim sKCJEASDCDJ As String = "0" '差额在此

                ' Only sKCJEASRDJ and sKCJEASDCDJ of these sums reach the SELECT, and they cover
                ' period iPeriod only, since the opening difference already covers earlier periods.
                For iCnt = iPeriod To iPeriod
                    sKCJH = sKCJH & "+" & N2Z("ssl" & iCnt)
                    sKCSLJEASDCDJ = sKCSLJEASDCDJ & "+" & N2Z("fsl" & iCnt)
                    sKCJE = sKCJE & "+" & N2Z("jje" & iCnt)
                    sKCSLJEASRDJ = sKCSLJEASRDJ & "+" & N2Z("dje" & iCnt)
                    sKCJEASRDJ = sKCJEASRDJ & "+" & N2Z("jje" & iCnt) & "-" & N2Z("jje_j" & iCnt)
                    sKCJEASDCDJ = sKCJEASDCDJ & "+" & N2Z("dje" & iCnt) & "-" & N2Z("dje_j" & iCnt)
                Next
                sKCJH = "(" & sKCJH & ")"
                sKCJE = "(" & sKCJE & ")"
                sKCJEASRDJ = "(" & sKCJEASRDJ & ")"
                sKCSLJEASDCDJ = "(" & sKCSLJEASDCDJ & ")"
                sKCSLJEASRDJ = "(" & sKCSLJEASRDJ & ")"
                sKCJEASDCDJ = "(" & sKCJEASDCDJ & ")"

                sSQL = sSQL & vbCrLf & "SELECT " & CStr(iPeriod) & MyBase.AppendColName("ICBalPeriod")
                sSQL = sSQL & vbCrLf & ",dm" & MyBase.AppendColName("ICItemCode")
                '期初数量
                sSQL = sSQL & vbCrLf & vbCrLf & "," & sQCJH & MyBase.AppendColName("ICBegQty")
                '期初金额
                sSQL = sSQL & vbCrLf & vbCrLf & "," & sQCJE & MyBase.AppendColName("ICBegBal")
                '累计收量
                sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumRecQty")
                '累计收金额
                sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumRecBal")
                '累计发量
                sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumSendQty")
                '累计发金额
                sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumSendBal")
                ' This period's receipt and issue columns are selected raw, without N2Z, while the
                ' closing columns wrap them.
                sSQL = sSQL & vbCrLf & vbCrLf & ",ssl" & iPeriod & MyBase.AppendColName("ICRecQty")
                sSQL = sSQL & vbCrLf & ",jje" & iPeriod & MyBase.AppendColName("ICRecBal")
                sSQL = sSQL & vbCrLf & ",fsl" & iPeriod & MyBase.AppendColName("ICSendQty")
                sSQL = sSQL & vbCrLf & ",dje" & iPeriod & MyBase.AppendColName("ICSendBal")

                '期末数量
                sSQL = sSQL & vbCrLf & vbCrLf & "," & sQCJH & "+" & N2Z("ssl" & iPeriod) & "-" & N2Z("fsl" & iPeriod) & MyBase.AppendColName("ICEndQty")
                '期末金额
                sSQL = sSQL & vbCrLf & vbCrLf & "," & sQCJE & "+" & N2Z("jje" & iPeriod) & "-" & N2Z("dje" & iPeriod) & MyBase.AppendColName("ICEndBal")
                '期初差异，金额-计划金额
                '【不需要考虑按计划价和成本价收入的】
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    ' For ffid 1 there are four differences. The opening difference is the opening
                    ' amount minus its _j counterpart. The receipt and issue differences are jje
                    ' minus jje_j and dje minus dje_j. The closing difference is the opening
                    ' difference plus the receipt difference minus the issue difference. Example:
                    ' opening 500 against 480, receipts 100 against 90 and issues 40 against 38
                    ' give 20, 10, 2 and 20 + 10 - 2 = 28.
                    sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & sQCJE & "-" & sQCJE_ASDJ & ",0)" & MyBase.AppendColName("ICBegDiff")
                    sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumRecDiff")
                    sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumSendDiff")
                    sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("jje" & iPeriod) & "-" & N2Z("jje_j" & iPeriod) & ",0)" & MyBase.AppendColName("ICRecDiff")
                    sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("dje" & iPeriod) & "-" & N2Z("dje_j" & iPeriod) & ",0)" & MyBase.AppendColName("ICSendDiff")
                    sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & sQCJE & "-" & sQCJE_ASDJ & "+" & sKCJEASRDJ & "-" & sKCJEASDCDJ & ",0)" & MyBase.AppendColName("ICEndDiff")
                Else
                    ' GetSQLCase tests ffid<>1 and returns 0 when that holds, and the difference
                    ' expression otherwise.
                    sSQL = sSQL & vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", sQCJE & "-" & sQCJE_ASDJ) & MyBase.AppendColName("ICBegDiff")
                    sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumRecDiff")
                    sSQL = sSQL & vbCrLf & ",0" & MyBase.AppendColName("ICSumSendDiff")
                    sSQL = sSQL & vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", N2Z("jje" & iPeriod) & "-" & N2Z("jje_j" & iPeriod)) & MyBase.AppendColName("ICRecDiff")
                    sSQL = sSQL & vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", N2Z("dje" & iPeriod) & "-" & N2Z("dje_j" & iPeriod)) & MyBase.AppendColName("ICSendDiff")
                    sSQL = sSQL & vbCrLf & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "ffid<>1", "0", sQCJE & "-" & sQCJE_ASDJ & "+" & sKCJEASRDJ & "-" & sKCJEASDCDJ) & MyBase.AppendColName("ICEndDiff")
                End If

                sSQL = sSQL & vbCrLf & vbCrLf & " FROM " & fn_TBName("kc_dm")
                sSQL = sSQL & vbCrLf & " WHERE ckdm='00' "
                '不启用的物料
                sSQL = sSQL & vbCrLf & " and islb=0"
            Next

            ' Sorted by period, then item code.
            sSQL = sSQL & vbCrLf & " ORDER BY 1,2"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                sSQL = UCase(sSQL)
            End If

        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' A union of inventory document lines over BegPeriod to EndPeriod. It joins the headers in
    ''' kc_dj to that period's detail table kc_mx and to dwtx for the customer name. If any of the
    ''' three tables fails fn_Check in any period, the method stops there and passes an empty string
    ''' to TranData instead of what was built.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""


        sSQL = ""
        Dim iPeriod As Integer
        For iPeriod = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            If iPeriod > CurrentRowItem.BegPeriod Then
                sSQL = sSQL & vbCrLf & vbCrLf & " union all " & vbCrLf
            End If
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' ICListID = period × 1000000 - id + 1, so period 2 and id 15 give 1999986. For
                ' ids from 1 to 999999, the values of different periods fall in separate ranges.
                sSQL = sSQL & vbCrLf & "SELECT " & CStr(iPeriod) & " * 1000000 - TO_NUMBER(b.id) + 1"
            ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                sSQL = sSQL & vbCrLf & "SELECT " & CStr(iPeriod) & " * 1000000 - CLng(b.id) + 1"
            Else
                sSQL = sSQL & vbCrLf & "SELECT " & CStr(iPeriod) & " * 1000000 - Convert(int,b.id) + 1"
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("ICListID")
            'kc_ly-收料
            'kc_yt-发料
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' pzlx '1' gives '01' plus lydm and any other value gives '02' plus ytdm, the same
                ' codes TransferICBussType emits.
                sSQL = sSQL & vbCrLf & ",decode(m.pzlx,'1','01'||m.lydm,'02'||m.ytdm)"
            Else
                sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "m.pzlx='1'", "'01'+m.lydm", "'02'+m.ytdm")
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("ICTypeCode")
            sSQL = sSQL & vbCrLf & ",m.ckpzh" & MyBase.AppendColName("ICListNo")
            sSQL = sSQL & vbCrLf & ",m.pzrq" & MyBase.AppendColName("ICListDate")
            sSQL = sSQL & vbCrLf & ",m.ckdm" & MyBase.AppendColName("ICStockCode")
            sSQL = sSQL & vbCrLf & ",'' " & MyBase.AppendColName("ICSendStockCode")
            sSQL = sSQL & vbCrLf & ",c.dwmc" & MyBase.AppendColName("ICCustomName")
            sSQL = sSQL & vbCrLf & ",b.dm" & MyBase.AppendColName("ICItemCode")
            sSQL = sSQL & vbCrLf & ",b.dj" & MyBase.AppendColName("ICPrice")
            sSQL = sSQL & vbCrLf & ",b.sl" & MyBase.AppendColName("ICQty")
            sSQL = sSQL & vbCrLf & ",b.je" & MyBase.AppendColName("ICAmount")
            sSQL = sSQL & vbCrLf & ",b.dj_j" & MyBase.AppendColName("ICPlanPrice")
            sSQL = sSQL & vbCrLf & ",b.je_j" & MyBase.AppendColName("ICPlanAmount")
            sSQL = sSQL & vbCrLf & ",m.note" & MyBase.AppendColName("ICSummary")
            sSQL = sSQL & vbCrLf & ",m.jzy" & MyBase.AppendColName("ICMaker")
            ' m.smon is the sixteenth column and the first sort key below.
            sSQL = sSQL & vbCrLf & ",m.smon"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(iPeriod, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
                    ' Access needs parentheses around the first join to chain a second one, and
                    ' tests the month in WHERE; this branch has no jzbz filter.
                    sSQL = sSQL & vbCrLf & " FROM (" & fn_TBName("kc_dj") & " m"
                    sSQL = sSQL & vbCrLf & "  inner join " & fn_TBName("kc_mx" & Format(iPeriod, "00"), "b") & " on m.pzlx = b.pzlx and m.pzh = b.pzh"
                    sSQL = sSQL & vbCrLf & ") left join " & fn_TBName("dwtx", "c") & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    sSQL = sSQL & vbCrLf & " where m.smon = '" & Format(iPeriod, "00") & "'"
                Else
                    Return CurrentTransfer.TranData("")
                End If

            Else
                If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(iPeriod, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
                    'dwtx-往来核算
                    'kc_dj-计划价
                    'kc_mx01-商品入库单表，00-未入库,
                    sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("kc_dj") & " m"
                    ' Other providers put the month test into both join conditions and keep only
                    ' headers with jzbz = 1.
                    sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("kc_mx" & Format(iPeriod, "00"), "b")
                    sSQL = sSQL & vbCrLf & " on m.pzlx = b.pzlx and m.pzh = b.pzh "
                    sSQL = sSQL & vbCrLf & " and m.smon = '" & Format(iPeriod, "00") & "'"
                    sSQL = sSQL & vbCrLf & " left join " & fn_TBName("dwtx", "c")
                    sSQL = sSQL & vbCrLf & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
                    sSQL = sSQL & vbCrLf & " and m.smon = '" & Format(iPeriod, "00") & "'"
                    sSQL = sSQL & vbCrLf & " where m.jzbz=1 "

                Else
                    Return CurrentTransfer.TranData("")
                End If

            End If
        Next

        ' Sorts by month, document number, type code and then ICListID.
        sSQL = sSQL & vbCrLf & " Order By 16,3,2,1 "
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
            sSQL = UCase(sSQL)
        End If
        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Passes an empty string to TranData; no query is built for this category.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Same as TransferIC_Buy: an empty string is passed to TranData.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Runs only when gz_data, gz_class and gz_kx all pass fn_Check and NG_GZ has filled vCase;
    ''' otherwise TranData gets an empty string. Each gz_data row is crossed with the gz_kx items of
    ''' its month, giving one row per person and item. ItemValue picks the d.item column whose
    ''' number equals the item's seq.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""
        'gz_data-工资
        If fn_Check(fn_TBName("gz_data", "d"), "*") And fn_Check(fn_TBName("gz_class", "c"), "*") And fn_Check(fn_TBName("gz_kx", "k"), "*") Then
            If NG_GZ() Then
                sSQL = "select d.mon" & MyBase.AppendColName("WageMonth")
                'gz_data的numb是字符
                sSQL = sSQL & vbCrLf & ",d.numb" & MyBase.AppendColName("UserCode")
                sSQL = sSQL & vbCrLf & ",d.name" & MyBase.AppendColName("UserName")
                'gz_data的classdm是字符
                'gz_class的classname是字符
                sSQL = sSQL & vbCrLf & ",c.classname" & MyBase.AppendColName("UserType")
                '全部作为有所得税处理
                sSQL = sSQL & vbCrLf & ",1" & MyBase.AppendColName("HasTax")
                sSQL = sSQL & vbCrLf & ",k.mc" & MyBase.AppendColName("ItemName")

                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    sSQL = sSQL & vbCrLf & ",decode(k.seq"
                    ' With vCase built from seq 1 and 3 (UBound 4), the loop runs for ii 0 and 1
                    ' and appends ',1,d.item01' and ',3,d.item03'. Val of the last two characters
                    ' gives the seq number, and the final ',0)' is the default.
                    For ii As Double = 0 To UBound(vCase) / 2 - 1
                        sSQL = sSQL & vbCrLf & "," & Val(Right(vCase(ii * 2 + 1), 2)) & "," & vCase(ii * 2 + 1)
                    Next
                    sSQL = sSQL & vbCrLf & ",0)" & MyBase.AppendColName("ItemValue") '项目值
                Else
                    ' Other providers pass the whole vCase array, the condition/value pairs plus
                    ' the trailing '0', to GetSQLCase.
                    sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), vCase) & MyBase.AppendColName("ItemValue")
                End If
                sSQL = sSQL & vbCrLf & " from " & fn_TBName("gz_data", "d")
                sSQL = sSQL & vbCrLf & " ," & fn_TBName("gz_class", "c")
                sSQL = sSQL & vbCrLf & " ," & fn_TBName("gz_kx", "k")

                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                    ' d.mon is converted to a number to match k.mon, while the range test below
                    ' compares it as two-digit text: BegPeriod 3 and EndPeriod 5 give between '03'
                    ' and '05'.
                    sSQL = sSQL & vbCrLf & " where TO_NUMBER(d.mon)=k.mon"
                ElseIf CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                    sSQL = sSQL & vbCrLf & " where CLng(d.mon)=k.mon"
                Else
                    sSQL = sSQL & vbCrLf & " where convert(int,d.mon)=k.mon"
                End If
                sSQL = sSQL & vbCrLf & " and d.classdm=c.classdm"
                sSQL = sSQL & vbCrLf & " and k.id < 81"
                sSQL = sSQL & vbCrLf & " and not k.mc is null"
                sSQL = sSQL & vbCrLf & " and d.mon between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
                sSQL = sSQL & vbCrLf & " order by 1,2,3,4,5,k.seq"
                If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                    sSQL = UCase(sSQL)
                End If
            End If
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' First derives the asset-code segment structure from the gd_jzbz row with id 1. It then lists
    ''' categories from the gd_kp rows with islb 1, with parent code and level computed from that
    ''' structure.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        Dim dtTemp As New DataTable
        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            sSQL = "select * "
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_jzbz", "z")
            sSQL = sSQL & vbCrLf & " where z.id = 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then sSQL = UCase(sSQL)
            CurrentRowItem.ItemConn.CommandText = sSQL
            dtTemp = CurrentRowItem.ItemConn.GetDataTable
            If IsNothing(dtTemp) OrElse dtTemp.Rows.Count = 0 Then
            Else
                '判定是否为1-2-2这种
                iMaxLen = 0
                iMaxLevel = 1
                sLen = ""
                For ii As Integer = 1 To 10
                    ' Reads len1, len2 and onward from the last returned row until the first 0,
                    ' concatenating the digits into sLen and summing them. Example: lengths 1, 2,
                    ' 2, 0 give sLen '122', iMaxLevel 3 and iMaxLen 5. If gd_jzbz returns no row,
                    ' the three fields keep their earlier values.
                    If Common.FormatValue(dtTemp.Rows(dtTemp.Rows.Count - 1).Item("len" & ii), Enums.iDataFormat.Int, ) = 0 Then
                        Exit For
                    End If
                    sLen = sLen & Common.FormatValue(dtTemp.Rows(dtTemp.Rows.Count - 1).Item("len" & ii), Enums.iDataFormat.Int, )
                    iMaxLevel = ii
                    iMaxLen = iMaxLen + Common.FormatValue(dtTemp.Rows(dtTemp.Rows.Count - 1).Item("len" & ii), Enums.iDataFormat.Int, )
                Next
            End If
        End If

        If fn_Check(fn_TBName("gd_jzbz"), "*") Then
            sSQL = "select d.dm" & MyBase.AppendColName("FACode")
            sSQL = sSQL & vbCrLf & ",d.mc" & MyBase.AppendColName("FAName")
            ' GetParentCode and GetCodeLevel split d.dm by the segment lengths in sLen.
            sSQL = sSQL & vbCrLf & "," & SQLOperator.GetParentCode(CurrentRowItem.ExpPara("DBType"), "d.dm", sLen) & MyBase.AppendColName("FAParent")
            sSQL = sSQL & vbCrLf & "," & SQLOperator.GetCodeLevel(CurrentRowItem.ExpPara("DBType"), "d.dm", sLen) & MyBase.AppendColName("FALevel")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                ' FAIsDetail is 1 when at most one category row's code starts with this code,
                ' which is the row itself, and 0 when a longer code extends it.
                sSQL = sSQL & vbCrLf & ",(select iif(count(*)>1,0,1) "
            Else
                sSQL = sSQL & vbCrLf & ",(select case when count(*)>1 then 0 else 1 end "
            End If
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_kp")
            sSQL = sSQL & vbCrLf & " where islb = 1"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                sSQL = sSQL & vbCrLf & " and dm like d.dm||'%')"
            Else
                sSQL = sSQL & vbCrLf & " and dm like d.dm+'%')"
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("FAIsDetail")
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_kp", "d")
            sSQL = sSQL & vbCrLf & " where d.islb = 1"
            sSQL = sSQL & vbCrLf & " order by 1"
        Else
            sSQL = ""
        End If
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
            sSQL = UCase(sSQL)
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""
        ' Lists asset cards, the gd_kp rows with islb 0, joined to gd_zjff on zj = id for the
        ' method name. FACate is the card code's parent code under sLen, so TransferFA_Cate must
        ' run first for cards and categories to line up.
        If fn_Check(fn_TBName("gd_jzbz"), "*") And fn_Check(fn_TBName("gd_zjff"), "*") Then
            sSQL = "select " & SQLOperator.GetParentCode(CurrentRowItem.ExpPara("DBType"), "c.dm", sLen) & MyBase.AppendColName("FACate")
            sSQL = sSQL & vbCrLf & ",c.dm" & MyBase.AppendColName("FACardNO")
            sSQL = sSQL & vbCrLf & ",c.bm" & MyBase.AppendColName("FACode")
            sSQL = sSQL & vbCrLf & ",c.mc" & MyBase.AppendColName("FAName")
            sSQL = sSQL & vbCrLf & ",c.gg" & MyBase.AppendColName("FAModel")
            sSQL = sSQL & vbCrLf & ",c.dw" & MyBase.AppendColName("FAUnit")
            sSQL = sSQL & vbCrLf & ",c.num" & MyBase.AppendColName("FAQty")
            sSQL = sSQL & vbCrLf & ",c.dt2" & MyBase.AppendColName("FADate")
            sSQL = sSQL & vbCrLf & ",z.mc" & MyBase.AppendColName("FADeprMethod")
            ' FAYear is yj_years times 12, so 5 years become 60.
            sSQL = sSQL & vbCrLf & ",c.yj_years*12" & MyBase.AppendColName("FAYear")
            sSQL = sSQL & vbCrLf & ",c.yz" & MyBase.AppendColName("FAOrgValue")
            sSQL = sSQL & vbCrLf & ",c.ljzj" & MyBase.AppendColName("FASumDepr")
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Oracle Then
                ' FARate is yjcz divided by yz, with 0 when yz is 0 so the division never runs on
                ' zero. Example: yjcz 500 and yz 10000 give 0.05.
                sSQL = sSQL & vbCrLf & ",decode(c.yz,0,0,c.yjcz/c.yz)"
            Else
                sSQL = sSQL & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentRowItem.ExpPara("DBType"), "c.yz=0", "0", "c.yjcz/c.yz")
            End If
            sSQL = sSQL & vbCrLf & MyBase.AppendColName("FARate")
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_kp", "c")
            sSQL = sSQL & vbCrLf & " ," & fn_TBName("gd_zjff", "z")
            sSQL = sSQL & vbCrLf & " where c.zj = z.id"
            sSQL = sSQL & vbCrLf & " and c.islb = 0"
            sSQL = sSQL & vbCrLf & " order by 1,2"
        Else
            sSQL = ""
        End If
        If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
            sSQL = UCase(sSQL)
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        ' gd_mx is named through fn_TBName, so on Oracle it is qualified with the account set's
        ' schema.
        If fn_Check(fn_TBName("gd_mx"), "*") Then
            ' Depreciation rows are the gd_mx entries with gdyy = 11 whose MON lies between
            ' BegPeriod and EndPeriod inclusive. They are sorted by period and card, and the
            ' voucher group columns are left empty.
            sSQL = "select MON" & MyBase.AppendColName("FAPeriod")
            sSQL = sSQL & vbCrLf & ",DT" & MyBase.AppendColName("FADate")      '将出现负期间
            sSQL = sSQL & vbCrLf & ",DM" & MyBase.AppendColName("FACardNo")
            sSQL = sSQL & vbCrLf & ",ZJ_YZ" & MyBase.AppendColName("FABegOrgValue")
            sSQL = sSQL & vbCrLf & ",ZJ_YZJL" & MyBase.AppendColName("FACurRate")
            sSQL = sSQL & vbCrLf & ",ZJ" & MyBase.AppendColName("FACurDepr")
            sSQL = sSQL & vbCrLf & ",''" & MyBase.AppendColName("FAGroup")
            sSQL = sSQL & vbCrLf & ",''" & MyBase.AppendColName("FAGroupNum")
            sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_mx")
            sSQL = sSQL & vbCrLf & " where gdyy=11"
            sSQL = sSQL & vbCrLf & " and MON between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            sSQL = sSQL & vbCrLf & " order by 1,3"
            If CurrentRowItem.ExpPara("DBType") = DataProvider.DbCate.Access Then
                sSQL = UCase(sSQL)
            End If
        Else
            sSQL = ""
        End If
        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Tests a table by running select sField from sTable on the current row's connection. It
    ''' returns True only when Execute's return value equals an empty string. Callers pass names
    ''' from fn_TBName, sometimes with an alias.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String = " select " & sField & " from " & sTable
        CurrentRowItem.ItemConn.CommandText = sSQL
        bReturn = (CurrentRowItem.ItemConn.Execute = "")
        fn_Check = bReturn
    End Function
End Class
