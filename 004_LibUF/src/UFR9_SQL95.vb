' Reads ledger and fixed-asset data from a SQL Server accounting database and feeds it to the
' transfer pipeline of LibFinCollect. Initial fixes the database type and registers the table
' checks per module. AutoGet and InstallResults find a server name in the current user's registry.
' GetAccounts lists account sets and binds each one to its own catalog. GetYears, GetPeriods and
' xGetCompanyName query MainConn, whose catalog GetAccounts and xGetCompanyName switch in place,
' while each Transfer override builds SQL text and passes it to CurrentTransfer.TranData.
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Std
Imports Std.StdEnum
Public Class UFR9_SQL95
	Inherits LibFinCollect
	Protected Overrides Sub Initial()
		' DataBaseType is read again in TransferAccount, where GetSQLLength uses it to pick the
		' length function for the SQL dialect.
		Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQL2000
		'GL
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "GL_Kmxx"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_Kmxx"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_kmye"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_fzye"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_Kmxx"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_kmye"))
		' This is the only GL checker that is built with an empty table name.
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubBmxx"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Xmzl"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubZyxx"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubKszl"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubBmxx"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "gl_xmzl"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubZYXX"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubKszl"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pzml"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pznr"))
		Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Kmxx"))
		'IC
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206))
		' IC checkers and the single Wage checker are built from a code alone, with no table name.
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204))
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209))
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201))
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203))
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207))
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210))
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205))
		Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202))
		'FA
		Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_kp"))
		Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_Zjff"))
		Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "FA_Gdlb"))
		Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "PubKjqj"))
		Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_Zjfp"))
		Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_kp"))
		'Wage
		Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301))
	End Sub
	Protected Overrides Function AutoGet() As Boolean
		Dim auto As Boolean = False

		' This returns True only when it fills Server and User from the current user's registry
		' key, which it reads when no search parameter is set.
		If Me.CurrentSearchResult.Parameter = "" Then
			Dim sValue As String
			'Value
			sValue = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
			If sValue <> "" Then
				' The registry is read a second time rather than reusing sValue, so Server
				' receives the same ServerName value.
				Me.CurrentMainConfig.ConnectParamter.Server = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
				Me.CurrentMainConfig.ConnectParamter.User = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
				auto = True
			Else
				sValue = Me.CurrentSearchResult.Parameter
			End If
		End If

		Return auto
	End Function
	''' <summary>
	''' Returns at most one SearchParameter. With no registry value the list is empty, not Nothing.
	''' </summary>
	Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
		Dim lst As List(Of SearchParameter) = Nothing
		Dim lstReturn As New List(Of SearchParameter)
		Dim sValue As String
		Dim sName As String

		'SQLServer
		sValue = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
		If sValue <> "" Then
			' The display name is a fixed label, paired with the server name read from the
			' registry.
			sName = "安易2000ERP"
			lstReturn.Add(New SearchParameter(sName, sValue))
		End If

		lst = lstReturn

		Return lst
	End Function
	''' <summary>
	''' Trims the table name and appends the alias after a space, so ("GL_Kmxx", "k") gives "GL_Kmxx
	''' k". Callers below usually pass the alias inside sTable, which works the same way, because
	''' Trim only cuts the outer blanks.
	''' </summary>
	Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
		Dim sTableName As String = Trim(sTable)
		If sAliasName <> "" Then sTableName += " " + sAliasName
		Return sTableName
	End Function
	''' <summary>
	''' Side effect: MainConn is replaced by a provider whose catalog is sDBName, and it stays there
	''' after the call. An empty sDBName skips the query and returns "".
	''' </summary>
	Private Function xGetCompanyName(ByVal sDBName As String) As String
		Dim sSQL As String
		Dim sCompany As String = ""

		If sDBName = "" Then
		Else
			Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, FormatValue(sDBName))
			' Reads ZTMC from GL_ZTCS in the newly selected catalog through GetSQLValues, which
			' returns one scalar.
			sSQL = "select ZTMC from " + Me.fn_TbName("GL_ZTCS")
			sCompany = Me.GetSQLValues(sSQL)
		End If

		Return sCompany
	End Function
	''' <summary>
	''' Runs sSQL on MainConn as a scalar query. A DBNull result gives "", and otherwise the value
	''' passes through FormatValue, so an empty formatted value also gives "".
	''' </summary>
	Private Function GetSQLValues(ByVal sSQL As String) As String
		Dim sValues As String = ""

		Me.CurrentMainConfig.MainConn.CommandText = sSQL
		If (Me.CurrentMainConfig.MainConn.GetValue() Is DBNull.Value) = True Then
		Else
			Dim sValue As String = FormatValue(Me.CurrentMainConfig.MainConn.GetValue().ToString())
			If sValue <> "" Then sValues = sValue
		End If

		Return sValues
	End Function
	''' <summary>
	''' Builds one FinRowItem per account set. Each item gets a code, a name, an mDBName catalog
	''' name, a CompanyName display string and an ItemConn bound to that catalog.
	''' </summary>
	Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
		Dim lst As List(Of Std.FinRowItem) = Nothing
		Dim lstReturn As New List(Of Std.FinRowItem)
		Dim sSQL As String = ""
		Dim dta As DataTable
		Dim rowItem As FinRowItem

		' The account-set list is read from the anyisys catalog, so MainConn is repointed there
		' first.
		Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, FormatValue("anyisys"))
		If Me.AccountLoadCate = LoadCate.Master Then
			' The columns are positional: 0 is zth, 1 is zth and ztmc joined by "|", 2 is ztmc and
			' 3 is dbname. The loop below reads them by index.
			sSQL = "SELECT zth"
			sSQL += vbNewLine + ",rtrim(zth+'|'+ztmc)"
			sSQL += vbNewLine + ",rtrim(ztmc) "
			sSQL += vbNewLine + ",rtrim(dbname)"
			sSQL += vbNewLine + " FROM  " + Me.fn_TbName("AnyiGL")
			sSQL += vbNewLine + " ORDER BY 1"
			Me.CurrentMainConfig.MainConn.CommandText = sSQL
			dta = Me.CurrentMainConfig.MainConn.GetDataTable()
			' When the anyisys list is empty, the code falls back to the master catalog and asks
			' SQLOperator.GetDataBases for the databases tied to GL_ZTCS.
			If CheckEmpty(dta) = True Then
				Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, FormatValue("master"))
				dta = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")
			End If
		Else
			dta = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")
		End If

		For i As Integer = 0 To dta.Rows.Count - 1
			rowItem = New FinRowItem
			rowItem.Code = FormatValue(dta.Rows(i).Item(0))
			rowItem.Name = FormatValue(dta.Rows(i).Item(2))
			' In Master mode the catalog name is taken from column 3. Otherwise it comes from
			' column 2 of the GetDataBases result.
			If Me.AccountLoadCate = LoadCate.Master Then
				rowItem.ExpPara.Add("mDBName", dta.Rows(i).Item(3))
				rowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, FormatValue(dta.Rows(i).Item(3)))
			Else
				rowItem.ExpPara.Add("mDBName", dta.Rows(i).Item(2))
				rowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, FormatValue(dta.Rows(i).Item(2)))
			End If
			' IIf evaluates all its arguments, so xGetCompanyName runs twice here. Each run
			' moves MainConn to the catalog held in mDBName. CompanyName becomes
			' "code|company", or just the code when no company name is found.
			rowItem.ExpPara.Add("CompanyName", IIf(Me.xGetCompanyName(rowItem.ExpPara("mDBName")) <> "", dta.Rows(i).Item(1) & "|" & xGetCompanyName(rowItem.ExpPara("mDBName")), dta.Rows(i).Item(1)))
			' These three ExpPara keys start at 0. TransferDefine later writes 4 under
			' "iMaxProjectCount" and TransferBalance reads it.
			rowItem.ExpPara.Add("m_PK_Corp ", 0)
			rowItem.ExpPara.Add("iMaxProjectCount ", 0)
			rowItem.ExpPara.Add("vProj", 0)
			' The company lookups above have moved MainConn to this account's catalog, so this
			' rebuilds ItemConn from it with the same mDBName catalog.
			rowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Catalog, FormatValue(rowItem.ExpPara("mDBName")))
			lstReturn.Add(rowItem)
		Next

		lst = lstReturn

		Return lst
	End Function
	''' <summary>
	''' Returns the text between the first and second "|" of CompanyName, trimmed. For example,
	''' "A|B|C" gives "B". Text with no "|" comes back whole and trimmed.
	''' </summary>
	Protected Overrides Function GetCompanyName() As String
		Dim sCompanyName As String = ""
		Dim sDisplay As String = CType(Me.CurrentRowItem.ExpPara("CompanyName"), String)
		sCompanyName = If(InStr(sDisplay, "|") <> 0, Trim(Split(sDisplay, "|")(1)), Trim(sDisplay))
		Return sCompanyName
	End Function
	''' <summary>
	''' Returns every integer from the smallest to the largest kjnd in PubKjqj. A minimum of 5 and a
	''' maximum of 7 would give 5, 6 and 7. An empty table returns Nothing.
	''' </summary>
	Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
		Dim lst As List(Of Integer) = Nothing
		Dim lstReturn As List(Of Integer)
		Dim sSQL As String = "Select distinct min(kjnd),max(kjnd) "
		sSQL += vbNewLine + " from " + Me.fn_TbName("PubKjqj")
		sSQL += vbNewLine + " order by 1"
		Me.CurrentMainConfig.MainConn.CommandText = sSQL
		Dim dta As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable()
		If CheckEmpty(dta) = True Then
		Else
			Dim BegYear As Integer, EndYear As Integer
			' Only row 0 is read, because the MIN/MAX aggregate yields a single row.
			BegYear = CType(FormatValue(dta.Rows(0).Item(0), iDataFormat.Int_F), Integer)
			EndYear = CType(FormatValue(dta.Rows(0).Item(1), iDataFormat.Int_F), Integer)
			lstReturn = New List(Of Integer)
			For i As Integer = BegYear To EndYear
				lstReturn.Add(i)
			Next
			lst = lstReturn
		End If
		Return lst
	End Function
	''' <summary>
	''' Lists the kjqjxh values in ascending order for kjnd equal to the row item's BegYear. An
	''' empty result returns Nothing, not an empty list.
	''' </summary>
	Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
		Dim lst As List(Of Integer) = Nothing
		Dim lstReturn As List(Of Integer)

		Dim sSQL As String = "select kjqjxh"
		sSQL += vbNewLine + " from " + Me.fn_TbName("PubKjqj")
		sSQL += vbNewLine + " where kjnd=" + CType(Me.CurrentRowItem.BegYear, String)
		sSQL += vbNewLine + " order by 1"
		Me.CurrentMainConfig.MainConn.CommandText = sSQL
		Dim dta As Object = Me.CurrentMainConfig.MainConn.GetDataTable()
		If CheckEmpty(dta) = True Then
		Else
			lstReturn = New List(Of Integer)

			For i As Integer = 0 To dta.Rows.Count - 1
				lstReturn.Add(dta.Rows(i).Item(0))
			Next

			lst = lstReturn
		End If

		Return lst
	End Function
	Protected Overrides Function TransferDefine() As Boolean
		' This is stored before GetDefineData runs. TransferBalance later reads the same key to
		' pad blank project-code columns 3 to 4.
		Me.CurrentRowItem.ExpPara("iMaxProjectCount") = 4
		Return Me.CurrentTransfer.TranData(Me.GetDefineData())
	End Function
	Protected Overrides Function TransferPeriod() As Boolean
		Dim bln As Boolean = False
		bln = Me.CurrentTransfer.TranData(Me.GetPeriodSQL(ePeriodType.Numerical))
		Return bln
	End Function
	''' <summary>
	''' Flattens four tables into one project list. Each part is tagged with a type code from '0' to
	''' '3', matching TransferProjectType and the AcctProjTypeCode columns. Every row is level 1, a
	''' detail row, and has no parent.
	''' </summary>
	Protected Overrides Function TransferProject() As Boolean
		Dim sSQL As String = ""

		'项目
		sSQL = ""
		' Only the first SELECT carries the column aliases, because a UNION takes its column names
		' from its first branch.
		sSQL += vbNewLine + " SELECT '0'" + Me.AppendColName("ProjTypeCode")
		sSQL += vbNewLine + ",BMDM" + Me.AppendColName("ProjCode")
		sSQL += vbNewLine + ",BMMC" + Me.AppendColName("ProjName")
		sSQL += vbNewLine + ",''" + Me.AppendColName("ProjParentCode")
		sSQL += vbNewLine + ",1" + Me.AppendColName("ProjLevel")
		sSQL += vbNewLine + ",1" + Me.AppendColName("ProjIsDetail")
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("PubBmxx")
		' The gsdm filter (empty, '_' or 'SY1') is repeated on every table throughout this class,
		' so all queries stay on the same set of rows.
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " union "
		sSQL += vbNewLine + " SELECT '1'"
		sSQL += vbNewLine + ",xmdm"
		sSQL += vbNewLine + ",xmmc"
		sSQL += vbNewLine + ",''"
		sSQL += vbNewLine + ",1"
		sSQL += vbNewLine + ",1"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_Xmzl")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " union "
		sSQL += vbNewLine + " SELECT '2'"
		sSQL += vbNewLine + ",zydm"
		sSQL += vbNewLine + ",zyxm"
		sSQL += vbNewLine + ",''"
		sSQL += vbNewLine + ",1"
		sSQL += vbNewLine + ",1"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("PubZyxx")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " union "
		sSQL += vbNewLine + " SELECT '3'"
		sSQL += vbNewLine + ",dwdm"
		sSQL += vbNewLine + ",dwmc"
		sSQL += vbNewLine + ",''"
		sSQL += vbNewLine + ",1"
		sSQL += vbNewLine + ",1"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("PubKszl")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		' UNION without ALL also removes duplicate rows across the four parts.
		sSQL += vbNewLine + " order by 1,2"

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferProjectType() As Boolean
		Dim sSQL As String = ""
		' DISTINCT with a constant collapses each table to at most one row, so a type code appears
		' only when its table has a row passing the gsdm filter.
		sSQL = "SELECT distinct '0'" + Me.AppendColName("ProjTypeCode")
		sSQL += vbNewLine + ",'部门核算'" + Me.AppendColName("ProjTypeName")
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("PubBmxx")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " union "
		sSQL += vbNewLine + " SELECT distinct '1'"
		sSQL += vbNewLine + ",'项目核算'"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("gl_xmzl")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " union "
		sSQL += vbNewLine + " SELECT distinct '2'"
		sSQL += vbNewLine + ",'个人核算'"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("PubZYXX")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " union "
		sSQL += vbNewLine + " SELECT distinct '3'"
		sSQL += vbNewLine + ",'往来单位'"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("PubKszl")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " ORDER BY 1"
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferAccount() As Boolean
		Dim sSQL As String = ""
		sSQL = "SELECT kmdm" + Me.AppendColName("AcctCode")
		sSQL += vbNewLine + ",kmmc" + Me.AppendColName("AcctName")
		sSQL += vbNewLine + ",kmxz" + Me.AppendColName("AcctCate")
		' yefx 'J' maps to 1 and any other value maps to -1. The balance queries use the same
		' sign.
		sSQL += vbNewLine + ",case when yefx= 'J' then 1 else -1 end" + Me.AppendColName("AcctDC")
		' AcctProjCount is the length of the fzhs string, so each character counts as one project
		' type.
		sSQL += vbNewLine + "," + Core.SQLOperator.GetSQLLength(Me.CurrentMainConfig.DataBaseType, "fzhs") + Me.AppendColName("AcctProjCount")
		' Each of the four columns holds its type code when fzhs contains that digit, and NULL
		' otherwise. For example, fzhs '02' gives a count of 2, with codes in slots 1 and 3 and
		' NULL in slots 2 and 4.
		sSQL += vbNewLine + ",case when fzhs like '%0%' then '0' else NULL end " + Me.AppendColName("AcctProjTypeCode1")
		sSQL += vbNewLine + ",case when fzhs like '%1%' then '1' else NULL end " + Me.AppendColName("AcctProjTypeCode2")
		sSQL += vbNewLine + ",case when fzhs like '%2%' then '2' else NULL end " + Me.AppendColName("AcctProjTypeCode3")
		sSQL += vbNewLine + ",case when fzhs like '%3%' then '3' else NULL end " + Me.AppendColName("AcctProjTypeCode4")
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_Kmxx")
		sSQL += vbNewLine + " where (gsdm='' or gsdm='_' or gsdm='SY1')"
		sSQL += vbNewLine + " Order By kmdm"
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	''' <summary>
	''' The four UNION ALL branches produce positional columns (account, fzdm1, fzdm2, amount,
	''' quantity). The outer GROUP BY sums them into one opening row per account and code pair.
	''' </summary>
	Protected Overrides Function TransferBalance() As Boolean
		Dim sSQL As String = ""

		'科目期初余额

		sSQL = "select fAcctCode" + Me.AppendColName("AcctCode")
		sSQL += vbNewLine + ",fzdm1" + Me.AppendColName("ProjCode1")
		sSQL += vbNewLine + ",fzdm2" + Me.AppendColName("ProjCode2")
		' The loop adds one blank column for each project slot from 3 up to iMaxProjectCount.
		' After TransferDefine has stored 4, it adds two columns. With a value of 0 it adds none.
		For i As Object = 3 To Me.CurrentRowItem.ExpPara("iMaxProjectCount")
			sSQL += vbNewLine + " ,''"
		Next
		sSQL += vbNewLine + ",sum(fAmt)" + Me.AppendColName("BegBal")
		sSQL += vbNewLine + ",sum(fQty)" + Me.AppendColName("BegQty")
		sSQL += vbNewLine + " from ("
		sSQL += vbNewLine
		sSQL += vbNewLine + " SELECT k.kmdm fAcctCode"
		sSQL += vbNewLine + " ,'' fzdm1"
		sSQL += vbNewLine + " ,'' fzdm2"
		sSQL += vbNewLine + ",(y.kmncj - y.kmncd "
		' The balance at the start of BegPeriod is the opening debit minus the opening credit,
		' plus each earlier period's debit minus its credit. For BegPeriod 3 the expression gains
		' the kmjf1-kmdf1 and kmjf2-kmdf2 terms. For BegPeriod 1 it gains none.
		For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
			sSQL += vbNewLine + " + y.kmjf" + CType(i, String) + " - y.kmdf" + CType(i, String)
		Next
		' Multiplying by the yefx sign turns the raw debit-minus-credit total into a balance on
		' the account's own side.
		sSQL += vbNewLine + " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
		sSQL += vbNewLine + ",0 fQty"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_Kmxx k")
		sSQL += vbNewLine + "," + Me.fn_TbName("GL_kmye y")
		' The yeblx 'B' rows supply amounts. The 'S' branch below applies the same formula but
		' places it in the quantity position, with 0 in the amount position.
		sSQL += vbNewLine + " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" + CType(Me.CurrentRowItem.Year, String) + "'"
		sSQL += vbNewLine + " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
		sSQL += vbNewLine
		sSQL += vbNewLine + " Union All"
		sSQL += vbNewLine
		sSQL += vbNewLine + " SELECT k.kmdm"
		sSQL += vbNewLine + " ,'' fzdm1"
		sSQL += vbNewLine + " ,'' fzdm2"
		' This 0 fills the amount slot, so the next expression lines up with fQty.
		sSQL += vbNewLine + ",0"
		sSQL += vbNewLine + ",(s.kmncj - s.kmncd "
		For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
			sSQL += vbNewLine + " + s.kmjf" + CType(i, String) + " - s.kmdf" + CType(i, String)
		Next
		sSQL += vbNewLine + " ) * (case when k.yefx='J' then 1 else -1 end)"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_Kmxx k")
		sSQL += vbNewLine + "," + Me.fn_TbName("GL_kmye s")
		sSQL += vbNewLine + " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" + CType(Me.CurrentRowItem.Year, String) + "'"
		sSQL += vbNewLine + " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
		sSQL += vbNewLine
		sSQL += vbNewLine + " Union All"
		sSQL += vbNewLine
		sSQL += vbNewLine + " SELECT k.kmdm "
		sSQL += vbNewLine + " ,w.fzdm1"
		sSQL += vbNewLine + " ,w.fzdm2"
		sSQL += vbNewLine + ",(w.ncj - w.ncd "
		For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
			sSQL += vbNewLine + " + w.yj" + CType(i, String) + " - w.yd" + CType(i, String)
		Next
		sSQL += vbNewLine + " ) * (case when k.yefx='J' then 1 else -1 end)"
		sSQL += vbNewLine + ",0"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_kmxx k")
		sSQL += vbNewLine + "," + Me.fn_TbName("GL_fzye w")
		sSQL += vbNewLine + " where w.gsdm=k.gsdm"
		sSQL += vbNewLine + " and w.KMDM=k.KMDM and w.kjnd='" + CType(Me.CurrentRowItem.Year, String) + "'"
		' The GL_fzye rows are matched on the first two characters of fzhs plus a suffix. For
		' example, fzhs '01' selects yeblx '01B' here and '01S' in the next branch.
		sSQL += vbNewLine + " and w.yeblx= left(k.fzhs,2) +'B'"
		sSQL += vbNewLine + " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
		sSQL += vbNewLine
		sSQL += vbNewLine + " Union All"
		sSQL += vbNewLine
		sSQL += vbNewLine + " SELECT k.kmdm "
		sSQL += vbNewLine + " ,s.fzdm1"
		sSQL += vbNewLine + " ,s.fzdm2"
		sSQL += vbNewLine + ",0"
		sSQL += vbNewLine + ",(s.ncj - s.ncd "
		For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
			sSQL += vbNewLine + " + s.yj" + CType(i, String) + " - s.yd" + CType(i, String)
		Next
		sSQL += vbNewLine + " ) * (case when k.yefx='J' then 1 else -1 end)"
		sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_kmxx k")
		sSQL += vbNewLine + "," + Me.fn_TbName("GL_fzye s")
		sSQL += vbNewLine + " where s.gsdm=k.gsdm"
		sSQL += vbNewLine + " and s.KMDM=k.KMDM and s.kjnd='" + CType(Me.CurrentRowItem.Year, String) + "'"
		sSQL += vbNewLine + " and s.yeblx=left(k.fzhs,2) +'S'"
		sSQL += vbNewLine + " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
		sSQL += vbNewLine + ""
		sSQL += vbNewLine + " ) a"
		sSQL += vbNewLine + " group by fAcctCode,fzdm1,fzdm2"
		sSQL += vbNewLine + " order by 1,2,3"
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	''' <summary>
	''' Sends one query per period from BegPeriod to EndPeriod. Each query is built like
	''' TransferBalance, adds that period's debit and credit totals, and tags every row with the
	''' period number. The first failed TranData stops the loop and returns False.
	''' </summary>
	Protected Overrides Function TransferBalanceFull() As Boolean
		Dim sSQL As String = ""

		For i As Integer = Me.CurrentRowItem.BegPeriod To Me.CurrentRowItem.EndPeriod
			sSQL = "select kmdm" + Me.AppendColName("Code")
			sSQL += vbNewLine + "," + CType(i, String) + Me.AppendColName("IntPeriod")
			sSQL += vbNewLine + ",sum(fAmt)" + Me.AppendColName("BegBal")
			sSQL += vbNewLine + ",sum(fQty)" + Me.AppendColName("BegQty")
			sSQL += vbNewLine + ",sum(jf)" + Me.AppendColName("DebitBal")
			sSQL += vbNewLine + ",sum(df)" + Me.AppendColName("CreditBal")
			sSQL += vbNewLine + ",sum(jfsl)" + Me.AppendColName("DebitQty")
			sSQL += vbNewLine + ",sum(dfsl)" + Me.AppendColName("CreditQty")
			sSQL += vbNewLine + " from ("
			sSQL += vbNewLine + vbNewLine
			sSQL += vbNewLine + " SELECT k.kmdm"
			' For period i the opening amount sums the terms for periods 1 to i-1. For i 2, this
			' adds kmjf1-kmdf1, while jf and df come from kmjf2 and kmdf2.
			sSQL += vbNewLine + ",sum(y.kmncj - y.kmncd "
			For j As Integer = 1 To i - 1
				sSQL += vbNewLine + " + y.kmjf" + CType(j, String) + " - y.kmdf" + CType(j, String)
			Next
			sSQL += vbNewLine + " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
			sSQL += vbNewLine + ",0 fQty"
			sSQL += vbNewLine + ",sum(y.kmjf" + CType(i, String) + ") as jf"
			sSQL += vbNewLine + ",sum(y.kmdf" + CType(i, String) + ") as df"
			sSQL += vbNewLine + ",0 as jfsl"
			sSQL += vbNewLine + ",0 as dfsl"
			sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_Kmxx k")
			sSQL += vbNewLine + "," + Me.fn_TbName("GL_kmye y")
			sSQL += vbNewLine + " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" + CType(Me.CurrentRowItem.Year, String) + "'"
			sSQL += vbNewLine + " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
			sSQL += vbNewLine + " and y.kmdm like rtrim(k.kmdm) + '%'"
			sSQL += vbNewLine + " group by k.kmdm,k.yefx"
			sSQL += vbNewLine
			sSQL += vbNewLine + " Union All"
			sSQL += vbNewLine
			sSQL += vbNewLine + " SELECT k.kmdm"
			' The 'S' branch fills the quantity columns in the same way, and puts 0 in the amount
			' and jf/df slots, so the outer sums keep the two apart.
			sSQL += vbNewLine + ",0 fAmt"
			sSQL += vbNewLine + ",sum(y.kmncj - y.kmncd "
			For j As Integer = 1 To i - 1
				sSQL += vbNewLine + " + y.kmjf" + CType(j, String) + " - y.kmdf" + CType(j, String)
			Next
			sSQL += vbNewLine + " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
			sSQL += vbNewLine + ",0 as jf"
			sSQL += vbNewLine + ",0 as df"
			sSQL += vbNewLine + ",sum(y.kmjf" + CType(i, String) + ") as jfsl"
			sSQL += vbNewLine + ",sum(y.kmdf" + CType(i, String) + ") as dfsl"
			sSQL += vbNewLine + " FROM " + Me.fn_TbName("GL_Kmxx k")
			sSQL += vbNewLine + "," + Me.fn_TbName("GL_kmye y")
			sSQL += vbNewLine + " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" + CType(Me.CurrentRowItem.Year, String) + "'"
			sSQL += vbNewLine + " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
			sSQL += vbNewLine + " and y.kmdm like rtrim(k.kmdm) + '%'"
			sSQL += vbNewLine + " group by k.kmdm,k.yefx"
			sSQL += vbNewLine + ") a"
			sSQL += vbNewLine + " group by kmdm "
			sSQL += vbNewLine + " order by 1,2"
			' The first period calls TranData with the SQL alone. Later periods pass True as a
			' second argument.
			If i = Me.CurrentRowItem.BegPeriod Then
				If Not Me.CurrentTransfer.TranData(sSQL) Then Return False
			Else
				If Not Me.CurrentTransfer.TranData(sSQL, True) Then Return False
			End If
		Next

		Return True

	End Function
	''' <summary>
	''' Builds a SQL expression that turns an eight-character yyyymmdd field into yyyy-mm-dd. For
	''' example, 20080315 becomes 2008-03-15.
	''' </summary>
	Private Function fn_ToDate(ByVal sField As String) As String
		Return "left(" + sField + ",4) +'-' + substring(" + sField + ",5,2) + '-' + substring(" + sField + ",7,2)"
	End Function
	''' <summary>
	''' Joins the voucher header GL_Pzml, the voucher lines GL_Pznr and the account table GL_Kmxx,
	''' giving one output row per voucher line.
	''' </summary>
	Protected Overrides Function TransferVoucher() As Boolean
		Dim sSQL As String = ""

		sSQL = "SELECT NULL" + Me.AppendColName("Flag")
		sSQL += vbNewLine + "," + Me.fn_ToDate("m.pzrq") + Me.AppendColName("MakeDate")
		sSQL += vbNewLine + ",right(m.kjqj,2)" + Me.AppendColName("IntPeriod")
		' pzh is split after its fourth character. The trimmed first four characters become
		' VchGroup and the left-trimmed remainder becomes GroupNum.
		sSQL += vbNewLine + ",rtrim(left(m.pzh,4))" + Me.AppendColName("VchGroup")
		sSQL += vbNewLine + ",ltrim(right(m.pzh,Len(m.pzh)-4))" + Me.AppendColName("GroupNum")
		sSQL += vbNewLine + ",m.fjzs" + Me.AppendColName("AttachmentCount")
		sSQL += vbNewLine + ",b.kmdm" + Me.AppendColName("AcctCode")
		' These three columns carry no alias, so their meaning comes only from their position.
		' wldm fills one of two slots, depending on whether fzhs contains 3 or 2.
		sSQL += vbNewLine + ",case when k.fzhs like '%3%' then b.wldm else '' end"
		sSQL += vbNewLine + ",b.bmdm"
		sSQL += vbNewLine + ",case when k.fzhs like '%2%' then b.wldm else '' end"
		sSQL += vbNewLine + ",b.xmdm" + Me.AppendColName("ProjCode1")
		sSQL += vbNewLine + ",b.zy" + Me.AppendColName("Summary")
		' Lines marked '借' fill the debit columns and lines marked '贷' fill the credit columns.
		' The opposite side gets 0.
		sSQL += vbNewLine + ",case when b.jdbz='借' then b.je else 0 end" + Me.AppendColName("DebitBal")
		sSQL += vbNewLine + ",case when b.jdbz='贷' then b.je else 0 end" + Me.AppendColName("CreditBal")
		sSQL += vbNewLine + ",case when b.jdbz='借' then b.sl else 0 end" + Me.AppendColName("DebitQty")
		sSQL += vbNewLine + ",case when b.jdbz='贷' then b.sl else 0 end" + Me.AppendColName("CreditQty")
		sSQL += vbNewLine + ",m.sr" + Me.AppendColName("MakeUser")
		sSQL += vbNewLine + " From " + Me.fn_TbName("GL_Pzml m")
		sSQL += vbNewLine + "," + Me.fn_TbName("GL_Pznr b")
		sSQL += vbNewLine + "," + Me.fn_TbName("GL_Kmxx k")
		sSQL += vbNewLine + " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
		sSQL += vbNewLine + " and k.gsdm=m.gsdm and k.kmdm=b.kmdm "
		sSQL += vbNewLine + " and (m.gsdm='' or m.gsdm='_' or m.gsdm='SY1') "
		' The year is padded to four digits and the period to two, so the BETWEEN on kjqj compares
		' fixed-width strings. Period 3 of a year ends in "03", and it sorts correctly against
		' period 12.
		sSQL += vbNewLine + " and (m.kjqj between '" + Format(Me.CurrentRowItem.Year, "0000") + Format(Me.CurrentRowItem.BegPeriod, "00") + "' and '" + Format(Me.CurrentRowItem.Year, "0000") + Format(Me.CurrentRowItem.EndPeriod, "00") + "') "
		' Lines with both a zero amount and a zero quantity are dropped, and so are vouchers whose
		' zt is 0.
		sSQL += vbNewLine + " and (b.je <> 0 or b.sl <> 0)"
		sSQL += vbNewLine + " and m.zt <> 0 "
		sSQL += vbNewLine + " order by m.pzrq,m.pzh,b.flh"

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferICCate() As Boolean
		Dim sSQL As String = ""
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferICType() As Boolean
		Dim sSQL As String = ""


		sSQL = ""
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferICItem() As Boolean
		Dim sSQL As String = ""

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferICStock() As Boolean
		Dim sSQL As String = ""

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferICBussType() As Boolean
		Dim sSQL As String = ""
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function


	Protected Overrides Function TransferICBal() As Boolean
		Dim sSQL As String = ""
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferICList() As Boolean
		Dim sSQL As String = ""

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferIC_Buy() As Boolean
		Dim sSQL As String = ""
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferIC_Sale() As Boolean
		Dim sSQL As String
		sSQL = ""
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferWage() As Boolean
		Dim sSQL As String

		sSQL = ""
		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	''' <summary>
	''' Every category is sent as a top-level detail with no parent, and only rows with an empty
	''' gsdm are included.
	''' </summary>
	Protected Overrides Function TransferFA_Cate() As Boolean
		Dim sSQL As String

		'Cate
		sSQL = "select lbdm" + Me.AppendColName("FACode")
		sSQL += vbNewLine + ",lbmc" + Me.AppendColName("FAName")
		sSQL += vbNewLine + ",''" + Me.AppendColName("FAParent")
		sSQL += vbNewLine + ",1" + Me.AppendColName("FALevel")
		sSQL += vbNewLine + ",1" + Me.AppendColName("FAIsDetail")
		sSQL += vbNewLine + " from " + Me.fn_TbName("FA_Gdlb")
		sSQL += vbNewLine + " where gsdm=''"
		sSQL += vbNewLine + " order by 1"

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	Protected Overrides Function TransferFA_Card() As Boolean
		Dim sSQL As String

		'kp
		sSQL = "select c.lbdm" + Me.AppendColName("FACate")
		sSQL += vbNewLine + ",c.kpbh" + Me.AppendColName("FACardNO")
		sSQL += vbNewLine + ",c.gddm" + Me.AppendColName("FACode")
		sSQL += vbNewLine + ",c.gdmc" + Me.AppendColName("FAName")
		sSQL += vbNewLine + ",c.gdgg" + Me.AppendColName("FAModel")
		sSQL += vbNewLine + ",''" + Me.AppendColName("FAUnit")
		sSQL += vbNewLine + ",c.gdsl" + Me.AppendColName("FAQty")
		sSQL += vbNewLine + "," + Me.fn_ToDate("c.ksrq") + Me.AppendColName("FADate")
		sSQL += vbNewLine + ",z.zjffmc " + Me.AppendColName("FADeprMethod")
		' The yjnx value is multiplied by 12 before it goes out as FAYear.
		sSQL += vbNewLine + ",c.yjnx*12" + Me.AppendColName("FAYear")
		sSQL += vbNewLine + ",c.yz" + Me.AppendColName("FAOrgValue")
		sSQL += vbNewLine + ",c.ljzj" + Me.AppendColName("FASumDepr")
		sSQL += vbNewLine + ",c.jczl" + Me.AppendColName("FARate")
		sSQL += vbNewLine + " from " + Me.fn_TbName("FA_kp c")
		sSQL += vbNewLine + "," + Me.fn_TbName("FA_Zjff z")
		' The inner join to FA_Zjff drops any card whose zjff has no matching method row for the
		' same gsdm.
		sSQL += vbNewLine + " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
		sSQL += vbNewLine + " and c.gsdm='' "
		sSQL += vbNewLine + " order by 1,2"

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
	''' <summary>
	''' Builds one SELECT per period and joins them with UNION ALL. The periods run from BegPeriod
	''' to EndPeriod, capped at 12 because the depreciation columns are numbered per period.
	''' </summary>
	Protected Overrides Function TransferFA_Depreciation() As Boolean
		Dim sSQL As String = ""
		Dim iMaxPeriod As Integer = 0

		sSQL = ""
		If Me.CurrentRowItem.EndPeriod > 12 Then
			iMaxPeriod = 12
		Else
			iMaxPeriod = Me.CurrentRowItem.EndPeriod
		End If
		For i As Integer = Me.CurrentRowItem.BegPeriod To iMaxPeriod
			' A separator is written only once the text is non-empty, so the first SELECT has no
			' leading UNION ALL.
			If sSQL <> "" Then sSQL += vbNewLine + vbNewLine + " union all"
			sSQL += vbNewLine + " select " + CType(i, String) + Me.AppendColName("FAPeriod")
			' The scalar subquery takes jsrq from PubKjqj for this year and period, formatted by
			' fn_ToDate, as the FADate for every row of that period.
			sSQL += vbNewLine + ",(select " + Me.fn_ToDate("jsrq")
			sSQL += vbNewLine + " from " + Me.fn_TbName("PubKjqj")
			sSQL += vbNewLine + " where kjnd ='" + CType(Me.CurrentRowItem.Year, String) + "'"
			sSQL += vbNewLine + " and kjqjxh =" + CType(i, String)
			sSQL += vbNewLine + ")" + Me.AppendColName("FADate")
			sSQL += vbNewLine + ",k.kpbh" + Me.AppendColName("FACardNo")
			sSQL += vbNewLine + ",k.yz" + Me.AppendColName("FABegOrgValue")
			' The column names are built from the two-digit period. Period 3 reads ZJL03 and ZJ03,
			' and the filter below keeps only cards whose zj03 is non-zero.
			sSQL += vbNewLine + ",z.ZJL" + Format(i, "00") + Me.AppendColName("FACurRate")
			sSQL += vbNewLine + ",z.ZJ" + Format(i, "00") + Me.AppendColName("FACurDepr")
			sSQL += vbNewLine + ",''" + Me.AppendColName("FAGroup")
			sSQL += vbNewLine + ",''" + Me.AppendColName("FAGroupNum")
			sSQL += vbNewLine + " from " + Me.fn_TbName("FA_Zjfp z")
			sSQL += vbNewLine + "," + Me.fn_TbName("FA_kp k")
			sSQL += vbNewLine + " where z.gsdm=k.gsdm and z.gddm=k.gddm"
			sSQL += vbNewLine + " and z.gsdm='' "
			sSQL += vbNewLine + " and z.zj" + Format(i, "00") + " <> 0 "
		Next
		' The ORDER BY is added once, after the loop, so it sorts the whole union by period and
		' then by card number.
		sSQL += vbNewLine + vbNewLine + " order by 1,3"

		Return Me.CurrentTransfer.TranData(sSQL)
	End Function
End Class
