' Reads an accounting data set stored as DBF files over OLE DB and turns its ledger data into SQL
' strings for the collector it inherits from. The data location comes from a search parameter, a
' desktop shortcut or an uninstall entry, and ends up in ConnectParamter.DataBase as a path to
' CS.DBF. GetAccounts opens a connection on that folder and builds one row item per account set,
' each with its own connection. Each Transfer method builds a query against year-suffixed tables
' through FormatTbName and passes it to CurrentTransfer.TranData, so they depend on
' CurrentRowItem's Year, BegPeriod and EndPeriod being set first.
Imports System.IO
Imports Core
Imports Std
Imports Extend
Public Class UF6XDBF
	Inherits Std.LibFinCollect
	Protected Overrides Sub Initial()
		' Registers the OLE DB provider, the two search filters and the checker lists; the string
		' passed with each general-ledger checker is a table stem that the queries below also pass
		' to FormatTbName.
		With CurrentMainConfig
			.DataBaseType = DataProvider.DbCate.oleDb
			.ConnectParamter.SearchFilters.Add(New SearchFilter("帐套文件", "CS.DBF", False))
			.ConnectParamter.SearchFilters.Add(New SearchFilter("存放路径", "", True))

			.CheckService.GLChecker.Add(New Checker(104, "za"))
			.CheckService.GLChecker.Add(New Checker(105, "za"))
			.CheckService.GLChecker.Add(New Checker(105, "zb"))
			.CheckService.GLChecker.Add(New Checker(105, "sb"))
			.CheckService.GLChecker.Add(New Checker(105, "bb"))

			.CheckService.GLChecker.Add(New Checker(110, "za"))
			.CheckService.GLChecker.Add(New Checker(110, "zb"))
			.CheckService.GLChecker.Add(New Checker(110, "sb"))

			.CheckService.GLChecker.Add(New Checker(101, ""))

			.CheckService.GLChecker.Add(New Checker(108, "MB"))

			.CheckService.GLChecker.Add(New Checker(109, "za"))

			.CheckService.GLChecker.Add(New Checker(106, "zh"))
			.CheckService.GLChecker.Add(New Checker(106, "zl"))


			'存货账数据
			.CheckService.ICChecker.Add(New Checker(206, ""))
			.CheckService.ICChecker.Add(New Checker(204, ""))
			.CheckService.ICChecker.Add(New Checker(209, ""))
			.CheckService.ICChecker.Add(New Checker(201, ""))
			.CheckService.ICChecker.Add(New Checker(203, ""))
			.CheckService.ICChecker.Add(New Checker(207, ""))
			.CheckService.ICChecker.Add(New Checker(210, ""))
			.CheckService.ICChecker.Add(New Checker(205, ""))
			.CheckService.ICChecker.Add(New Checker(202, ""))
			'固定资产数据
			.CheckService.FAChecker.Add(New Checker(404, ""))
			.CheckService.FAChecker.Add(New Checker(401, ""))
			.CheckService.FAChecker.Add(New Checker(406, ""))
			'工资数据
			.CheckService.WageChecker.Add(New Checker(301, ""))

		End With
	End Sub

	''' <summary>
	''' Uses the search parameter as the folder, or else the parent folder of the desktop shortcut's
	''' target; for example "D:\acct" becomes "D:\acct\CS.DBF" in DataBase. It returns False only
	''' when both sources give an empty string.
	''' </summary>
	Protected Overrides Function AutoGet() As Boolean
		Dim re As Boolean = False
		With Me.CurrentSearchResult

			Dim folder As String = .Parameter
			If folder = "" Then '从提供的链接提取路径
				folder = FileOperator.GetParentPath(FileOperator.GetShortcutPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "用友会计软件.lnk")))

			End If
			If folder = "" Then
				Return False
			Else

				folder &= "\CS.DBF"
				Me.CurrentMainConfig.ConnectParamter.DataBase = folder
				Return True
			End If
		End With
		Return re
	End Function
	''' <summary>
	''' Concatenates the two paths returned for the first uninstall entry matching the wildcard
	''' pattern; when none is found the list comes back empty, not Nothing.
	''' </summary>
	Protected Overrides Function InstallResults() As List(Of SearchParameter)
		Dim re As List(Of SearchParameter) = Nothing
		With Me.CurrentSearchResult
			Dim pth1 As String = ""
			Dim pth2 As String = ""
			Dim ls As New List(Of SearchParameter)
			Common.GetUninstall("*用友会计软件*", pth1, pth2, Nothing)
			If pth1 <> "" Then
				pth1 &= pth2
				ls.Add(New SearchParameter(pth1, ""))
			End If

			re = ls

		End With
		Return re
	End Function
	Protected Overrides Function GetAccounts() As List(Of FinRowItem)
		Dim re As List(Of FinRowItem) = Nothing
		Dim DT As DataTable
		Dim strSql As String = ""
		Dim dr As FinRowItem
		Dim ls_yy As New List(Of FinRowItem)

		' With no DataBase set, Exit Function returns Nothing because re is never assigned.
		If Common.CheckEmpty(Me.CurrentMainConfig.ConnectParamter.DataBase) Then Exit Function
		' The main connection is built on the folder that holds CS.DBF, not on the file, so the
		' query below can name the CS table directly.
		Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.From, FileOperator.GetParentPath(Me.CurrentMainConfig.ConnectParamter.DataBase))
		If Me.AccountLoadCate = StdEnum.LoadCate.brief Then

			strSql = "select 帐套号"
			strSql &= vbCrLf & ",核算单位"

			' Builds each account set's folder in SQL: quotes in the path are doubled to keep the
			' literal valid, and parent "D:\acct" with code "001" gives "D:\acct\ZT001".
			strSql &= vbCrLf & ",'" & Replace(FileOperator.GetParentPath(Me.CurrentMainConfig.ConnectParamter.DataBase), "'", "''") & "\ZT' + 帐套号"
			strSql &= vbCrLf & " from CS order by 1"
			Me.CurrentMainConfig.MainConn.CommandText = strSql
			DT = Me.CurrentMainConfig.MainConn.GetDataTable

			If Common.CheckEmpty(DT) Then Exit Function

			For i As Integer = 0 To DT.Rows.Count - 1
				dr = New FinRowItem
				dr.Code = Common.FormatValue(DT.Rows.Item(i).Item(0), Enums.iDataFormat.Text, Nothing, -1)
				dr.Name = Common.FormatValue(DT.Rows.Item(i).Item(1), Enums.iDataFormat.Text, Nothing, -1)
				' The third column, that folder path, becomes the connection source for this
				' account set.
				dr.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.From, Common.FormatValue(DT.Rows.Item(i).Item(2), Enums.iDataFormat.Text, Nothing, -1))
				ls_yy.Add(dr)
			Next


		Else	'如果是完全模式的话只有一个账套
			' In full mode the row item uses the DataBase path itself as its connection source and
			' the file name without extension as its name.
			dr = New FinRowItem
			dr.Code = ""
			dr.Name = FileOperator.GetFileNameWOExt(Me.CurrentMainConfig.ConnectParamter.DataBase)
			dr.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.From, Me.CurrentMainConfig.ConnectParamter.DataBase)
			ls_yy.Add(dr)
		End If
		

		re = ls_yy

		Return re
	End Function

	Protected Overrides Function GetCompanyName() As String
		Return ""
	End Function

	Protected Overrides Function GetYears() As List(Of Integer)
		Dim re As List(Of Integer) = Nothing
		Dim lastYear As Integer
		Dim firstYear As Integer
		Dim ls_yy As New List(Of Integer)
		' Probes four-digit year subfolders from twenty years before to twenty years after the
		' current year and returns the whole range between the first and last found, so folders
		' for years Y and Y+3 alone yield Y, Y+1, Y+2 and Y+3; no folder gives an empty list.
		Dim folder As String = Me.CurrentRowItem.ItemConn.ConnectStringModel.DataBase
		For i = Now.Year - 20 To Now.Year + 20
			Dim fd = folder & "\" & Format(i, "0000")
			If Directory.Exists(fd) Then
				If firstYear = 0 Then firstYear = i
				lastYear = i
			End If
		Next
		If firstYear <> 0 Then
			For i = firstYear To lastYear
				ls_yy.Add(i)
			Next
		End If
		re = ls_yy
		Return re
	End Function

	Protected Overrides Function GetPeriods() As List(Of Integer)
		Return Nothing
	End Function
	Protected Overrides Function TransferDefine() As Boolean
		Return CurrentTransfer.TranData(Me.GetDefineData)
	End Function

	Protected Overrides Function TransferPeriod() As Boolean
		Dim re As Boolean = False

		re = CurrentTransfer.TranData(Me.GetPeriodSQL(Enums.ePeriodType.Month, 0))


		Return re
	End Function
	Private Function FormatTbName(ByVal s As String) As String
		' Appends the last two digits of the row item's year and brackets the result, so "za" with
		' a year ending in 08 becomes "[za08]".
		Return "[" & s & Format(CurrentRowItem.Year Mod 100, "00") & "]"
	End Function
	Protected Overrides Function TransferProject() As Boolean
		Dim strSQL As String = ""


		' Every project gets the fixed type code 'B', with its code and name both taken from the
		' 往来单位 column of the MB table, as a single-level detail item.
		strSQL = "SELECT 'B'" & Me.AppendColName("ProjTypeCode")
		strSQL &= vbCrLf & ",往来单位" & Me.AppendColName("ProjCode")
		strSQL &= vbCrLf & ",往来单位" & Me.AppendColName("ProjName")
		strSQL &= vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
		strSQL &= vbCrLf & ",1" & Me.AppendColName("ProjLevel")
		strSQL &= vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
		strSQL &= vbCrLf & " FROM " & FormatTbName("MB")
		strSQL &= vbCrLf & " order by 1,2"

		Return CurrentTransfer.TranData(strSQL)
	End Function

	Protected Overrides Function TransferProjectType() As Boolean
		Dim strSQL As String = ""


		' All selected values are constants, so DISTINCT collapses the table to one 'B' type row,
		' or to none if the table is empty.
		strSQL = "SELECT distinct 'B'" & Me.AppendColName("ProjTypeCode")
		strSQL &= vbCrLf & ",'往来单位'" & Me.AppendColName("ProjTypeName")
		strSQL &= vbCrLf & " FROM " & FormatTbName("za")
		strSQL &= vbCrLf & " ORDER BY 1"


		Return CurrentTransfer.TranData(strSQL)
	End Function

	Protected Overrides Function TransferAccount() As Boolean
		Dim strSQL As String = ""

		strSQL = "SELECT 科目编码" & Me.AppendColName("AcctCode")
		strSQL &= vbCrLf & ",科目名称" & Me.AppendColName("AcctName")
		' Nested iif maps 中性 to categories 1 to 5 in the order 资产, 负债, 权益, 成本, 损益, with any other
		' value giving 6; 类型 '来源' gives direction -1.
		strSQL &= vbCrLf & ",iif(中性='资产',1"
		strSQL &= vbCrLf & ",iif(中性='负债',2"
		strSQL &= vbCrLf & ",iif(中性='权益',3"
		strSQL &= vbCrLf & ",iif(中性='成本',4"
		strSQL &= vbCrLf & ",iif(中性='损益',5"
		strSQL &= vbCrLf & ",6)))))" & Me.AppendColName("AcctCate")
		strSQL &= vbCrLf & ",iif(类型='来源',-1,1)" & Me.AppendColName("AcctDC")

		' Accounts whose 帐类 is 'B' get one project dimension of type 'B', the same code that
		' TransferProjectType and TransferProject emit.
		strSQL &= vbCrLf & ",iif(帐类='B',1,0)" & Me.AppendColName("AcctProjCount")
		strSQL &= vbCrLf & ",iif(帐类='B','B','')" & Me.AppendColName("AcctProjTypeCode1")

		strSQL &= vbCrLf & " FROM " & FormatTbName("za")
		strSQL &= vbCrLf & " Order By 1 "

		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferBalance() As Boolean
		Dim strSQL As String = ""

		strSQL = "SELECT  k.科目编码 " & Me.AppendColName("AcctCode")
		strSQL &= vbCrLf & ",'' " & Me.AppendColName("ProjCode1")
		' The opening balance at BegPeriod is 年初 plus debit minus credit for each earlier month;
		' for BegPeriod 3 this is 年初 + (0 + 借01 - 贷01 + 借02 - 贷02), and for BegPeriod 1 just 年初 +
		' (0). The sum is negated for '来源' accounts.
		strSQL &= vbCrLf & ",b.年初 + (0 "
		For i = 1 To CurrentRowItem.BegPeriod - 1
			strSQL &= vbCrLf & " + b.借" & Format(i, "00") & " - b.贷" & Format(i, "00")
		Next
		strSQL &= vbCrLf & ") * iif(k.类型='来源', -1,1)" & Me.AppendColName("BegBal")

		strSQL &= vbCrLf & ",s.年初 + (0 "
		For i = 1 To CurrentRowItem.BegPeriod - 1
			strSQL &= vbCrLf & " + s.借" & Format(i, "00") & " - s.贷" & Format(i, "00")
		Next
		strSQL &= vbCrLf & ") * iif(k.类型='来源', -1,1)" & Me.AppendColName("BegQty")
		strSQL &= vbCrLf & " FROM (" & FormatTbName("za") & " k"
		strSQL &= vbCrLf & " left join " & FormatTbName("zb") & " b on b.科目编码=k.科目编码"
		strSQL &= vbCrLf & ")left join " & FormatTbName("sb") & " s on s.科目编码=k.科目编码"
		' The second branch adds one row per account and 往来 value, summed from the bb table and
		' joined to the account table only to get 类型 for the sign; its quantity is always 0, and
		' its columns take their names from the first branch.
		strSQL &= vbCrLf & " union all"
		strSQL &= vbCrLf & " SELECT  b.科目编码 "
		strSQL &= vbCrLf & ",b.往来 "
		strSQL &= vbCrLf & ",sum(b.年初 + (0 "
		For i = 1 To CurrentRowItem.BegPeriod - 1
			strSQL &= vbCrLf & " + b.借" & Format(i, "00") & " - b.贷" & Format(i, "00")
		Next
		strSQL &= vbCrLf & ") * iif(类型='来源', -1,1))"
		strSQL &= vbCrLf & ",0"

		strSQL &= vbCrLf & " FROM " & FormatTbName("bb") & " b"
		strSQL &= vbCrLf & " inner join " & FormatTbName("za") & " k on b.科目编码=k.科目编码"
		strSQL &= vbCrLf & " group by  b.科目编码,b.往来"
		strSQL &= vbCrLf & " Order by 1,2"

		Return CurrentTransfer.TranData(strSQL)
	End Function
	Protected Overrides Function TransferBalanceFull() As Boolean
		Dim strSQL As String = ""
		' Sends one query per period; period i gets an opening balance from months 1 to i-1 plus
		' that month's own debit and credit amounts and quantities, using the same sign rule as
		' TransferBalance.
		For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

			strSQL = "SELECT  k.科目编码 " & Me.AppendColName("Code")
			strSQL &= vbCrLf & "," & i & Me.AppendColName("IntPeriod")
			strSQL &= vbCrLf & ",b.年初 + (0 "
			For j = 1 To i - 1
				strSQL &= vbCrLf & " + b.借" & Format(j, "00") & " - b.贷" & Format(j, "00")
			Next
			strSQL &= vbCrLf & ") * iif(k.类型='来源', -1,1)" & Me.AppendColName("BegBal")

			strSQL &= vbCrLf & ",s.年初 + (0 "
			For j = 1 To i - 1
				strSQL &= vbCrLf & " + s.借" & Format(j, "00") & " - s.贷" & Format(j, "00")
			Next
			strSQL &= vbCrLf & ") * iif(k.类型='来源', -1,1)" & Me.AppendColName("BegQty")

			strSQL &= vbCrLf & ",b.借" & Format(i, "00") & Me.AppendColName("DebitBal")
			strSQL &= vbCrLf & ",b.贷" & Format(i, "00") & Me.AppendColName("CreditBal")

			strSQL &= vbCrLf & ",s.借" & Format(i, "00") & Me.AppendColName("DebitQty")
			strSQL &= vbCrLf & ",s.贷" & Format(i, "00") & Me.AppendColName("CreditQty")

			strSQL &= vbCrLf & " FROM (" & FormatTbName("za") & " k"
			strSQL &= vbCrLf & " left join " & FormatTbName("zb") & " b on b.科目编码=k.科目编码"
			strSQL &= vbCrLf & ")left join " & FormatTbName("sb") & " s on s.科目编码=k.科目编码"

			strSQL &= vbCrLf & " ORDER BY 1,2"

			' The second argument is False only for the first period. The loop stops and returns
			' False at the first period whose transfer fails.
			If Not Me.CurrentTransfer.TranData(strSQL, (i <> CurrentRowItem.BegPeriod)) Then Return False
		Next

		Return True
	End Function
	Protected Overrides Function TransferVoucher() As Boolean
		Dim strSQL As String = ""

		strSQL = " SELECT NULL" & Me.AppendColName("Flag")
		' The date is assembled as text from the year, 月 and 日 columns, joined with '-'.
		strSQL &= vbCrLf & ",'" & CurrentRowItem.Year & "' + '-' +p.月+ '-'+p.日" & Me.AppendColName("MakeDate")
		strSQL &= vbCrLf & ",p.期间" & Me.AppendColName("IntPeriod")

		strSQL &= vbCrLf & ",t.类别名" & Me.AppendColName("VchGroup")
		strSQL &= vbCrLf & ",p.凭证号" & Me.AppendColName("GroupNum")
		strSQL &= vbCrLf & ",p.单据" & Me.AppendColName("AttachmentCount")

		strSQL &= vbCrLf & ",p.科目编码" & Me.AppendColName("AcctCode")
		strSQL &= vbCrLf & ",p.往来" & Me.AppendColName("ProjCode1")

		strSQL &= vbCrLf & ",p.摘要" & Me.AppendColName("Summary")
		' A true 方向 sends the amount and quantity to the credit columns, and False sends them to
		' the debit columns.
		strSQL &= vbCrLf & ",iif(p.方向,0,p.金额)" & Me.AppendColName("DebitBal")
		strSQL &= vbCrLf & ",iif(p.方向,p.金额,0)" & Me.AppendColName("CreditBal")

		strSQL &= vbCrLf & ",iif(p.方向,0,p.数量)" & Me.AppendColName("DebitQty")
		strSQL &= vbCrLf & ",iif(p.方向,p.数量,0)" & Me.AppendColName("CreditQty")

		strSQL &= vbCrLf & ",p.制单" & Me.AppendColName("MakeUser")
		strSQL &= vbCrLf & ",p.行号"

		' The alias follows the closing bracket directly, as in "[zh08]p", which the bracketed
		' name keeps unambiguous.
		strSQL &= vbCrLf & " FROM " & FormatTbName("zh") & "p"
		strSQL &= vbCrLf & " left join " & FormatTbName("zl") & "t on p.类别 = t.类别"

		' Months are compared as zero-padded text, so BegPeriod 1 and EndPeriod 12 give between
		' '01' and '12', which orders correctly only because both sides have two digits.
		strSQL &= vbCrLf & " WHERE p.月 between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "'"
		' Column 15 is 行号, so lines sort by date, voucher group, voucher number and then line
		' number.
		strSQL &= vbCrLf & " order by 2,4,5,15"


		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferICCate() As Boolean
		Dim strSQL As String = ""


		Return CurrentTransfer.TranData(strSQL)


	End Function

	Protected Overrides Function TransferICType() As Boolean
		Dim strSQL As String = ""

		strSQL = ""
		Return CurrentTransfer.TranData(strSQL)
	End Function

	Protected Overrides Function TransferICItem() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)
	End Function

	Protected Overrides Function TransferICStock() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)
	End Function

	Protected Overrides Function TransferICBussType() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferICBal() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)
	End Function

	Protected Overrides Function TransferICList() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferIC_Buy() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferIC_Sale() As Boolean
		Dim strSQL As String = ""
		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferWage() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferFA_Cate() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)

	End Function

	Protected Overrides Function TransferFA_Card() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)
	End Function

	Protected Overrides Function TransferFA_Depreciation() As Boolean
		Dim strSQL As String = ""

		Return CurrentTransfer.TranData(strSQL)


	End Function
End Class
