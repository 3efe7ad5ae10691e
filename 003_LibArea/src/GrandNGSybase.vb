' Reads ledger, inventory, wage and fixed-asset data out of account-set databases on SQL Server,
' Sybase, Oracle, AnyWhere files or FoxPro tables, and hands each result to
' CurrentTransfer.TranData as a SQL string. InstallResults finds an install and encodes
' 'server|type' as a search parameter. AutoGet decodes that parameter into CurrentMainConfig.
' GetAccounts then lists the account sets, giving each its own provider and ExpPara entries, and
' the Transfer overrides build dialect-specific SQL against CurrentRowItem. The DBType value in
' ExpPara picks the dialect, fn_TBName qualifies tables with the account schema on Oracle, and
' FoxPro statements are upper-cased whole. Instance fields carry state between calls: sAcctOwner
' for the period read, vCase from NG_GZ to TransferWage, and sLen from TransferFA_Cate to
' TransferFA_Card.
Imports System.Data.Sql
Imports System.IO
Imports System.Runtime.InteropServices

Imports Core
Imports Core.Common
Imports Core.SQLOperator
Imports Core.Log
Imports Core.Enums
Imports Extend
Imports Extend.FileOperator
Imports objProvider = Core.DataProvider

Public Class GrandNGSybase
	Inherits Std.LibFinCollect

	''' <summary>
	''' Built by NG_GZ as condition/value pairs followed by one default value, and read only by
	''' TransferWage; it holds whatever the last successful NG_GZ call left in it.
	''' </summary>
	Private vCase() As String
	Private iMaxLen As Integer	'代码最大长度
	Private iMaxLevel As Integer	'代码最大级
	''' <summary>
	''' Digit string of per-level code lengths filled by TransferFA_Cate. TransferFA_Card reuses it,
	''' so it stays empty unless TransferFA_Cate has run on this instance first.
	''' </summary>
	Private sLen As String = ""	'代码级别组合
	''' <summary>
	''' Written by GetAccounts just before each period read, so the Oracle table prefix in that read
	''' names the account set of that loop pass.
	''' </summary>
	Private sAcctOwner As String = ""	'当前读取的账套库

	''' <summary>
	''' Sets Sybase as the starting database type, then registers the ledger tables the check
	''' service is to verify. They are grouped under numeric checker codes whose meaning lives in
	''' Std.Checker, and one table may appear under several codes, as km and z_gr do.
	''' </summary>
	Protected Overrides Sub Initial()
		CurrentMainConfig.DataBaseType = objProvider.DbCate.Sybase

		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "km"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "z_projkm"))

		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "km"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "hz"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "slhz"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "z_dwwl"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "z_gr"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "bmhz"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "z_proj"))

		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "km"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "hz"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "slhz"))

		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "dwtx"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "z_bmry"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "z_gr"))
		CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "z_items"))
	End Sub

	''' <summary>
	''' Decodes the 'server|type' string that InstallResults produced, so it expects at least one
	''' '|'. An empty parameter returns False with nothing changed. Element 1 becomes the database
	''' type. Only for AnyWhere does element 0 go into ConnectParamter.DataBase, which
	''' OnLoadDataFile falls back to when its argument is empty.
	''' </summary>
	Protected Overrides Function AutoGet() As Boolean
		Dim bResult As Boolean = False

		If CurrentSearchResult.Parameter = "" Then
			Exit Function
		End If

		Dim sParas As Object, sPara() As Object
		sParas = Split(CurrentSearchResult.Parameter, "|")
		CurrentMainConfig.DataBaseType = sParas(1)	'数据源类型
		If CLng(sParas(1)) = objProvider.DbCate.AnyWhere Then
			CurrentMainConfig.ConnectParamter.DataBase = sParas(0)	'AnyWhere数据库
		End If

		bResult = True
		Return bResult
	End Function

	''' <summary>
	''' Finds an install path from an uninstall entry, reads its NG.INI and returns at most one
	''' search entry, whose parameter is 'server|type', the format AutoGet splits. When the INI is
	''' missing, or no vendor matches and no PUBDATA DSN exists, the list is empty rather than
	''' Nothing.
	''' </summary>
	Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
		Dim vResult As List(Of Std.SearchParameter) = Nothing
		Dim lstResult As List(Of Std.SearchParameter) = New List(Of Std.SearchParameter)
		Dim sParameter As String, sUid As String
		Dim vUnInstall As ArrayList = New ArrayList()
		Dim sPathName As String
		Dim sServerName As String = ""
		Dim sCompany As String

		sCompany = ""

		sPathName = GetUninstallPath("NGPower_ENV", "-f")

		' Drops a trailing backslash and then the last path segment, leaving the parent folder:
		' 'A\B\' becomes 'A\B' and then 'A'. A path with no backslash at all becomes empty.
		If Right(sPathName, 1) = "\" Then
			sPathName = Left(sPathName, Len(sPathName) - 1)
		End If

		If InStr(1, sPathName, "\") = 0 Then
			sPathName = ""
		Else
			sPathName = Left(sPathName, Len(sPathName) - InStr(1, StrReverse(sPathName), "\"))
		End If

		If IO.File.Exists(sPathName & "\HSDW\NG.INI") Then

			sParameter = ""

			sUid = UCase(ReadProFile(sPathName & "\HSDW\NG.INI", "Database", "VENDOR"))
			sServerName = ReadProFile(sPathName & "\HSDW\NG.INI", "Database", "Servername")

			' VENDOR is upper-cased first, so these substring tests ignore case, and the first
			' match wins in the order MSSQL, ORACLE, SYC. Only when none matches is the PUBDATA
			' DSN in the current user's ODBC registry key checked. In that case the parameter
			' names the DSN instead of the INI server.
			If InStr(1, sUid, "MSSQL") > 0 Then
				sParameter = sServerName & "|" & Core.DataProvider.DbCate.SqlServer
				sCompany = "SQL Server"
			ElseIf InStr(1, sUid, "ORACLE") > 0 Then
				sParameter = sServerName & "|" & Core.DataProvider.DbCate.Oracle
				sCompany = "Oracle"
			ElseIf InStr(1, sUid, "SYC") > 0 Then
				sParameter = sServerName & "|" & Core.DataProvider.DbCate.Sybase
				sCompany = "Sybase"
			Else
				If RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Software\ODBC\ODBC.INI\PUBDATA", "DatabaseName") <> "" Then
					sParameter = "PUBDATA|" & Core.DataProvider.DbCate.AnyWhere
					sCompany = "AnyWhere"
				End If
			End If

			' sCompany doubles as the found flag: it stays empty when nothing matched, and then no
			' entry is added.
			If sCompany <> "" Then
				sCompany = "新中大 NG/SE@(" & sCompany & ")"
				lstResult.Add(New Std.SearchParameter(sCompany, sParameter))
			End If
		End If

		vResult = lstResult
		Return vResult
	End Function

	''' <summary>
	''' Picks the account source by type. AnyWhere and FoxPro read a file path from the search
	''' parameter. Other types query the server, either all unit/year pairs or a scan of databases,
	''' depending on AccountLoadCate. Every source yields the same AcctData columns. An empty or
	''' Nothing table returns Nothing, not an empty list.
	''' </summary>
	Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
		Dim vResult As List(Of Std.FinRowItem) = Nothing
		Dim lstResult As List(Of Std.FinRowItem) = New List(Of Std.FinRowItem)
		Dim oAcctData As DataTable = Nothing
		Dim oRowItem As Std.FinRowItem
		Dim oConn As objProvider

		If Me.CurrentMainConfig.DataBaseType = objProvider.DbCate.AnyWhere _
		Or Me.CurrentMainConfig.DataBaseType = objProvider.DbCate.FoxPro Then
			oAcctData = OnLoadDataFile(Split(CurrentSearchResult.Parameter, "|")(0))
		ElseIf Me.AccountLoadCate = Std.StdEnum.LoadCate.All Then
			oAcctData = OnLoadAcct()
		Else
			oAcctData = OnLoadAcctMore()
		End If

		If CheckEmpty(oAcctData) Then
			Return vResult
		End If

		For i As Integer = 0 To oAcctData.Rows.Count - 1
			oRowItem = New Std.FinRowItem
			' Each account set gets its own provider built from its row and stored as ItemConn,
			' and later Transfer calls run their SQL on it. ExpPara DBType and mDBName drive the
			' dialect choice and the Oracle schema prefix in fn_TBName.
			oConn = ConnectService.Instance.CreateProvider(oAcctData.Rows(i)("DBType"), oAcctData.Rows(i)("Database"), oAcctData.Rows(i)("ServerName"), oAcctData.Rows(i)("UID"), oAcctData.Rows(i)("PWD"))

			With oRowItem
				.Code = oAcctData.Rows(i)("ZtBh")
				.Name = oAcctData.Rows(i)("ZtName")

				.CompanyName = oAcctData.Rows(i)("DispName")

				.ExpPara.Add("DBType", oAcctData.Rows(i)("DBType"))	'数据源类型
				.ExpPara.Add("mDBName", oAcctData.Rows(i)("Database"))	'数据库名称

				.ItemConn = oConn
			End With

			lstResult.Add(oRowItem)

			' sAcctOwner must be set before the period read below, which uses it as the Oracle
			' owner of z_jzbz. The ByRef arguments fill the row item's start, current and year-end
			' fields in place.
			sAcctOwner = FormatValue(oAcctData.Rows(i)("Database"))
			OnGetKingDeeOption(oConn, oRowItem.AcctInfo_UseYear, oRowItem.AcctInfo_UseMonth, oRowItem.AcctInfo_CurrentYear, oRowItem.AcctInfo_CurrentMonth, oRowItem.YearEnd)
		Next

		vResult = lstResult
		Return vResult
	End Function

	''' <summary>
	''' Derives start and current year and period from z_jzbz, whose columns yj01..yj12 are read as
	''' dates; only non-null values count. Two UNION queries over all twelve columns return first
	''' the distinct years, characters 1-4 of the style-102 'yyyy.mm.dd' text, and then the distinct
	''' months, characters 6-7. Every output starts at 0 and keeps that value when a query returns
	''' nothing.
	''' </summary>
	Private Sub OnGetKingDeeOption(ByVal db As Core.DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, ByRef FYearEnd As Integer)
		Dim sSQL As String
		Dim i As Integer
		Dim oTB As DataTable = New DataTable
		FStartYear = 0
		FStartPeriod = 0
		FCurrYear = 0
		FCurrPeriod = 0
		FYearEnd = 0

		sSQL = ""
		For i = 1 To 12
			If i = 1 Then
				sSQL = "select distinct "
			Else
				sSQL = sSQL & vbCrLf & " UNION "
				sSQL = sSQL & vbCrLf & " select distinct "
			End If

			' UNION, not UNION ALL, drops duplicates across the twelve selects, and 'order by 1'
			' sorts the text values. With four-digit years, text order equals numeric order, so
			' row 0 is the smallest year.
			sSQL = sSQL & vbCrLf & GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(i, "00") & ",102)", 1, 4)
			' On Oracle the table is qualified by the schema of the account set being loaded.
			sSQL = sSQL & vbCrLf & " from " & IIf(CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle, sAcctOwner & ".z_jzbz", "z_jzbz") & " where yj" & Format(i, "00") & " is not null"
		Next i

		sSQL = sSQL & vbCrLf & " order by 1"

		db.CommandText = sSQL
		oTB = db.GetDataTable
		If CheckEmpty(oTB) Then
			Exit Sub
		Else
			' Start year and current year both take row 0, the smallest year found; the other rows
			' of this query are not used.
			FStartYear = CInt(FormatValue(oTB.Rows(0).Item(0), iDataFormat.iInt))
			FCurrYear = CInt(FormatValue(oTB.Rows(0).Item(0), iDataFormat.iInt))
		End If

		sSQL = ""
		For i = 1 To 12
			If i = 1 Then
				sSQL = "select distinct "
			Else
				sSQL = sSQL & vbCrLf & " UNION "
				sSQL = sSQL & vbCrLf & " select distinct "
			End If

			' Same shape as the year query but taking characters 6-7, the month. Zero-padded text
			' keeps '03' before '10', so the first row is the smallest month and the last row the
			' largest.
			sSQL = sSQL & vbCrLf & GetSQLSubString(db.ProviderType, "convert(varchar(10),yj" & Format(i, "00") & ",102)", 6, 2)
			sSQL = sSQL & vbCrLf & " from " & IIf(CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle, sAcctOwner & ".z_jzbz", "z_jzbz") & " where yj" & Format(i, "00") & " is not null"
		Next i

		sSQL = sSQL & vbCrLf & " order by 1"

		oTB = New DataTable
		db.CommandText = sSQL
		oTB = db.GetDataTable
		If CheckEmpty(oTB) Then
			Exit Sub
		Else
			' FStartPeriod is the smallest month seen in any of the twelve columns, not
			' necessarily in column yj01.
			FStartPeriod = CInt(FormatValue(oTB.Rows(0).Item(0), iDataFormat.iInt))
			' When the largest closed month is 12, YearEnd is set and the current period restarts
			' at 1. Otherwise the current period is the largest closed month plus one: months 03,
			' 04, 05 give 6.
			If FormatValue(oTB.Rows(oTB.Rows.Count - 1).Item(0), iDataFormat.iInt) = 12 Then
				FYearEnd = 1
				FCurrPeriod = 1
			Else
				FCurrPeriod = FormatValue(oTB.Rows(oTB.Rows.Count - 1).Item(0), iDataFormat.iInt) + 1
			End If
		End If
	End Sub

	''' <summary>
	''' Builds an AcctData table for a single database file, with the same columns that OnLoadAcct
	''' and OnLoadAcctMore produce and GetAccounts reads by name. An empty argument falls back to
	''' ConnectParamter.DataBase.
	''' </summary>
	Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
		Dim dt As DataTable = New DataTable, dtResult As DataTable = Nothing
		Dim dr As DataRow

		Dim tbReturn As DataTable = New DataTable
		tbReturn.TableName = "AcctData"
		tbReturn.Columns.Add("ZtBh")
		tbReturn.Columns.Add("ZtName")
		tbReturn.Columns.Add("Database")
		tbReturn.Columns.Add("ServerName")
		tbReturn.Columns.Add("DBType")
		tbReturn.Columns("DBType").DataType = GetType(DbType)
		tbReturn.Columns.Add("UID")
		tbReturn.Columns.Add("PWD")
		tbReturn.Columns.Add("DispName")

		If sFile = "" Then
			sFile = CurrentMainConfig.ConnectParamter.DataBase
		End If

		' AnyWhere always yields one row. When the argument is an existing file, the account name
		' is the file name without extension; otherwise the raw argument, such as a DSN name, is
		' used. DispName is the last four characters of that name, so 'ABCD01' gives 'CD01'.
		If CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.AnyWhere Then
			dr = tbReturn.NewRow
			dr("ZtBh") = "0001"
			If IO.File.Exists(sFile) Then
				dr("ZtName") = FileOperator.GetFileNameWOExt(sFile)
				dr("ServerName") = sFile	'数据库所在服务器
				dr("Database") = sFile	'数据库
				dr("DBType") = CurrentMainConfig.DataBaseType
				dr("UID") = CurrentMainConfig.ConnectParamter.User
				dr("PWD") = CurrentMainConfig.ConnectParamter.Password
				dr("DispName") = Microsoft.VisualBasic.Right(FileOperator.GetFileNameWOExt(sFile), 4)
				tbReturn.Rows.Add(dr)
			Else
				dr("ZtName") = sFile
				dr("ServerName") = sFile	'数据库所在服务器
				dr("Database") = sFile	'数据库
				dr("DBType") = CurrentMainConfig.DataBaseType
				dr("UID") = CurrentMainConfig.ConnectParamter.User
				dr("PWD") = CurrentMainConfig.ConnectParamter.Password
				dr("DispName") = Microsoft.VisualBasic.Right(FileOperator.GetFileNameWOExt(sFile), 4)
				tbReturn.Rows.Add(dr)
			End If
		ElseIf CurrentMainConfig.DataBaseType = objProvider.DbCate.FoxPro Then
			If Not File.Exists(sFile & "\KM.DBF") Then
				Return dtResult
			End If
			dr = tbReturn.NewRow
			dr("ZtBh") = "0001"
			dr("ZtName") = FileOperator.GetFileNameWOExt(sFile)
			dr("ServerName") = FileOperator.GetFileNameWOExt(sFile)	'数据库所在服务器
			dr("Database") = sFile	'数据库
			dr("DBType") = CurrentMainConfig.DataBaseType
			dr("UID") = CurrentMainConfig.ConnectParamter.User
			dr("PWD") = CurrentMainConfig.ConnectParamter.Password
			dr("DispName") = Microsoft.VisualBasic.Right(FileOperator.GetFileNameWOExt(sFile), 4)
			tbReturn.Rows.Add(dr)
		End If

		dtResult = tbReturn
		Return dtResult
	End Function

	''' <summary>
	''' Finds account databases by scanning the server instead of reading the unit list. A database
	''' counts only if its name starts with USER and it holds a user table Z_PZ01. SQL Server and
	''' Sybase need two queries for this; Oracle needs one query over the ALL_TABLES owners.
	''' </summary>
	Private Function OnLoadAcctMore() As DataTable
		Dim alDBNames As New ArrayList
		Dim tbReturn As New DataTable
		Dim sDB As String
		Dim sSQL As String = ""
		Dim dtTemp As DataTable
		Dim dt As New DataTable
		tbReturn.TableName = "AcctData"

		tbReturn.Columns.Add("ZtBh")
		tbReturn.Columns.Add("ZtName")
		tbReturn.Columns.Add("Database")
		tbReturn.Columns.Add("ServerName")
		tbReturn.Columns.Add("DBType")
		tbReturn.Columns("DBType").DataType = GetType(DbType)
		tbReturn.Columns.Add("UID")
		tbReturn.Columns.Add("PWD")
		tbReturn.Columns.Add("DispName")

		sDB = ""
		' Assigned now so that each early Exit Function below returns the table with no rows
		' rather than Nothing.
		OnLoadAcctMore = tbReturn
		If CurrentMainConfig.DataBaseType = objProvider.DbCate.SqlServer Or CurrentMainConfig.DataBaseType = objProvider.DbCate.Sybase Then
			CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
			sSQL = " Select name "
			sSQL = sSQL & " from sysdatabases "
			sSQL = sSQL & " Where upper(name)  like 'USER%'"
			sSQL = sSQL & " Order by name "
			CurrentMainConfig.MainConn.CommandText = sSQL
			dt = CurrentMainConfig.MainConn.GetDataTable

			sSQL = ""
			' Generates one select per candidate database, each naming that database's sysobjects
			' in brackets, and joins them with UNION ALL into a single statement. A database
			' without Z_PZ01 contributes no row. With no USER% databases the string stays empty
			' and the function exits.
			For i As Integer = 0 To dt.Rows.Count - 1
				If sSQL <> "" Then sSQL &= vbCrLf & " union all "
				sSQL = sSQL & " select '" & FormatValue(dt.Rows(i).Item(0)) & "' n1"
				sSQL = sSQL & " from [" & FormatValue(dt.Rows(i).Item(0)) & "].dbo.sysobjects "
				sSQL = sSQL & " where upper(name) ='Z_PZ01' and type ='U'"
			Next

			If sSQL <> "" Then sSQL = sSQL & " order by 1"

			If sSQL = "" Then
				Exit Function
			End If
		ElseIf CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
			CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Core.DataProvider.DbCate.Oracle, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
			sSQL = " select distinct OWNER "
			sSQL = sSQL & " from SYS.ALL_TABLES"
			sSQL = sSQL & " where upper(TABLE_NAME) ='Z_PZ01'"
			sSQL = sSQL & " and OWNER like 'USER%'"
			sSQL = sSQL & " order by OWNER "
		End If

		CurrentMainConfig.MainConn.CommandText = sSQL
		dtTemp = CurrentMainConfig.MainConn.GetDataTable

		If CheckEmpty(dtTemp) Then
			Exit Function
		End If

		For i As Integer = 0 To dtTemp.Rows.Count - 1
			Dim dr As DataRow = tbReturn.NewRow

			' ZtBh takes characters 5-6 of the database or owner name, the two characters after
			' the 'USER' prefix: 'USER01XXXX' gives '01'.
			dr.Item("ZtBh") = Mid(Common.FormatValue(dtTemp.Rows(i).Item(0)), 5, 2)
			dr.Item("ZtName") = dtTemp.Rows(i).Item(0)	'账套名称
			dr.Item("ServerName") = CurrentMainConfig.ConnectParamter.Server	'数据库所在服务器
			dr.Item("Database") = (dtTemp.Rows(i).Item(0))	'数据库
			dr.Item("DBType") = CurrentMainConfig.DataBaseType	'数据库类型（SqlServer/Oracle）
			dr.Item("UID") = CurrentMainConfig.ConnectParamter.User
			dr.Item("PWD") = CurrentMainConfig.ConnectParamter.Password
			dr.Item("DispName") = dtTemp.Rows(i).Item(0)

			tbReturn.Rows.Add(dr)
		Next

		OnLoadAcctMore = tbReturn
	End Function

	''' <summary>
	''' Lists every unit/year pair from PUBDATA's unit and year tables as one account set each; the
	''' database is named 'USER' + unit code + year. Returns Nothing when the server setting is
	''' empty (not checked on Oracle) or when the query returns no rows. This is because the
	''' function value was set to Nothing at the start and only the final line replaces it.
	''' </summary>
	Public Function OnLoadAcct() As DataTable
		Dim tbReturn As DataTable
		Dim sDB As String, sSQL As String
		Dim tmp As DataTable = Nothing
		Dim dtTemp As DataTable = Nothing

		OnLoadAcct = tmp

		'用数据库进行查询
		If CurrentMainConfig.DataBaseType = objProvider.DbCate.AnyWhere Then
			If CurrentMainConfig.ConnectParamter.Server = "" Then
				Return Nothing
			End If

			' For AnyWhere, a server value 'a,b' keeps only 'a' as the database name, while the
			' full value still goes in as the server argument.
			sDB = CurrentMainConfig.ConnectParamter.Server
			If InStr(1, sDB, ",") Then
				sDB = Left(sDB, InStr(1, sDB, ",") - 1)
			End If

			CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sDB, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
		ElseIf CurrentMainConfig.DataBaseType = objProvider.DbCate.FoxPro Then
			If CurrentMainConfig.ConnectParamter.Server = "" Then
				Return Nothing
			End If

			sDB = CurrentMainConfig.ConnectParamter.Server
			CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, sDB, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
		Else
			If CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
				CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
			Else
				If CurrentMainConfig.ConnectParamter.Server = "" Then
					Return Nothing
				End If
				sDB = "PUBDATA"
				CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "PUBDATA", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
			End If
		End If

		' Column order matters, because the loop below reads by index: 0 is the code, 1 the
		' 'code|name(year)' label, 2 the name and 4 the database name. Concatenation is || on
		' Oracle and + elsewhere. Oracle names PUBDATA explicitly because fn_TBName would prefix
		' the current row item's schema.
		sSQL = "SELECT u.dwdm"
		If CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
			sSQL = sSQL & ",u.dwdm || '|' || u.dwmc || '(' || y.year || ')'"
		Else
			sSQL = sSQL & ",u.dwdm + '|' + u.dwmc + '(' + y.year + ')'"
		End If
		sSQL = sSQL & ",u.dwmc"
		sSQL = sSQL & ",y.year"
		If CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
			sSQL = sSQL & ",'USER'||u.dwdm||y.year"
			sSQL = sSQL & " FROM PUBDATA.unit u"
			sSQL = sSQL & ",PUBDATA.year y"
		Else
			sSQL = sSQL & ",'USER'+u.dwdm+y.year"
			sSQL = sSQL & " FROM " & fn_TBName("unit", "u")
			sSQL = sSQL & "," & fn_TBName("year", "y")
		End If
		sSQL = sSQL & " where u.dwdm=y.dwdm"
		sSQL = sSQL & " ORDER BY u.dwdm,y.dwdm,y.year"

		CurrentMainConfig.MainConn.CommandText = sSQL
		dtTemp = CurrentMainConfig.MainConn.GetDataTable

		tmp = New DataTable
		tmp.TableName = "AcctData"
		tmp.Columns.Add("ZtBh")
		tmp.Columns.Add("ZtName")
		tmp.Columns.Add("Database")
		tmp.Columns.Add("ServerName")
		tmp.Columns.Add("DBType")
		tmp.Columns("DBType").DataType = GetType(DbType)
		tmp.Columns.Add("UID")
		tmp.Columns.Add("PWD")
		tmp.Columns.Add("DispName")

		If CheckEmpty(dtTemp) Then
			Exit Function
		End If

		For i As Integer = 0 To dtTemp.Rows.Count - 1
			' Rows with an empty unit code are skipped, so the result can have fewer rows than the
			' query.
			If FormatValue(dtTemp.Rows(i).Item(0)) <> "" Then
				Dim dr As DataRow = tmp.NewRow
				dr("ZtBh") = FormatValue(dtTemp.Rows(i).Item(0))
				dr("ZtName") = FormatValue(dtTemp.Rows(i).Item(1))	'账套名称
				dr("ServerName") = CurrentMainConfig.ConnectParamter.Server	'数据库所在服务器
				dr("Database") = FormatValue(dtTemp.Rows(i).Item(4))	'数据库
				dr("DBType") = CurrentMainConfig.DataBaseType	'数据库类型（SqlServer/Oracle）
				dr("UID") = CurrentMainConfig.ConnectParamter.User
				dr("PWD") = CurrentMainConfig.ConnectParamter.Password
				dr("DispName") = FormatValue(dtTemp.Rows(i).Item(2))

				tmp.Rows.Add(dr)
			End If
		Next

		OnLoadAcct = tmp
	End Function

	''' <summary>
	''' Qualifies a table for the current account set. On Oracle it prefixes ExpPara("mDBName"), set
	''' in GetAccounts, and so needs CurrentRowItem; elsewhere the bare name relies on the
	''' connection's database. An alias is appended after a space: ('km','k') gives 'S.km k' on
	''' Oracle with schema S, and 'km k' elsewhere.
	''' </summary>
	Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
		fn_TBName = ""

		If CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle Then
			fn_TBName = CurrentRowItem.ExpPara("mDBName") & "." & sTableName
		Else
			fn_TBName = sTableName
		End If

		If sAliasName <> "" Then
			fn_TBName = fn_TBName & " " & sAliasName
		End If
	End Function

	'获取账套的公司名称
	Protected Overrides Function GetCompanyName() As String
		' Returns an empty string for every account set; GetAccounts fills CompanyName from
		' DispName instead.
		Return ""
	End Function

	''' <summary>
	''' First tries the years of voucher dates across z_pz01..z_pz12, and falls back to the years in
	''' z_jzbz only if there are none. Returns every year from the smallest to the largest, filling
	''' gaps: a smallest Y and largest Y+2 give Y, Y+1, Y+2. Nothing is returned when both sources
	''' are empty.
	''' </summary>
	Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
		Dim vResult As List(Of Integer) = Nothing
		Dim lstResult As List(Of Integer) = New List(Of Integer)
		Dim i As Integer, iMinYear As Integer, iMaxYear As Integer
		Dim sSQL As String
		Dim dt As DataTable

		sSQL = ""
		For i = 1 To 12
			If i > 1 Then
				sSQL = sSQL & vbCrLf & " union "
			End If
			' UNION removes duplicate years across the twelve monthly tables, and 'order by 1'
			' puts the smallest year in row 0 and the largest in the last row.
			sSQL = sSQL & vbCrLf & " select distinct year(pzrq) from " & fn_TBName("z_pz" & Format(i, "00"))
		Next i
		sSQL = sSQL & vbCrLf & " order by 1"

		CurrentRowItem.ItemConn.CommandText = sSQL
		dt = CurrentRowItem.ItemConn.GetDataTable
		If CheckEmpty(dt) Then
			sSQL = ""
			For i = 1 To 12
				If i = 1 Then
					sSQL = "select distinct "
				Else
					sSQL = sSQL & vbCrLf & " UNION "
					sSQL = sSQL & vbCrLf & " select distinct "
				End If

				sSQL = sSQL & vbCrLf & GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), "convert(varchar(10),yj" & Format(i, "00") & ",102)", 1, 4)
				sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"
			Next i

			sSQL = sSQL & vbCrLf & " order by 1"

			CurrentRowItem.ItemConn.CommandText = sSQL
			dt = CurrentRowItem.ItemConn.GetDataTable
			If Not CheckEmpty(dt) Then
				iMinYear = FormatValue(dt.Rows(0).Item(0), iDataFormat.iInt)
				iMaxYear = FormatValue(dt.Rows(dt.Rows.Count - 1).Item(0), iDataFormat.iInt)
			Else
				Return Nothing
			End If
		Else
			iMinYear = FormatValue(dt.Rows(0).Item(0), iDataFormat.iInt)
			iMaxYear = FormatValue(dt.Rows(dt.Rows.Count - 1).Item(0), iDataFormat.iInt)
		End If

		If iMinYear <= iMaxYear Then
			For i = iMinYear To iMaxYear
				lstResult.Add(i)
			Next
		End If

		vResult = lstResult
		Return vResult
	End Function

	''' <summary>
	''' Returns the distinct months in z_jzbz as integers in ascending order, taken from characters
	''' 6-7 of each date's style-102 text. Months 01, 02, 05 give 1, 2, 5; gaps are not filled,
	''' unlike GetYears. Nothing is returned when no column has a value.
	''' </summary>
	Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
		Dim vResult As List(Of Integer) = Nothing
		Dim lstResult As List(Of Integer) = New List(Of Integer)
		Dim i As Integer
		Dim sSQL As String, dt As DataTable = New DataTable

		sSQL = ""
		For i = 1 To 12
			If i = 1 Then
				sSQL = "select distinct "
			Else
				sSQL = sSQL & vbCrLf & " UNION "
				sSQL = sSQL & vbCrLf & " select distinct "
			End If

			sSQL = sSQL & vbCrLf & GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), "convert(varchar(10),yj" & Format(i, "00") & ",102)", 6, 2)
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_jzbz") & " where yj" & Format(i, "00") & " is not null"
		Next i

		sSQL = sSQL & vbCrLf & " order by 1"

		CurrentRowItem.ItemConn.CommandText = sSQL
		dt = CurrentRowItem.ItemConn.GetDataTable
		If CheckEmpty(dt) Then
			Exit Function
		End If

		For i = 0 To dt.Rows.Count - 1
			lstResult.Add(FormatValue(dt.Rows(i).Item(0), iDataFormat.iInt))
		Next

		vResult = lstResult
		Return vResult
	End Function

	Protected Overrides Function TransferDefine() As Boolean
		Return CurrentTransfer.TranData(GetDefineData())
	End Function

	Protected Overrides Function TransferPeriod() As Boolean
		Dim bResult As Boolean = False
		bResult = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Other, 0))
		Return bResult
	End Function

	''' <summary>
	''' Produces one row per auxiliary item in four groups: C from dwtx, D from z_bmry, E from z_gr
	''' and P from z_items. All are level-1 detail items with no parent. Column names come from the
	''' first select only, so the later selects must keep the same six-column order. C codes join
	''' area and unit codes, so dqh '01' and dwdm '003' give '01003', the same join TransferVoucher
	''' and TransferBalance use.
	''' </summary>
	Protected Overrides Function TransferProject() As Boolean
		'往来单位
		Dim sSQL As String = ""

		sSQL = ""
		sSQL = sSQL & vbCrLf & " SELECT 'C'" & AppendColName("ProjTypeCode")
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & ",dqh || dwdm" & AppendColName("ProjCode")
		Else
			sSQL = sSQL & vbCrLf & ",dqh + dwdm" & AppendColName("ProjCode")
		End If
		sSQL = sSQL & vbCrLf & ",dwmc" & AppendColName("ProjName")
		sSQL = sSQL & vbCrLf & ",''" & AppendColName("ProjParentCode")
		sSQL = sSQL & vbCrLf & ",1" & AppendColName("ProjLevel")
		sSQL = sSQL & vbCrLf & ",1" & AppendColName("ProjIsDetail")
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("dwtx")

		sSQL = sSQL & vbCrLf & " union all"
		sSQL = sSQL & vbCrLf & " SELECT 'D'"
		sSQL = sSQL & vbCrLf & ",dm"
		sSQL = sSQL & vbCrLf & ",xm"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",1"
		sSQL = sSQL & vbCrLf & ",1"
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_bmry")

		sSQL = sSQL & vbCrLf & " union all"
		sSQL = sSQL & vbCrLf & " SELECT 'E'"
		sSQL = sSQL & vbCrLf & ",dm"
		sSQL = sSQL & vbCrLf & ",xm"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",1"
		sSQL = sSQL & vbCrLf & ",1"
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_gr")

		sSQL = sSQL & vbCrLf & " union all"
		sSQL = sSQL & vbCrLf & " SELECT 'P'"
		sSQL = sSQL & vbCrLf & ",dm"
		sSQL = sSQL & vbCrLf & ",mc"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",1"
		sSQL = sSQL & vbCrLf & ",1"
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_items")

		sSQL = sSQL & vbCrLf & " order  by 1,2"

		' Upper-casing the whole FoxPro statement also touches its literals; the type letters are
		' already upper case, so they come out unchanged.
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Returns at most the four types C, D, E and P, labelled in English for AnyWhere and in
	''' Chinese otherwise. The letters must match those that TransferProject and TransferAccount
	''' emit.
	''' </summary>
	Protected Overrides Function TransferProjectType() As Boolean
		Dim sSQL As String = ""

		sSQL = ""
		' A type row appears only when its source table has rows, because each select reads from
		' that table with DISTINCT.
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.AnyWhere Then
			sSQL = sSQL & vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
			sSQL = sSQL & vbCrLf & " ,'Customer'" & AppendColName("ProjTypeName")
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("dwtx")

			sSQL = sSQL & vbCrLf & " union all"
			sSQL = sSQL & vbCrLf & " SELECT distinct 'D','Department'"
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_bmry")

			sSQL = sSQL & vbCrLf & " union all"
			sSQL = sSQL & vbCrLf & " SELECT distinct 'E','Employee'"
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_gr")

			sSQL = sSQL & vbCrLf & " union all"
			sSQL = sSQL & vbCrLf & " SELECT distinct 'P','Project'"
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_items")
		Else
			sSQL = sSQL & vbCrLf & " SELECT distinct 'C'" & AppendColName("ProjTypeCode")
			sSQL = sSQL & vbCrLf & " ,'往来核算'" & AppendColName("ProjTypeName")
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("dwtx")

			sSQL = sSQL & vbCrLf & " union all"
			sSQL = sSQL & vbCrLf & " SELECT distinct 'D','部门核算'"
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_bmry")

			sSQL = sSQL & vbCrLf & " union all"
			sSQL = sSQL & vbCrLf & " SELECT distinct 'E','人员核算'"
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_gr")

			sSQL = sSQL & vbCrLf & " union all"
			sSQL = sSQL & vbCrLf & " SELECT distinct 'P','项目核算'"
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_items")
		End If

		sSQL = sSQL & vbCrLf & " order by 1"

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Lists each ledger account with its category (the first code character), its balance
	''' direction from NG_DC, and the auxiliary types it carries in slots 1-4: C, E, D and P.
	''' AcctProjCount is the sum of 0/1 flags for those slots. For example, a non-Oracle account
	''' with kmxz '3', bm 1 and no z_projkm row gives 1+0+1+0 = 2.
	''' </summary>
	Protected Overrides Function TransferAccount() As Boolean
		Dim sSQL As String = ""

		sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")
		sSQL = sSQL & vbCrLf & ",k.kmmc" & AppendColName("AcctName")
		sSQL = sSQL & vbCrLf & "," & GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), "k.kmdm", 1, 1) & AppendColName("AcctCate")
		sSQL = sSQL & vbCrLf & "," & NG_DC("k") & AppendColName("AcctDC")

		' On Oracle, kmxz '6' is counted inside the first decode rather than as a separate term,
		' and the C test does not look at z_proj. On the other types, the C flag is also set when
		' z_proj has a row for the account.
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & ",decode(k.kmxz,'3',1,'5',1,'6',1,0)"
			sSQL = sSQL & vbCrLf & "+decode(k.bm,null,0,0,0,1)"
			sSQL = sSQL & vbCrLf & "+decode(max(p.dm),null,0,1)" & AppendColName("AcctProjCount")
			sSQL = sSQL & vbCrLf & ",decode(k.kmxz,'3','C','5','C','')" & AppendColName("AcctProjTypeCode1")
			sSQL = sSQL & vbCrLf & ",decode(k.kmxz,'6','E','')" & AppendColName("AcctProjTypeCode2")
			sSQL = sSQL & vbCrLf & ",decode(k.bm,null,'',0,'','D')" & AppendColName("AcctProjTypeCode3")
			sSQL = sSQL & vbCrLf & ",decode(max(p.dm),null,'','P')" & AppendColName("AcctProjTypeCode4")
		Else
			sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "1", "0")
			sSQL = sSQL & vbCrLf & "+" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "k.kmxz='6'", "1", "0")
			sSQL = sSQL & vbCrLf & "+" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "k.bm<>0", "1", "0")

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = sSQL & vbCrLf & "+(select iif(Count(*)>0,1,0) from " & fn_TBName("z_projkm", "p")
				sSQL = sSQL & vbCrLf & " where p.kmdm=k.kmdm)" & AppendColName("AcctProjCount")
			Else
				sSQL = sSQL & vbCrLf & " +(case when (select max(p.dm) from " & fn_TBName("z_projkm", "p") & " where p.kmdm=k.kmdm) is null then 0 else 1 end)" & AppendColName("AcctProjCount")
			End If

			sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "k.kmxz='3' or k.kmxz='5' or (select max(dqh+dwdm) from z_proj where kmdm = k.kmdm) is not null", "'C'") & AppendColName("AcctProjTypeCode1")
			sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "k.kmxz='6'", "'E'") & AppendColName("AcctProjTypeCode2")
			sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "k.bm<>0", "'D'") & AppendColName("AcctProjTypeCode3")
			sSQL = sSQL & vbCrLf & ",(select distinct 'P' from " & fn_TBName("z_projkm", "p") & " where k.kmdm=p.kmdm)" & AppendColName("AcctProjTypeCode4")
		End If

		' The left join to z_projkm can repeat an account once per project row. Grouping by the
		' account columns folds those rows back into one, which is why the Oracle project test
		' uses max(p.dm).
		sSQL = sSQL & vbCrLf & " From " & fn_TBName("km", "k")
		sSQL = sSQL & vbCrLf & " left join "
		sSQL = sSQL & vbCrLf & fn_TBName("z_projkm", "p")
		sSQL = sSQL & vbCrLf & " on k.kmdm=p.kmdm "
		sSQL = sSQL & vbCrLf & " group by k.kmdm,k.kmmc,k.kmxz,k.bm,k.yefx"
		sSQL = sSQL & vbCrLf & " Order by k.kmdm"

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Returns a SQL expression giving +1 or -1 for an account's balance direction. yefx '1' gives
	''' +1 and '2' gives -1; otherwise the first code character decides, with '1' or '4' giving +1
	''' and anything else -1. So account '5101' with no yefx gets -1. Callers multiply amounts by
	''' it, so the alias must match the km alias in their FROM.
	''' </summary>
	Private Function NG_DC(Optional ByVal sAlias As String = "") As String
		If sAlias <> "" Then
			sAlias = sAlias & "."
		End If

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			Return "decode(" & sAlias & "yefx,'1',1,'2',-1,decode(substr(" & sAlias & "kmdm,1,1),'1',1,'4',1,-1))"
		Else
			Return GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), sAlias & "yefx='1'", "1", sAlias & "yefx='2'", "-1", GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), sAlias & "kmdm", 1, 1) & "= '1'", "1", GetSQLSubString(CInt(CurrentRowItem.ExpPara("DBType")), sAlias & "kmdm", 1, 1) & "= '4'", "1", "-1"))
		End If
	End Function

	''' <summary>
	''' Reads the voucher-type scheme marked selected in pzlx with a single-value query. Any
	''' exception, including a missing table, yields 1. TransferVoucher passes the result to
	''' NG_PZType, or reads pzlxzdy when the result is 5.
	''' </summary>
	Private Function NG_PZTypeID() As Integer
		Try
			Dim rsPZLX As Object, sSQL As String
			Dim dt As DataTable = New DataTable
			rsPZLX = CreateObject("ADODB.Recordset")
			rsPZLX.CursorLocation = 3

			sSQL = "Select type "
			sSQL = sSQL & " From " & fn_TBName("pzlx", "")
			sSQL = sSQL & " Where selected = 1"

			CurrentRowItem.ItemConn.CommandText = sSQL
			NG_PZTypeID = CurrentRowItem.ItemConn.GetValue
		Catch
			NG_PZTypeID = 1
		End Try
	End Function

	''' <summary>
	''' Fills vCase from the distinct wage-item sequence numbers in gz_kx (id under 81, name set) as
	''' pairs 'k.seq=N' / 'd.itemNN', followed by a final '0'. Seqs 1 and 3 give
	''' {'k.seq=1','d.item01','k.seq=3','d.item03','0'}, so UBound is 4. Returns False on an empty
	''' result, or on any runtime error, which jumps to errLine with bResult still False.
	''' </summary>
	Private Function NG_GZ() As Boolean
		On Error GoTo errLine

		Dim bResult As Boolean = False
		Dim sSQL As String
		Dim dtTemp As DataTable
		Dim i As Integer
		Dim iRecords As Integer = 0 '工资项数

		sSQL = "select distinct seq "
		sSQL = sSQL & " from " & fn_TBName("gz_kx")
		sSQL = sSQL & " where id < 81"
		sSQL = sSQL & " and not mc is null"
		sSQL = sSQL & " and mc <> ''"
		sSQL = sSQL & " order by seq"

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		CurrentRowItem.ItemConn.CommandText = sSQL
		dtTemp = CurrentRowItem.ItemConn.GetDataTable

		If CheckEmpty(dtTemp) Then
			Exit Function
		End If

		ReDim vCase(0)
		iRecords = 0

		For i = 0 To dtTemp.Rows.Count - 1
			iRecords = iRecords + 1
			' ReDim Preserve grows the array to 2n+1 slots on each pass, so the last slot is
			' always free for the default value written after the loop.
			ReDim Preserve vCase(iRecords * 2)
			vCase(2 * iRecords - 2) = "k.seq=" & FormatValue(dtTemp.Rows(i).Item(0), iDataFormat.iInt)		'工资项目代码
			vCase(2 * iRecords - 1) = "d.item" & Format(dtTemp.Rows(i).Item(0), "00")		'工资项目值
		Next i

		vCase(2 * iRecords) = "0"

		bResult = True
errLine:
		Return bResult
	End Function

	''' <summary>
	''' Builds the VchGroup expression under the chosen scheme: either one fixed label, or a mapping
	''' of p.pzlx codes '1'..'4' to labels with a catch-all label for anything else. AnyWhere and
	''' FoxPro emit ASCII codes; Oracle uses decode and other types use CASE, both with Chinese
	''' labels. An id outside the four enum cases returns an empty string.
	''' </summary>
	Private Function NG_PZType(ByVal iPZTypeID As Long) As String
		Dim sResult As String = ""

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.AnyWhere Then
			Select Case iPZTypeID
				Case eNGPzType.jiezhang
					sResult = " 'JZ' "
				Case eNGPzType.shoufu
					sResult = " case "
					sResult = sResult & " when p.pzlx='1' then 'SK'"
					sResult = sResult & " when p.pzlx='2' then 'FK'"
					sResult = sResult & " else 'ZZ'"
					sResult = sResult & " end "
				Case eNGPzType.xianshou
					sResult = " case "
					sResult = sResult & " when p.pzlx='1' then 'XS' "
					sResult = sResult & " when p.pzlx='2' then 'XF' "
					sResult = sResult & " when p.pzlx='3' then 'YS' "
					sResult = sResult & " when p.pzlx='4' then 'YF' "
					sResult = sResult & " else 'ZZ' "
					sResult = sResult & " end"
				Case eNGPzType.xianyin
					sResult = " case "
					sResult = sResult & " when p.pzlx='1' then 'XJ' "
					sResult = sResult & " when p.pzlx='2' then 'YH' "
					sResult = sResult & " else 'ZZ' "
					sResult = sResult & " end "
			End Select
		ElseIf CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			Select Case iPZTypeID
				Case eNGPzType.jiezhang
					sResult = " 'JZ' "
				Case eNGPzType.shoufu
					sResult = sResult & " iif(pzlx='1','SK',iif(pzlx='2','FK','ZZ')) "
				Case eNGPzType.xianshou
					sResult = sResult & " iif(pzlx='1','XS',iif(pzlx='2','XF',iif(pzlx='3','YS',iif(pzlx='4','YF','ZZ'))))"
				Case eNGPzType.xianyin
					sResult = sResult & " iif(pzlx='1','XJ',iif(pzlx='2','YH','ZZ'))  "
			End Select
		ElseIf CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			Select Case iPZTypeID
				Case eNGPzType.jiezhang
					sResult = " '记账' "
				Case eNGPzType.shoufu
					sResult = " decode(p.pzlx,'1','收款','2','付款','转帐')"
				Case eNGPzType.xianshou
					sResult = " decode(p.pzlx,'1','现收','2','现付','3','银收','4','银付','转帐')"
				Case eNGPzType.xianyin
					sResult = " decode(p.pzlx,'1','现金','2','银行','转帐')"
			End Select
		Else
			Select Case iPZTypeID
				Case eNGPzType.jiezhang
					sResult = " '记账' "
				Case eNGPzType.shoufu
					sResult = " case "
					sResult = sResult & " when p.pzlx='1' then '收款'"
					sResult = sResult & " when p.pzlx='2' then '付款'"
					sResult = sResult & " else '转帐'"
					sResult = sResult & " end "
				Case eNGPzType.xianshou
					sResult = " case "
					sResult = sResult & " when p.pzlx='1' then '现收' "
					sResult = sResult & " when p.pzlx='2' then '现付' "
					sResult = sResult & " when p.pzlx='3' then '银收' "
					sResult = sResult & " when p.pzlx='4' then '银付' "
					sResult = sResult & " else '转帐' "
					sResult = sResult & " end"
				Case eNGPzType.xianyin
					sResult = " case "
					sResult = sResult & " when p.pzlx='1' then '现金' "
					sResult = sResult & " when p.pzlx='2' then '银行' "
					sResult = sResult & " else '转帐' "
					sResult = sResult & " end "
			End Select
		End If

		Return sResult
	End Function

	''' <summary>
	''' Builds opening balances as one UNION ALL of five parts: account totals, customer balances
	''' from z_dwwl, employee balances from z_grwl, department balances from bmhz and project
	''' balances from z_proj. All parts share seven columns (account code, four auxiliary codes,
	''' amount and quantity), named only in the first select. Amounts are multiplied by NG_DC so
	''' that their sign follows the account's direction.
	''' </summary>
	Protected Overrides Function TransferBalance() As Boolean
		Dim sSQL As String = "", sPreD As String = "", sPreQty As String = ""

		' Accumulates movement for the months before BegPeriod. For BegPeriod 3 it adds
		' jfe01-dfe01 and jfe02-dfe02, plus ssl/fsl for quantities, each null-guarded through N2Z.
		' For BegPeriod 1 both strings stay empty, so only the year-open figures count.
		For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
			sPreD = sPreD & " + " & N2Z("h.jfe" & Format(i, "00")) & " - " & N2Z("h.dfe" & Format(i, "00"))
			sPreQty = sPreQty & " + " & N2Z("s.ssl" & Format(i, "00")) & " - " & N2Z("s.fsl" & Format(i, "00"))
		Next

		sSQL = "SELECT k.kmdm" & AppendColName("AcctCode")
		For i As Integer = 1 To 4
			sSQL = sSQL & vbCrLf & ",''"
			Select Case i
				Case 1
					sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode1")
				Case 2
					sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode2")
				Case 3
					sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode3")
				Case 4
					sSQL = sSQL & vbCrLf & AppendColName("AcctProjTypeCode4")
			End Select
		Next

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			' Opening amount = ncye signed by jhd ('1' keeps it, anything else negates) + jlje -
			' dlje + prior months, all multiplied by the direction. The inner join to hz keeps
			' only accounts that have summary rows; the left join keeps them even without quantity
			' rows in slhz.
			sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sPreD & ") *" & NG_DC("k") & AppendColName("BegBal")
			sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sPreQty & ")" & AppendColName("BegQty")
		Else
			sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "h.jhd='1'", "1", "-1") & " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sPreD & ") *" & NG_DC("k") & AppendColName("BegBal")
			sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "s.sf=1", "1", "-1") & " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sPreQty & ")" & AppendColName("BegQty")
		End If

		sSQL = sSQL & vbCrLf & " from "
		sSQL = sSQL & vbCrLf & " (" & fn_TBName("km", "k")
		sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
		sSQL = sSQL & vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

		' 往来、个人往来期初
		sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
		sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & ",d.dqh||d.dwdm"
		Else
			sSQL = sSQL & vbCrLf & ",d.dqh+d.dwdm"
		End If
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",d.bmry"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = sSQL & vbCrLf & ",0"
		ElseIf CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
		Else
			sSQL = sSQL & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "d.j is null", "1", " -1") & " * d.sl)"
		End If
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_dwwl", "d")
		sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
		' Customer balances take accounts with kmxz 3 or 5 and sum the entries in months before
		' BegPeriod. Quantity counts positive when d.j is null and negative otherwise; FoxPro
		' emits 0 quantity.
		sSQL = sSQL & vbCrLf & " where (k.kmxz='3' or k.kmxz='5')"
		sSQL = sSQL & vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
		sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"
		sSQL = sSQL & vbCrLf & " group by k.kmdm,d.dqh,d.dwdm,d.bmry"

		sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
		sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",d.xm"
		sSQL = sSQL & vbCrLf & ",e.bmry"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = sSQL & vbCrLf & ",0"
		ElseIf CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & ",sum(decode(d.j,null,1, -1) * d.sl)"
		Else
			sSQL = sSQL & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "d.j is null", "1", " -1") & " * d.sl)"
		End If
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_grwl", "d")
		sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
		sSQL = sSQL & vbCrLf & "," & fn_TBName("z_gr", "e")
		' Employee rows also fetch the employee's department from z_gr, so each balance carries
		' both the E code in column 3 and the D code in column 4.
		sSQL = sSQL & vbCrLf & " where k.kmxz='6'"
		sSQL = sSQL & vbCrLf & " and d.mon < " & CurrentRowItem.BegPeriod
		sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"
		sSQL = sSQL & vbCrLf & " and d.xm=e.dm"
		sSQL = sSQL & vbCrLf & " group by k.kmdm,d.xm,e.bmry"

		'辅助核算明细期初
		'A方案
		sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
		sSQL = sSQL & vbCrLf & " SELECT d.kmdm"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",d.dm"
		sSQL = sSQL & vbCrLf & ",''"

		sPreD = ""
		sPreQty = ""
		For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
			sPreD = sPreD & " + " & N2Z("d.jfe" & Format(i, "00")) & " - " & N2Z("d.dfe" & Format(i, "00"))
			sPreQty = sPreQty & " + " & N2Z("d.ssl" & Format(i, "00")) & " - " & N2Z("d.fsl" & Format(i, "00"))
		Next

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncye") & " * decode(d.jhd,'1',1,-1) + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & sPreD & ") *" & NG_DC("k")
			sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncjcsl") & " * decode(k.sf,1,1,-1)  + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sPreQty & ")"
		Else
			sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncye") & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "d.jhd='1'", "1", "-1") & " + " & N2Z("d.jlje") & " - " & N2Z("d.dlje") & sPreD & ") *" & NG_DC("k")
			sSQL = sSQL & vbCrLf & ",(" & N2Z("d.ncjcsl") & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "k.sf=1", "1", "-1") & " + " & N2Z("d.sljsl") & " - " & N2Z("d.fljsl") & sPreQty & ")"
		End If
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("bmhz", "d")
		sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
		' Department rows come only from accounts that are not kmxz 3, 5 or 6 and have bm=1. The
		' prior-month strings are rebuilt on alias d because bmhz carries its own monthly columns.
		sSQL = sSQL & vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
		sSQL = sSQL & vbCrLf & " and k.bm=1"
		sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"

		'辅助核算明细期初
		'B方案
		sSQL = sSQL & vbCrLf & vbCrLf & " union all" & vbCrLf
		sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",''"
		sSQL = sSQL & vbCrLf & ",d.dm"
		sSQL = sSQL & vbCrLf & ",sum((" & N2Z("d.j") & " - " & N2Z("d.d") & ") * " & NG_DC("k") & ")"
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & ",sum(decode(d.j,null,1,-1) * d.sl)"
		Else
			sSQL = sSQL & vbCrLf & ",sum(" & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "d.j is null", "1", " -1") & " * d.sl)"
		End If
		' Project rows cover the remaining accounts without bm=1 and sum z_proj entries dated
		' before the first day of BegPeriod in CurrentRowItem.Year. The date literal is built per
		' dialect, with GetBegDate used on the other types.
		sSQL = sSQL & vbCrLf & " from " & fn_TBName("z_proj", "d")
		sSQL = sSQL & vbCrLf & "," & fn_TBName("km", "k")
		sSQL = sSQL & vbCrLf & " where k.kmxz<>'6' and k.kmxz<>'3' and k.kmxz<>'5'"
		sSQL = sSQL & vbCrLf & " and (k.bm<>1 or k.bm is null)"
		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
			sSQL = sSQL & vbCrLf & " and d.pzrq < TO_DATE('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "','yyyy-mm-dd')"
		ElseIf CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = sSQL & vbCrLf & " and d.pzrq < CDate('" & Format(DateSerial(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1), "yyyy-MM-dd") & "')"
		Else
			sSQL = sSQL & vbCrLf & " and d.pzrq < '" & GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 1) & "'"
		End If
		sSQL = sSQL & vbCrLf & " and k.kmdm=d.kmdm"
		sSQL = sSQL & vbCrLf & " group by k.kmdm,d.dm"

		' Sorts by account and then by each auxiliary code column; the loop appends ',2' through
		' ',5', giving 'Order By 1,2,3,4,5'.
		sSQL = sSQL & vbCrLf & vbCrLf & " Order By 1"

		For i As Integer = 1 To 4		'辅助核算类别次序号
			sSQL = sSQL & vbCrLf & "," & i + 1		'辅助核算类别
		Next

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Wraps a column in the dialect's null substitute through GetSQLIsNull, defaulting to '0'. A
	''' column name can be passed as the default, as TransferVoucher does to prefer one table's
	''' value over another's.
	''' </summary>
	Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
		Return GetSQLIsNull(CInt(CurrentRowItem.ExpPara("DBType")), sField, sDevalutValue)
	End Function

	''' <summary>
	''' Sends one result set per period from BegPeriod to EndPeriod. False is returned as soon as
	''' a TranData call fails, otherwise True.
	''' </summary>
	Protected Overrides Function TransferBalanceFull() As Boolean
		Dim sSQL As String = ""
		Dim sPreD As String = "", sPreQty As String = ""

		' For each month, the opening balance is recomputed from all movement in months 1 to
		' iPeriod-1, so month 4 adds jfe01..jfe03 minus dfe01..dfe03. That month's own jfe/dfe and
		' ssl/fsl become the debit and credit columns. The strings are reset on each pass so that
		' earlier months do not leak into later ones.
		For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
			sSQL = "SELECT k.kmdm " & AppendColName("Code")
			sSQL = sSQL & vbCrLf & "," & iPeriod & AppendColName("IntPeriod")

			Dim sJfe As String = "", sDfe As String = "", sSSL As String = "", sFSL As String = ""
			sPreD = ""
			sPreQty = ""

			For i As Integer = 1 To iPeriod - 1
				sPreD = sPreD & " + " & N2Z("h.jfe" & Format(i, "00")) & " - " & N2Z("h.dfe" & Format(i, "00"))
				sPreQty = sPreQty & " + " & N2Z("s.ssl" & Format(i, "00")) & " - " & N2Z("s.fsl" & Format(i, "00"))
			Next
			sJfe = N2Z("h.jfe" & Format(iPeriod, "00"))
			sDfe = N2Z("h.dfe" & Format(iPeriod, "00"))
			sSSL = N2Z("s.ssl" & Format(iPeriod, "00"))
			sFSL = N2Z("s.fsl" & Format(iPeriod, "00"))

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * decode(h.jhd,'1',1,-1) + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sPreD & ") *" & NG_DC("k") & AppendColName("BegBal")
				sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * decode(s.sf,1,1,-1)  + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sPreQty & ")" & AppendColName("BegQty")
			Else
				sSQL = sSQL & vbCrLf & ",(" & N2Z("h.ncye") & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "h.jhd='1'", "1", "-1") & " + " & N2Z("h.jlje") & " - " & N2Z("h.dlje") & sPreD & ") *" & NG_DC("k") & AppendColName("BegBal")
				sSQL = sSQL & vbCrLf & ",(" & N2Z("s.ncjcsl") & " * " & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "s.sf=1", "1", "-1") & " + " & N2Z("s.sljsl") & " - " & N2Z("s.fljsl") & sPreQty & ")" & AppendColName("BegQty")
			End If

			sSQL = sSQL & vbCrLf & "," & sJfe & AppendColName("DebitBal")
			sSQL = sSQL & vbCrLf & "," & sDfe & AppendColName("CreditBal")
			sSQL = sSQL & vbCrLf & "," & sSSL & AppendColName("DebitQty")
			sSQL = sSQL & vbCrLf & "," & sFSL & AppendColName("CreditQty")

			sSQL = sSQL & vbCrLf & " from "
			sSQL = sSQL & vbCrLf & " (" & fn_TBName("km", "k")
			sSQL = sSQL & vbCrLf & " inner join " & fn_TBName("hz", "h") & " on k.kmdm=h.kmdm"
			sSQL = sSQL & vbCrLf & ") left join " & fn_TBName("slhz", "s") & " on k.kmdm=s.kmdm"

			sSQL = sSQL & vbCrLf & vbCrLf & " Order By 1"

			If Not CurrentTransfer.TranData(sSQL) Then Return False
		Next

		Return True
	End Function

	''' <summary>
	''' Collects voucher lines for each month from BegPeriod to EndPeriod into one UNION ALL,
	''' reading z_pzNN for month NN. Except on FoxPro, it outer-joins the z_pzxm auxiliary lines by
	''' pzh, pzlx, id2 and month. The month number is written as a constant IntPeriod column.
	''' </summary>
	Protected Overrides Function TransferVoucher() As Boolean
		Dim sSQL As String = ""

		Dim iPZTypeID As Integer = NG_PZTypeID()
		sSQL = ""

		For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
			If i > CurrentRowItem.BegPeriod Then
				sSQL = sSQL & vbCrLf & vbCrLf & " UNION ALL " & vbCrLf
			End If
			sSQL = sSQL & vbCrLf & " Select NULL" & AppendColName("Flag")

			sSQL = sSQL & vbCrLf & ",p.pzrq" & AppendColName("MakeDate")
			sSQL = sSQL & vbCrLf & "," & i & AppendColName("IntPeriod")
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = sSQL & vbCrLf & ",''"
			Else
				' Scheme 5 reads its label from pzlxzdy by code; every other scheme maps codes in
				' SQL through NG_PZType. FoxPro emits an empty group.
				If iPZTypeID <> 5 Then
					sSQL = sSQL & vbCrLf & "," & NG_PZType(iPZTypeID)
				Else
					If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
						sSQL = sSQL & vbCrLf & ",t.mc"
					Else
						sSQL = sSQL & vbCrLf & ",(select mc from " & fn_TBName("pzlxzdy") & " where dm=p.pzlx)"
					End If
				End If
			End If
			sSQL = sSQL & vbCrLf & AppendColName("VchGroup")
			sSQL = sSQL & vbCrLf & " ,p.pzh" & AppendColName("GroupNum")
			sSQL = sSQL & vbCrLf & " ,p.fj" & AppendColName("AttachmentCount")
			sSQL = sSQL & vbCrLf & " ,p.kmdm" & AppendColName("AcctCode")

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & " ,p.dqh || p.dwdm"
			Else
				sSQL = sSQL & vbCrLf & " ,p.dqh + p.dwdm"
			End If
			sSQL = sSQL & vbCrLf & AppendColName("ProjCode1")
			sSQL = sSQL & vbCrLf & " ,p.lxr" & AppendColName("ProjCode2")
			sSQL = sSQL & vbCrLf & " ,p.bmry" & AppendColName("ProjCode3")
			If CurrentRowItem.ExpPara("DBType") <> objProvider.DbCate.FoxPro Then
				sSQL = sSQL & vbCrLf & " ," & N2Z("p.proj", "x.proj")	'更新过来的凭证取凭证中项目，因为凭证里的项目和辅助账中的项目可能不一样。
			Else
				sSQL = sSQL & vbCrLf & " ,p.proj"						'当时凭证录入的时候，就录入项目，而不是录入辅助账；这样更新后凭证不显示辅助，这可能不是正确的。
			End If
			sSQL = sSQL & vbCrLf & AppendColName("ProjCode4")
			sSQL = sSQL & vbCrLf & " ,p.zy" & AppendColName("Summary")
			If CurrentRowItem.ExpPara("DBType") <> objProvider.DbCate.FoxPro Then
				' When an auxiliary line exists, its amounts replace the voucher line's, so a line
				' split over several auxiliary entries yields one row per entry. Without one, N2Z
				' falls back to p.j and p.d. Quantity p.sl goes to debit when p.j is set and to
				' credit when p.d is set.
				sSQL = sSQL & vbCrLf & " ," & N2Z("x.j", "p.j") & AppendColName("DebitBal")
				sSQL = sSQL & vbCrLf & " ," & N2Z("x.d", "p.d") & AppendColName("CreditBal")
				If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
					sSQL = sSQL & vbCrLf & " ,decode(p.j,null,0,p.sl)" & AppendColName("DebitQty")
					sSQL = sSQL & vbCrLf & " ,decode(p.d,null,0,p.sl)" & AppendColName("CreditQty")
				Else
					sSQL = sSQL & vbCrLf & " ," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.j is null", "0", "p.sl") & AppendColName("DebitQty")
					sSQL = sSQL & vbCrLf & " ," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.d is null", "0", "p.sl") & AppendColName("CreditQty")
				End If
			Else
				sSQL = sSQL & vbCrLf & " ,p.j" & AppendColName("DebitBal")
				sSQL = sSQL & vbCrLf & " ,p.d" & AppendColName("CreditBal")
				sSQL = sSQL & vbCrLf & " ," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.j is null", "0", "p.sl") & AppendColName("DebitQty")
				sSQL = sSQL & vbCrLf & " ," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "p.d is null", "0", "p.sl") & AppendColName("CreditQty")
			End If
			sSQL = sSQL & vbCrLf & " ,p.zdy" & AppendColName("MakeUser")
			' p.id and x.id are columns 18 and 19; the final ORDER BY sorts by date, group and
			' number and then by these two descending.
			sSQL = sSQL & vbCrLf & " ,p.id"

			If CurrentRowItem.ExpPara("DBType") <> objProvider.DbCate.FoxPro Then
				sSQL = sSQL & vbCrLf & " ,x.id"
			Else
				sSQL = sSQL & vbCrLf & " ,0"
			End If

			sSQL = sSQL & vbCrLf & " From " & fn_TBName("z_pz" & Format(i, "00"), "p")

			If CurrentRowItem.ExpPara("DBType") <> objProvider.DbCate.FoxPro Then
				If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
					' Oracle uses the (+) outer-join syntax in WHERE; x.mon(+) keeps the month
					' test on the joined side, so voucher lines without a match still appear.
					' pzlxzdy is joined here for t.mc whatever the scheme. The other types put the
					' month test in the ON clause for the same effect.
					sSQL = sSQL & vbCrLf & "," & fn_TBName("z_pzxm", "x")
					sSQL = sSQL & vbCrLf & "," & fn_TBName("pzlxzdy", "t")
					sSQL = sSQL & vbCrLf & " where p.pzh=x.pzh(+)"
					sSQL = sSQL & vbCrLf & " and p.pzlx=x.pzlx(+)"
					sSQL = sSQL & vbCrLf & " and p.id2=x.id2(+)"
					sSQL = sSQL & vbCrLf & " and x.mon(+)=" & i
					sSQL = sSQL & vbCrLf & " and p.pzlx=t.dm(+)"
				Else
					sSQL = sSQL & vbCrLf & " left join " & fn_TBName("z_pzxm", "x")
					sSQL = sSQL & vbCrLf & " on p.pzh=x.pzh"
					sSQL = sSQL & vbCrLf & " and p.pzlx=x.pzlx"
					sSQL = sSQL & vbCrLf & " and p.id2=x.id2"
					sSQL = sSQL & vbCrLf & " and x.mon=" & i
				End If
			End If
		Next

		sSQL = sSQL & vbCrLf & " order by 2,4,5,18 desc,19 desc"

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Sends inventory categories from kc_chlb as flat level-1 detail items. fn_Check probes the
	''' table first; when the table is missing, an empty SQL string goes to TranData. The other
	''' inventory and asset transfers follow the same pattern.
	''' </summary>
	Protected Overrides Function TransferICCate() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("kc_chlb"), "*") Then
			sSQL = "SELECT dm" & AppendColName("ICCode")
			sSQL = sSQL & vbCrLf & ",mc" & AppendColName("ICName")
			sSQL = sSQL & vbCrLf & ",''" & AppendColName("ICParent")
			sSQL = sSQL & vbCrLf & ",1" & AppendColName("ICLevel")
			sSQL = sSQL & vbCrLf & ",1" & AppendColName("ICIsDetail")
			sSQL = sSQL & vbCrLf & " From " & fn_TBName("kc_chlb")
			sSQL = sSQL & vbCrLf & " Order by dm"
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	Protected Overrides Function TransferICType() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("kc_chlb"), "*") Then
			sSQL = "SELECT dm" & AppendColName("ICTypeCode")
			sSQL = sSQL & vbCrLf & ",mc" & AppendColName("ICTypeName")
			sSQL = sSQL & vbCrLf & " From " & fn_TBName("kc_chlb")
			sSQL = sSQL & vbCrLf & " Order by dm"
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Items come from the kc_dm rows with ckdm '00' and islb 0. chlb fills both the category and
	''' the type code, matching the codes that TransferICCate and TransferICType send from kc_chlb.
	''' PriceFlag is a fixed mapping of ffid values, with 2 as the fallback.
	''' </summary>
	Protected Overrides Function TransferICItem() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("kc_dm"), "*") Then
			sSQL = "SELECT dm" & AppendColName("ICItemCode")
			sSQL = sSQL & vbCrLf & ",mc" & AppendColName("ICItemName")
			sSQL = sSQL & vbCrLf & ",chlb" & AppendColName("ICCateCode")
			sSQL = sSQL & vbCrLf & ",chlb" & AppendColName("ICTypeCode")
			sSQL = sSQL & vbCrLf & ",gg" & AppendColName("ICItemModel")
			sSQL = sSQL & vbCrLf & ",dw" & AppendColName("ICItemUnit")
			sSQL = sSQL & vbCrLf & ",dj_j" & AppendColName("PlanPrice")
			sSQL = sSQL & vbCrLf & ",0" & AppendColName("SalePrice")
			sSQL = sSQL & vbCrLf & ",0" & AppendColName("BuyPrice")
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & ",decode(ffid,1,1,2,3,4,2,5,4,7,6,2)"
			Else
				sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ffid = 1", "1", "ffid = 2", "3", "ffid = 4", "2", "ffid = 5", "4", "ffid = 7", "6", "2")
			End If
			sSQL = sSQL & vbCrLf & AppendColName("PriceFlag")
			sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("kc_dm")
			sSQL = sSQL & vbCrLf & " where ckdm='00'"
			sSQL = sSQL & vbCrLf & " and islb=0 "
			sSQL = sSQL & vbCrLf & " Order by dm "
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = UCase(sSQL)
			End If
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Stock codes exclude '00', the ckdm value whose kc_dm rows TransferICItem and TransferICBal
	''' read.
	''' </summary>
	Protected Overrides Function TransferICStock() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("kc_ck"), "*") Then
			sSQL = "SELECT dm" & AppendColName("ICStockCode")
			sSQL = sSQL & vbCrLf & ",mc" & AppendColName("ICStockName")
			sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("kc_ck")
			sSQL = sSQL & vbCrLf & " Where dm<>'00' "
			sSQL = sSQL & vbCrLf & " Order by dm"

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = UCase(sSQL)
			End If
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Business types get the prefix '01' from kc_ly with flag 0 and '02' from kc_yt with flag 1.
	''' TransferICList builds ICTypeCode the same way from lydm or ytdm, so both places must keep
	''' these prefixes.
	''' </summary>
	Protected Overrides Function TransferICBussType() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("kc_yt"), "*") Then
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = "Select '01' || dm"
			Else
				sSQL = "Select '01' + dm"
			End If
			sSQL = sSQL & vbCrLf & AppendColName("ICBussCode")
			sSQL = sSQL & vbCrLf & ",mc" & AppendColName("ICBussName")
			sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICBussTypeFlag")
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("kc_ly")
			sSQL = sSQL & vbCrLf & " union all"
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & " Select '02' || dm"
			Else
				sSQL = sSQL & vbCrLf & " Select '02' + dm"
			End If
			sSQL = sSQL & vbCrLf & ",mc"
			sSQL = sSQL & vbCrLf & ",1"
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("kc_yt")
			sSQL = sSQL & vbCrLf & " order by 1"

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = UCase(sSQL)
			End If
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Emits one row per item per month from BegPeriod to EndPeriod in one UNION ALL, computing
	''' balances from kc_dm's year-open and monthly columns. Monthly columns here are unpadded, ssl3
	''' rather than ssl03. For month 3 the opening quantity is
	''' ncjcsl+sljsl-fljsl+ssl1-fsl1+ssl2-fsl2, and the closing quantity adds ssl3-fsl3.
	''' </summary>
	Protected Overrides Function TransferICBal() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("kc_dm"), "*") Then
			For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
				If iPeriod > CurrentRowItem.BegPeriod Then
					sSQL = sSQL & vbCrLf & vbCrLf & " union all " & vbCrLf
				End If

				Dim sNCSL As String = "", sNCJE As String = "", sNCJEJ As String = ""
				sNCSL = N2Z("ncjcsl") & "+" & N2Z("sljsl") & "-" & N2Z("fljsl")
				sNCJE = N2Z("ncye") & "+" & N2Z("jje") & "-" & N2Z("dje")
				sNCJEJ = N2Z("ncye_j") & "+" & N2Z("jje_j") & "-" & N2Z("dje_j")

				' The opening strings are rebuilt for each month, so each period's opening figure
				' covers months 1 to p-1 only. sNCJEJ repeats that sum on the _j columns for the
				' difference columns.
				For i As Integer = 1 To iPeriod - 1
					sNCSL = sNCSL & "+" & N2Z("ssl" & i) & "-" & N2Z("fsl" & i)
					sNCJE = sNCJE & "+" & N2Z("jje" & i) & "-" & N2Z("dje" & i)
					sNCJEJ = sNCJEJ & "+" & N2Z("jje_j" & i) & "-" & N2Z("dje_j" & i)
				Next
				sNCSL = "(" & sNCSL & ")"
				sNCJE = "(" & sNCJE & ")"
				sNCJEJ = "(" & sNCJEJ & ")"

				' sSSLJ and sFSLJ take, for month p only, the gap between actual and
				' jje_j/dje_j amounts. They feed ICEndDiff.
				Dim sSSL As String = "0", sFSL As String = "0", sJJE As String = "0", sDJE As String = "0", sSSLJ As String = "0", sFSLJ As String = "0"
				For i As Integer = 1 To iPeriod
					sSSL = sSSL & "+" & N2Z("ssl" & i)
					sFSL = sFSL & "+" & N2Z("fsl" & i)
					sJJE = sJJE & "+" & N2Z("jje" & i)
					sDJE = sDJE & "+" & N2Z("dje" & i)
					If i = iPeriod Then sSSLJ = sSSLJ & "+" & N2Z("jje" & i) & "-" & N2Z("jje_j" & i)
					If i = iPeriod Then sFSLJ = sFSLJ & "+" & N2Z("dje" & i) & "-" & N2Z("dje_j" & i)
				Next
				sSSL = "(" & sSSL & ")"
				sFSL = "(" & sFSL & ")"
				sJJE = "(" & sJJE & ")"
				sDJE = "(" & sDJE & ")"
				sSSLJ = "(" & sSSLJ & ")"
				sFSLJ = "(" & sFSLJ & ")"

				sSQL = sSQL & vbCrLf & "SELECT " & iPeriod & AppendColName("ICBalPeriod")
				sSQL = sSQL & vbCrLf & ",dm" & AppendColName("ICItemCode")
				sSQL = sSQL & vbCrLf & vbCrLf & "," & sNCSL & AppendColName("ICBegQty")
				sSQL = sSQL & vbCrLf & vbCrLf & "," & sNCJE & AppendColName("ICBegBal")
				sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumRecQty")
				sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumRecBal")
				sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumSendQty")
				sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumSendBal")

				sSQL = sSQL & vbCrLf & vbCrLf & ",ssl" & iPeriod & AppendColName("ICRecQty")
				sSQL = sSQL & vbCrLf & ",jje" & iPeriod & AppendColName("ICRecBal")
				sSQL = sSQL & vbCrLf & ",fsl" & iPeriod & AppendColName("ICSendQty")
				sSQL = sSQL & vbCrLf & ",dje" & iPeriod & AppendColName("ICSendBal")

				sSQL = sSQL & vbCrLf & vbCrLf & "," & sNCSL & "+" & N2Z("ssl" & iPeriod) & "-" & N2Z("fsl" & iPeriod) & AppendColName("ICEndQty")
				sSQL = sSQL & vbCrLf & vbCrLf & "," & sNCJE & "+" & N2Z("jje" & iPeriod) & "-" & N2Z("dje" & iPeriod) & AppendColName("ICEndBal")

				If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
					sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & sNCJE & "-" & sNCJEJ & ",0)" & AppendColName("ICBegDiff")
					sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumRecDiff")
					sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumSendDiff")
					sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("jje" & iPeriod) & "-" & N2Z("jje_j" & iPeriod) & ",0)" & AppendColName("ICRecDiff")
					sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & N2Z("dje" & iPeriod) & "-" & N2Z("dje_j" & iPeriod) & ",0)" & AppendColName("ICSendDiff")
					sSQL = sSQL & vbCrLf & vbCrLf & ",decode(ffid,1," & sNCJE & "-" & sNCJEJ & "+" & sSSLJ & "-" & sFSLJ & ",0)" & AppendColName("ICEndDiff")
				Else
					' Difference columns are nonzero only when ffid is 1. The opening difference
					' is the actual opening amount minus the _j opening amount; the closing
					' difference adds the month's receipt gap and subtracts its issue gap.
					sSQL = sSQL & vbCrLf & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ffid<>1", "0", sNCJE & "-" & sNCJEJ) & AppendColName("ICBegDiff")
					sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumRecDiff")
					sSQL = sSQL & vbCrLf & ",0" & AppendColName("ICSumSendDiff")
					sSQL = sSQL & vbCrLf & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ffid<>1", "0", N2Z("jje" & iPeriod) & "-" & N2Z("jje_j" & iPeriod)) & AppendColName("ICRecDiff")
					sSQL = sSQL & vbCrLf & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ffid<>1", "0", N2Z("dje" & iPeriod) & "-" & N2Z("dje_j" & iPeriod)) & AppendColName("ICSendDiff")
					sSQL = sSQL & vbCrLf & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "ffid<>1", "0", sNCJE & "-" & sNCJEJ & "+" & sSSLJ & "-" & sFSLJ) & AppendColName("ICEndDiff")
				End If

				sSQL = sSQL & vbCrLf & vbCrLf & " FROM " & fn_TBName("kc_dm")
				sSQL = sSQL & vbCrLf & " WHERE ckdm='00' "
				sSQL = sSQL & vbCrLf & " and islb=0"
			Next

			sSQL = sSQL & vbCrLf & " ORDER BY 1,2"

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = UCase(sSQL)
			End If
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Sends inventory document lines month by month, joining the kc_dj headers to that month's
	''' kc_mxNN detail and, through a left join, to dwtx for the customer name. Non-FoxPro types
	''' also require m.jzbz=1. ICListID = month * 1000000 - id + 1, so month 3 with id 42 gives
	''' 2999959.
	''' </summary>
	Protected Overrides Function TransferICList() As Boolean
		Dim sSQL As String = ""

		'KC_DJ / KC_MX / DWTX
		sSQL = ""
		For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
			If iPeriod > CurrentRowItem.BegPeriod Then
				sSQL = sSQL & vbCrLf & vbCrLf & " union all " & vbCrLf
			End If
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & "SELECT " & iPeriod & " * 1000000 - TO_NUMBER(b.id) + 1"
			ElseIf CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = sSQL & vbCrLf & "SELECT " & iPeriod & " * 1000000 - CLng(b.id) + 1"
			Else
				sSQL = sSQL & vbCrLf & "SELECT " & iPeriod & " * 1000000 - Convert(int,b.id) + 1"
			End If
			sSQL = sSQL & vbCrLf & AppendColName("ICListID")

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & ",decode(m.pzlx,'1','01'||m.lydm,'02'||m.ytdm)"
			Else
				sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "m.pzlx='1'", "'01'+m.lydm", "'02'+m.ytdm")
			End If
			sSQL = sSQL & vbCrLf & AppendColName("ICTypeCode")

			sSQL = sSQL & vbCrLf & ",m.ckpzh" & AppendColName("ICListNo")
			sSQL = sSQL & vbCrLf & ",m.pzrq" & AppendColName("ICListDate")
			sSQL = sSQL & vbCrLf & ",m.ckdm" & AppendColName("ICStockCode")
			sSQL = sSQL & vbCrLf & ",'' " & AppendColName("ICSendStockCode")
			sSQL = sSQL & vbCrLf & ",c.dwmc" & AppendColName("ICCustomName")
			sSQL = sSQL & vbCrLf & ",b.dm" & AppendColName("ICItemCode")
			sSQL = sSQL & vbCrLf & ",b.dj" & AppendColName("ICPrice")
			sSQL = sSQL & vbCrLf & ",b.sl" & AppendColName("ICQty")
			sSQL = sSQL & vbCrLf & ",b.je" & AppendColName("ICAmount")
			sSQL = sSQL & vbCrLf & ",b.dj_j" & AppendColName("ICPlanPrice")
			sSQL = sSQL & vbCrLf & ",b.je_j" & AppendColName("ICPlanAmount")
			sSQL = sSQL & vbCrLf & ",m.note" & AppendColName("ICSummary")
			sSQL = sSQL & vbCrLf & ",m.jzy" & AppendColName("ICMaker")
			sSQL = sSQL & vbCrLf & ",m.smon"
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				' Tables are probed for every month. If any is missing for a month, an empty SQL
				' string is sent at once, and the rows already built for earlier months are not
				' sent.
				If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(iPeriod, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
					sSQL = sSQL & vbCrLf & " FROM (" & fn_TBName("kc_dj") & " m"
					sSQL = sSQL & vbCrLf & "  inner join " & fn_TBName("kc_mx" & Format(iPeriod, "00"), "b") & " on m.pzlx = b.pzlx and m.pzh = b.pzh"
					sSQL = sSQL & vbCrLf & ") left join " & fn_TBName("dwtx", "c") & " on m.dqh = c.dqh and m.dwdm = c.dwdm"
					sSQL = sSQL & vbCrLf & " where m.smon = '" & Format(iPeriod, "00") & "'"
				Else
					Return CurrentTransfer.TranData("")
				End If
			Else
				If fn_Check(fn_TBName("kc_dj"), "*") And fn_Check(fn_TBName("kc_mx" & Format(iPeriod, "00"), "b"), "*") And fn_Check(fn_TBName("dwtx", "c"), "*") Then
					sSQL = sSQL & vbCrLf & " FROM " & fn_TBName("kc_dj") & " m"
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

		' Sorts by m.smon (column 16), then by document number, type code and ID.
		sSQL = sSQL & vbCrLf & " Order By 16,3,2,1 "

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Sends an empty statement, so no purchase rows are produced; TransferIC_Sale below does the
	''' same.
	''' </summary>
	Protected Overrides Function TransferIC_Buy() As Boolean
		Dim sSQL As String = ""

		Return CurrentTransfer.TranData(sSQL)
	End Function

	Protected Overrides Function TransferIC_Sale() As Boolean
		Dim sSQL As String = ""

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Needs gz_data, gz_class and gz_kx plus a successful NG_GZ; otherwise empty SQL is sent. Each
	''' data row is paired with each wage item of the same month, and ItemValue picks the d.itemNN
	''' column that matches k.seq through vCase, or 0 when none matches. For the seqs 1 and 3
	''' example in NG_GZ, Oracle gets decode(k.seq,1,d.item01,3,d.item03,0); other types pass vCase
	''' to GetSQLCase.
	''' </summary>
	Protected Overrides Function TransferWage() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("gz_data", "d"), "*") And fn_Check(fn_TBName("gz_class", "c"), "*") And fn_Check(fn_TBName("gz_kx", "k"), "*") Then
			Dim i As Double, j As Double
			If NG_GZ() Then
				sSQL = "select d.mon" & AppendColName("WageMonth")
				sSQL = sSQL & vbCrLf & ",d.numb" & AppendColName("UserCode")
				sSQL = sSQL & vbCrLf & ",d.name" & AppendColName("UserName")
				sSQL = sSQL & vbCrLf & ",c.classname" & AppendColName("UserType")
				sSQL = sSQL & vbCrLf & ",1" & AppendColName("HasTax")
				sSQL = sSQL & vbCrLf & ",k.mc" & AppendColName("ItemName")

				If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
					sSQL = sSQL & vbCrLf & ",decode(k.seq"
					' UBound(vCase)/2 - 1 is the number of pairs minus one, and Right(...,2)
					' recovers the seq from the 'd.itemNN' name, so this loop depends on the
					' two-digit names that NG_GZ writes.
					For i = 0 To UBound(vCase) / 2 - 1
						sSQL = sSQL & vbCrLf & "," & Val(Microsoft.VisualBasic.Right(vCase(i * 2 + 1), 2)) & "," & vCase(i * 2 + 1)
					Next
					sSQL = sSQL & vbCrLf & ",0)" & AppendColName("ItemValue")	'项目值
				Else
					sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), vCase) & AppendColName("ItemValue")
				End If

				sSQL = sSQL & vbCrLf & " from " & fn_TBName("gz_data", "d")
				sSQL = sSQL & vbCrLf & " ," & fn_TBName("gz_class", "c")
				sSQL = sSQL & vbCrLf & " ," & fn_TBName("gz_kx", "k")

				If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
					sSQL = sSQL & vbCrLf & " where TO_NUMBER(d.mon)=k.mon"
				ElseIf CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
					sSQL = sSQL & vbCrLf & " where CLng(d.mon)=k.mon"
				Else
					sSQL = sSQL & vbCrLf & " where convert(int,d.mon)=k.mon"
				End If

				sSQL = sSQL & vbCrLf & " and d.classdm=c.classdm"
				sSQL = sSQL & vbCrLf & " and k.id < 81"
				sSQL = sSQL & vbCrLf & " and not k.mc is null"
				' d.mon is compared as two-digit text, so BegPeriod 1 and EndPeriod 12 give
				' between '01' and '12'.
				sSQL = sSQL & vbCrLf & " and d.mon between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
				sSQL = sSQL & vbCrLf & " order by 1,2,3,4,5,k.seq"

				If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
					sSQL = UCase(sSQL)
				End If
			End If
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Reads the code layout from the last row returned for gd_jzbz id 1, then lists asset
	''' categories from the gd_kp rows with islb 1, using sLen to derive parent codes and levels.
	''' </summary>
	Protected Overrides Function TransferFA_Cate() As Boolean
		Dim sSQL As String = ""
		Dim dt As DataTable = New DataTable

		If fn_Check(fn_TBName("gd_jzbz"), "*") = True Then
			sSQL = "select * "
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_jzbz", "z")
			sSQL = sSQL & vbCrLf & " where z.id = 1"

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = UCase(sSQL)
			End If

			CurrentRowItem.ItemConn.CommandText = sSQL
			dt = CurrentRowItem.ItemConn.GetDataTable
			If Not (IsNothing(dt) OrElse dt.Rows.Count = 0) Then
				iMaxLen = 0
				iMaxLevel = 1
				sLen = ""
				' Walks len1..len10 until the first zero: values 2, 2, 3, 0 give sLen '223',
				' iMaxLevel 3 and iMaxLen 7. The three fields keep their old values when no row is
				' found.
				For i As Integer = 1 To 10
					If FormatValue(dt.Rows(dt.Rows.Count - 1).Item("len" & i), iDataFormat.iInt) = 0 Then
						Exit For
					Else
						sLen = sLen & FormatValue(dt.Rows(dt.Rows.Count - 1).Item("len" & i), iDataFormat.iInt)		'代码级长
						iMaxLevel = i		'代码最大级长
						iMaxLen = iMaxLen + FormatValue(dt.Rows(dt.Rows.Count - 1).Item("len" & i), iDataFormat.iInt) '代码总长度
					End If
				Next i
			End If
		End If

		If fn_Check(fn_TBName("gd_jzbz"), "*") Then
			sSQL = "select d.dm" & AppendColName("FACode")
			sSQL = sSQL & vbCrLf & ",d.mc" & AppendColName("FAName")
			sSQL = sSQL & vbCrLf & "," & GetParentCode(CInt(CurrentRowItem.ExpPara("DBType")), "d.dm", sLen, "") & AppendColName("FAParent")
			sSQL = sSQL & vbCrLf & "," & GetCodeLevel(CInt(CurrentRowItem.ExpPara("DBType")), "d.dm", sLen, "") & AppendColName("FALevel")
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				' FAIsDetail counts the category rows whose code starts with this code, itself
				' included. More than one means the category has children and gives 0; a single
				' match gives 1.
				sSQL = sSQL & vbCrLf & ",(select iif(count(*)>1,0,1) "
			Else
				sSQL = sSQL & vbCrLf & ",(select case when count(*)>1 then 0 else 1 end "
			End If
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_kp")
			sSQL = sSQL & vbCrLf & " where islb = 1"
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & " and dm like d.dm||'%')"
			Else
				sSQL = sSQL & vbCrLf & " and dm like d.dm+'%')"
			End If
			sSQL = sSQL & vbCrLf & AppendColName("FAIsDetail")
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_kp", "d")
			sSQL = sSQL & vbCrLf & " where d.islb = 1"
			sSQL = sSQL & vbCrLf & " order by 1"
		Else
			sSQL = ""
		End If

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Lists cards (gd_kp rows with islb 0) joined to their depreciation method by c.zj = z.id, so
	''' cards without a matching gd_zjff row drop out. FACate comes from GetParentCode with sLen,
	''' which TransferFA_Cate must have filled on this instance. FAYear turns years into months (5
	''' gives 60), and FARate is yjcz/yz, or 0 when yz is 0.
	''' </summary>
	Protected Overrides Function TransferFA_Card() As Boolean
		Dim sSQL As String = ""

		If fn_Check(fn_TBName("gd_jzbz"), "*") And fn_Check(fn_TBName("gd_zjff"), "*") Then
			sSQL = "select " & GetParentCode(CInt(CurrentRowItem.ExpPara("DBType")), "c.dm", sLen, "") & AppendColName("FACate")
			sSQL = sSQL & vbCrLf & ",c.dm" & AppendColName("FACardNO")
			sSQL = sSQL & vbCrLf & ",c.bm" & AppendColName("FACode")
			sSQL = sSQL & vbCrLf & ",c.mc" & AppendColName("FAName")
			sSQL = sSQL & vbCrLf & ",c.gg" & AppendColName("FAModel")
			sSQL = sSQL & vbCrLf & ",c.dw" & AppendColName("FAUnit")
			sSQL = sSQL & vbCrLf & ",c.num" & AppendColName("FAQty")
			sSQL = sSQL & vbCrLf & ",c.dt2" & AppendColName("FADate")
			sSQL = sSQL & vbCrLf & ",z.mc" & AppendColName("FADeprMethod")
			sSQL = sSQL & vbCrLf & ",c.yj_years*12" & AppendColName("FAYear")
			sSQL = sSQL & vbCrLf & ",c.yz" & AppendColName("FAOrgValue")
			sSQL = sSQL & vbCrLf & ",c.ljzj" & AppendColName("FASumDepr")
			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.Oracle Then
				sSQL = sSQL & vbCrLf & ",decode(c.yz,0,0,c.yjcz/c.yz)"
			Else
				sSQL = sSQL & vbCrLf & "," & GetSQLCase(CInt(CurrentRowItem.ExpPara("DBType")), "c.yz=0", "0", "c.yjcz/c.yz")
			End If
			sSQL = sSQL & vbCrLf & AppendColName("FARate")
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_kp", "c")
			sSQL = sSQL & vbCrLf & " ," & fn_TBName("gd_zjff", "z")
			sSQL = sSQL & vbCrLf & " where c.zj = z.id"
			sSQL = sSQL & vbCrLf & " and c.islb = 0"
			sSQL = sSQL & vbCrLf & " order by 1,2"
		Else
			sSQL = ""
		End If

		If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
			sSQL = UCase(sSQL)
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Sends depreciation rows from gd_mx whose gdyy is 11 and whose MON lies between BegPeriod and
	''' EndPeriod, ordered by month and then card.
	''' </summary>
	Protected Overrides Function TransferFA_Depreciation() As Boolean
		Dim sSQL As String = ""

		' The table name is passed through fn_TBName, so Oracle gets the account schema.
		If fn_Check(fn_TBName("gd_mx"), "*") Then
			sSQL = "select MON" & AppendColName("FAPeriod")
			sSQL = sSQL & vbCrLf & ",DT" & AppendColName("FADate")
			sSQL = sSQL & vbCrLf & ",DM" & AppendColName("FACardNo")
			sSQL = sSQL & vbCrLf & ",ZJ_YZ" & AppendColName("FABegOrgValue")
			sSQL = sSQL & vbCrLf & ",ZJ_YZJL" & AppendColName("FACurRate")
			sSQL = sSQL & vbCrLf & ",ZJ" & AppendColName("FACurDepr")
			sSQL = sSQL & vbCrLf & ",''" & AppendColName("FAGroup")
			sSQL = sSQL & vbCrLf & ",''" & AppendColName("FAGroupNum")
			sSQL = sSQL & vbCrLf & " from " & fn_TBName("gd_mx")
			sSQL = sSQL & vbCrLf & " where gdyy=11"
			sSQL = sSQL & vbCrLf & " and MON between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
			sSQL = sSQL & vbCrLf & " order by 1,3"

			If CurrentRowItem.ExpPara("DBType") = objProvider.DbCate.FoxPro Then
				sSQL = UCase(sSQL)
			End If
		Else
			sSQL = ""
		End If

		Return CurrentTransfer.TranData(sSQL)
	End Function

	''' <summary>
	''' Probes by running 'select &lt;field&gt; from &lt;table&gt;' through Execute, and counts the
	''' table as present only when Execute returns an empty string. Some callers pass an alias
	''' inside the table text, which keeps the statement valid.
	''' </summary>
	Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
		fn_Check = False
		Dim sSQL As String
		sSQL = " select " & sField & " from " & sTable
		CurrentRowItem.ItemConn.CommandText = sSQL
		fn_Check = CurrentRowItem.ItemConn.Execute = ""
	End Function
End Class
