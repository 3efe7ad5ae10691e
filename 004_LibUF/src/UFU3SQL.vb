' Reads one SQL Server accounting database and feeds its ledger, inventory, fixed-asset and wage
' data into the shared LibFinCollect pipeline. Initial fixes the database kind and registers table
' checkers. InstallResults, GetAccounts, GetYears and GetPeriods build the choices for a run.
' GetAccounts creates the per-account ItemConn that most later queries use. Each Transfer method
' then builds one SQL text from CurrentRowItem (Year, BegPeriod, EndPeriod, ExpPara) and hands it
' to CurrentTransfer.TranData. Project type codes ('S', 'C', 'D', 'P', 'I' plus a class) and the
' '######' transfer type are shared between methods, so they have to stay aligned across queries.
Imports System.Data.SqlClient
Imports Core
Imports Core.Enums
Imports Std
Public Class UFU3SQL
    Inherits LibFinCollect

    Protected Overrides Sub Initial()
        ' SQLOperator.GetSQLCase and GetParentCode later receive DataBaseType to produce their SQL
        ' fragments, so it must be set before any Transfer method builds its text.
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.MS_SQL
        ' Each non-empty table name registered in the ledger list is read by the ledger queries
        ' below: Code, GL_accsum, GL_accass, GL_accvouch and the project tables. A table renamed
        ' in a query should be renamed here too.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "code"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_accsum"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "Code"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "code"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_accass"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_accsum"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "Code"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "Vendor"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "Customer"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "Department"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "Person"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "fItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "Vendor"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "Customer"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "Department"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "Person"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "fItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_accvouch"))
        ' The inventory list names the tables that the inventory queries read, including both
        ' RdRecord forms and the header/detail pairs of the purchase, sale and transfer vouchers.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "IA_Summary"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "Rd_Style"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "RdRecord"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "TransVouch"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "PurBillVouch"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "PurBillVouchs"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "Ap_VouchType"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "Inventory"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "Vendor"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "InventoryClass"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "Inventory"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "RdRecord"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "RdRecords"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "Vendor"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "Customer"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "TransVouch"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "TransVouchs"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "SaleBillVouch"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "SaleBillVouchs"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "Ap_VouchType"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "Inventory"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "Customer"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "Warehouse"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))
        ' Every fixed-asset table registered here is one that TransferFA_Cate, TransferFA_Card or
        ' TransferFA_Depreciation reads.
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "fa_Cards"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "fa_Depreciations"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "fa_AssetTypes"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "fa_Cards"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "fa_AssetTypes"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "fa_DeprTransactions"))
        ' These are the wage tables joined by TransferWage, including WA_GZtblset, which supplies
        ' both the item-id list and the item names.
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "WA_GZItem"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "WA_GZtblset"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "WA_GZItem"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "WA_GZData"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "WA_psn"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "WA_grade"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "WA_account"))

    End Sub
    Protected Overrides Function AutoGet() As Boolean
        '自动取数
        Return False
    End Function
    '获取方案
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim FunctionReturnValue As List(Of SearchParameter) = Nothing
        '******************************

        '    返回方案
        'Connstr链接代码ID,@, 特别指出的数据库类型@,备注(暂时不用)
        '******************************
        Dim strConndef As String = ""
        Dim retList As New List(Of SearchParameter)
        Dim sTxt As String
        Dim tSvrCode As String

        ' Each subkey under the branch is probed for its install configuration value. The loop
        ' stops at the first match, so at most one SearchParameter is returned, and an empty list
        ' is returned when no subkey matches.
        Dim strKeys() As String = Core.RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\UfSoft\UF2000")
        For i As Integer = 0 To strKeys.Length - 1
            sTxt = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\UfSoft\UF2000\" & strKeys(i) & "\Install\CurrentInst", "UFOCONFIGFILE")
            ' Like with stars on both sides is a substring test. It is case-sensitive under the
            ' default binary comparison, so only the exact casing matches.
            If sTxt Like "*Aisino*" Then
                sTxt = "航天信息Aisino  U3"
                ' The server name for the matched installation is read from a sibling key of the
                ' same subkey and becomes the connection value of the returned parameter.
                tSvrCode = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\UfSoft\UF2000\" & strKeys(i) & "\Login\DP", "Server")
                retList.Add(New SearchParameter(sTxt, tSvrCode))
                Exit For
            End If
        Next
        FunctionReturnValue = retList


        Return FunctionReturnValue
    End Function
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)

        Dim FunctionReturnValue As List(Of FinRowItem) = Nothing
        '获取账表

        '******************************

        '    返回账套目录集合
        'iCateID,@,DataSourceID,@,DBName,@,ShowName,@,备注(暂时不用)
        '******************************
        Dim strConndef As String = ""
        Dim retList As New List(Of FinRowItem)
        Dim sqlText As String = ""
        Dim dRow As FinRowItem

        ' Derives a new main provider from the current one, passing the system database name. The
        ' same CreateProviderFrom call with a per-row value builds each account set's ItemConn
        ' below.
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.FromProvider, Common.FormatValue("UFSystem"))
        ' Two catalog layouts are supported. FromSelf reads account rows from UA_Account on the
        ' main connection. The other mode asks SQLOperator.GetDataBases about ACCINFORMATION and
        ' reads code, name and connection value from columns 0, 1 and 2.
        If Me.AccountLoadCate = StdEnum.LoadCate.FromSelf Then
            sqlText = "SELECT cAcc_ID"
            sqlText &= vbCrLf & ",cAcc_ID+'|'+cacc_Name"
            sqlText &= vbCrLf & ",cacc_Name "
            sqlText &= vbCrLf & ",cAcc_Path "
            sqlText &= vbCrLf & " from UA_Account "
            ' The comparison with an empty string also drops NULL ids, because a comparison with
            ' NULL never evaluates to true. ORDER BY 1 returns the accounts sorted by id.
            sqlText &= vbCrLf & " WHERE cAcc_ID<>''"
            sqlText &= vbCrLf & " ORDER BY 1"
            Me.CurrentMainConfig.MainConn.CommandText = sqlText
            Dim zTDt As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable
            ' An empty catalog makes the method return Nothing rather than an empty list, so
            ' callers must handle Nothing.
            If Common.CheckEmpty(zTDt) Then
                Return FunctionReturnValue
            End If

            For i As Integer = 0 To zTDt.Rows.Count - 1
                dRow = New FinRowItem
                ' Columns 0, 2 and 3 are read here: id, plain name and the path that is handed to
                ' CreateProviderFrom as this account's connection value.
                dRow.Code = Common.FormatValue(zTDt.Rows(i)(0))
                dRow.Name = Common.FormatValue(zTDt.Rows(i)(2))
                dRow.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.FromProvider, Common.FormatValue(zTDt.Rows(i)(3)))
                retList.Add(dRow)
            Next
        Else
            Dim zTDt As DataTable = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "ACCINFORMATION")

            ' This branch has no empty check. A result with zero rows simply produces an empty
            ' list.
            For i As Integer = 0 To zTDt.Rows.Count - 1
                dRow = New FinRowItem
                dRow.Code = Common.FormatValue(zTDt.Rows(i)(0))
                dRow.Name = Common.FormatValue(zTDt.Rows(i)(1))
                dRow.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.FromProvider, Common.FormatValue(zTDt.Rows(i)(2)))
                retList.Add(dRow)
            Next
        End If
        FunctionReturnValue = retList


        Return FunctionReturnValue
    End Function

    Protected Overrides Function GetCompanyName() As String
        Dim FunctionReturnValue As String = ""
        '******************************

        '返回单位名称
        '******************************

        Return FunctionReturnValue
    End Function
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim FunctionReturnValue As List(Of Integer) = Nothing

        '******************************

        '    返回年份列表
        '******************************
        Dim PBYEAR As Integer, PEYEAR As Integer
        Dim retList As New List(Of Integer)
        Dim sqlText As String

        ' FromSelf takes the year range from UA_Period on the main connection. The other mode
        ' derives it from voucher dates in GL_accvouch on the account's own connection.
        If Me.AccountLoadCate = StdEnum.LoadCate.FromSelf Then
            sqlText = "select distinct min(iYear),max(iYear) "
            sqlText &= vbCrLf & " from UA_Period "
            ' An aggregate without GROUP BY always yields exactly one row, so Rows(0) below exists
            ' even when the account has no periods. In that case both values are NULL and
            ' FormatValue decides what they become.
            sqlText &= vbCrLf & " where cAcc_ID='" & Common.FormatValue(CurrentRowItem.Code, iDataFormat.iNumeric) & "'"
            Me.CurrentMainConfig.MainConn.CommandText = sqlText
            Dim oTb As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable
            PBYEAR = Common.FormatValue(oTb.Rows(0)(0), iDataFormat.iNumeric)
            PEYEAR = Common.FormatValue(oTb.Rows(0)(1), iDataFormat.iNumeric)
        Else
            sqlText = "select distinct year(min(dbill_date)),year(max(dbill_date)) "
            sqlText &= vbCrLf & " from GL_accvouch "
            sqlText &= vbCrLf & " Order by 1"
            CurrentRowItem.ItemConn.CommandText = sqlText
            Dim oTb As DataTable = CurrentRowItem.ItemConn.GetDataTable
            ' MIN over an empty table returns NULL, so a ledger with no vouchers takes the
            ' fallback. If the current year is Y, the list runs from Y-20 through Y, which is 21
            ' entries.
            If Common.CheckEmpty(oTb) OrElse IsDBNull(oTb.Rows(0)(0)) Then
                PBYEAR = Year(Now) - 20
                PEYEAR = Year(Now)
            Else
                PBYEAR = Common.FormatValue(oTb.Rows(0)(0), iDataFormat.iNumeric)
                PEYEAR = Common.FormatValue(oTb.Rows(0)(1), iDataFormat.iNumeric)
            End If
        End If
        ' The range is inclusive on both ends. Equal bounds give a single year, and a begin year
        ' after the end year gives an empty list.
        For i As Integer = PBYEAR To PEYEAR
            retList.Add(i)
        Next
        Return retList
    End Function

    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim FunctionReturnValue As List(Of Integer) = Nothing
        '******************************

        '    返回期间列表
        '******************************
        Dim retList As New List(Of Integer)
        Dim i As Integer

        ' FromSelf returns the stored period ids for the account and BegYear, starting at
        ' BegPeriod. For example, BegPeriod 3 keeps ids 3 and above. The other mode always offers
        ' the fixed months 1 to 12.
        If Me.AccountLoadCate = StdEnum.LoadCate.FromSelf Then
            Dim sqlText As String
            sqlText = "Select iID"
            sqlText &= vbCrLf & " From UA_Period"
            sqlText &= vbCrLf & " Where cAcc_id='" & Common.FormatValue(CurrentRowItem.Code, iDataFormat.iNumeric) & "'"
            sqlText &= vbCrLf & " and iYear=" & CurrentRowItem.BegYear
            sqlText &= vbCrLf & " and iID>=" & CurrentRowItem.BegPeriod
            Me.CurrentMainConfig.MainConn.CommandText = sqlText
            Dim oTb = Me.CurrentMainConfig.MainConn.GetDataTable
            ' As in GetAccounts, no matching periods returns Nothing instead of an empty list.
            If Common.CheckEmpty(oTb) Then Return FunctionReturnValue
            retList = New List(Of Integer)
            For i = 0 To oTb.Rows.Count - 1
                retList.Add(oTb.Rows(i).Item(0))
            Next

        Else
            retList = New List(Of Integer)
            For i = 1 To 12
                retList.Add(i)
            Next

        End If
        Return retList
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        '转换基础定义
        Return Me.CurrentTransfer.TranData(Me.GetDefineData)

    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        ' The period SQL comes from the base class's GetPeriodSQL with the standard period type.
        ' Only its result is passed on.
        TransferPeriod = Me.CurrentTransfer.TranData(Me.GetPeriodSQL(ePeriodType.Standard, 0))
    End Function

    ''' <summary>
    ''' Returns the cValue stored in AccInformation for a system id and option name, or an empty
    ''' string when none is found. It overwrites ItemConn.CommandText, so it must not run between
    ''' another command being set on ItemConn and that command being executed.
    ''' </summary>
    Private Function OnGetU8Option(ByVal sCategory As String, ByVal sKey As String) As String
        OnGetU8Option = ""

        Dim sqlText As String
        sqlText = "Select cValue "
        sqlText &= vbCrLf & " from AccInformation"
        sqlText &= vbCrLf & " where cSysID='" & sCategory & "'"
        sqlText &= vbCrLf & " and cName='" & sKey & "'"

        CurrentRowItem.ItemConn.CommandText = sqlText

        ' GetValue returns the single value of the command, and the result goes through ToString
        ' and then FormatValue before the empty test.
        Dim sCode As String = Common.FormatValue((CurrentRowItem.ItemConn.GetValue).ToString, iDataFormat.iStr)
        If (sCode <> "") Then
            OnGetU8Option = sCode
        End If

    End Function
    Protected Overrides Function TransferProject() As Boolean
        Dim i As Integer

        Dim sqlText As String = ""
        sqlText = ""

        ' Only the first SELECT of the union carries AppendColName aliases, because SQL Server
        ' takes the result's column names from the first branch. Every later branch must keep the
        ' same six columns in the same order: type, code, name, parent, level, is-detail.
        sqlText &= vbCrLf & " SELECT 'S'" & AppendColName("ProjTypeCode")
        sqlText &= vbCrLf & ",cVenCode" & AppendColName("ProjCode")
        sqlText &= vbCrLf & ",cVenName" & AppendColName("ProjName")
        sqlText &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sqlText &= vbCrLf & ",1" & AppendColName("ProjLevel")
        sqlText &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sqlText &= vbCrLf & " FROM Vendor"


        sqlText &= vbCrLf & " where cVenCode <> ''"

        sqlText &= vbCrLf & " union all"
        sqlText &= vbCrLf & " SELECT 'C'"
        sqlText &= vbCrLf & ",cCusCode"
        sqlText &= vbCrLf & ",cCusName"
        sqlText &= vbCrLf & ",''"
        sqlText &= vbCrLf & ",1"
        sqlText &= vbCrLf & ",1"
        sqlText &= vbCrLf & " FROM Customer"


        sqlText &= vbCrLf & " where cCusCode <> ''"

        sqlText &= vbCrLf & " union all"
        sqlText &= vbCrLf & " SELECT 'D'"
        sqlText &= vbCrLf & ",cDepCode"
        sqlText &= vbCrLf & ",cDepName"
        ' Departments are the only hierarchical projects here. The parent code is computed by
        ' GetParentCode from cDepCode and the cDepLevel coding option, while grade and end flag
        ' come from the table. OnGetU8Option runs here, before ItemConn is reused for the fItem
        ' list.
        sqlText &= vbCrLf & "," & SQLOperator.GetParentCode(CurrentMainConfig.DataBaseType, "cDepCode", OnGetU8Option("AA", "cDepLevel"), "")
        sqlText &= vbCrLf & ",iDepGrade"
        sqlText &= vbCrLf & ",bDepEnd"
        sqlText &= vbCrLf & " FROM Department"

        sqlText &= vbCrLf & " where cDepCode <> ''"

        sqlText &= vbCrLf & " union all"
        sqlText &= vbCrLf & " SELECT 'P'"
        sqlText &= vbCrLf & ",cPersonCode"
        sqlText &= vbCrLf & ",cPersonName"
        sqlText &= vbCrLf & ",''"
        sqlText &= vbCrLf & ",1"
        sqlText &= vbCrLf & ",1"
        sqlText &= vbCrLf & " FROM Person"

        sqlText &= vbCrLf & " where cPersonCode <> ''"

        ' Each fItem row names an item class and the table that holds its items. Every class that
        ' passes the test below adds one more union branch.
        Dim sqlList As String = "select citem_class,ctable "
        sqlList &= " from fItem"
        sqlList &= " where citem_class <> ''"
        sqlList &= " order by 1"

        ' The class list is read into a DataTable before the loop starts. Because of that,
        ' OnIsExistItemClass can reuse ItemConn inside the loop without disturbing the iteration.
        Me.CurrentRowItem.ItemConn.CommandText = sqlList
        Dim oTab As DataTable = Me.CurrentRowItem.ItemConn.GetDataTable
        If Not Common.CheckEmpty(oTab) Then
            For i = 0 To oTab.Rows.Count - 1
                ' An Inventory class always joins the union; any other class joins only when its
                ' table returns a value for citemcode. An empty or unreadable table is left out.
                If LCase(Common.FormatValue(oTab.Rows(i).Item(1), iDataFormat.iStr, "")) = "inventory" OrElse OnIsExistItemClass(oTab.Rows(i).Item(1)) <> "" Then
                    sqlText &= vbCrLf & " union all"
                    If LCase(Common.FormatValue(oTab.Rows(i).Item(1), iDataFormat.iStr, "")) = "inventory" Then
                        ' The type code is 'I' followed by the class code, so class 00 becomes
                        ' I00. This matches the 'I' + citem_class codes of TransferProjectType and
                        ' the 'I' + cass_item codes of TransferAccount, which keeps projects
                        ' linked to their types and accounts.
                        sqlText &= vbCrLf & " SELECT 'I" & oTab.Rows(i).Item(0) & "'"
                        sqlText &= vbCrLf & ",cInvCode"
                        sqlText &= vbCrLf & ",cInvName"
                        sqlText &= vbCrLf & ",''"
                        sqlText &= vbCrLf & ",1"
                        sqlText &= vbCrLf & ",1"
                        ' The table name comes straight from fItem. The inventory table uses
                        ' cInvCode and cInvName, while every other class table is read through
                        ' citemcode and citemname.
                        sqlText &= vbCrLf & " FROM " & oTab.Rows(i).Item(1)
                        sqlText &= vbCrLf & " where cInvCode <> ''"
                    Else
                        sqlText &= vbCrLf & " SELECT 'I" & oTab.Rows(i).Item(0) & "'"
                        sqlText &= vbCrLf & ",citemcode"
                        sqlText &= vbCrLf & ",citemname"
                        sqlText &= vbCrLf & ",''"
                        sqlText &= vbCrLf & ",1"
                        sqlText &= vbCrLf & ",1"
                        sqlText &= vbCrLf & " FROM " & oTab.Rows(i).Item(1)
                        sqlText &= vbCrLf & " where citemcode <> ''"
                    End If
                End If
            Next
        End If

        ' The ORDER BY applies to the whole union, so rows are sorted by type code and then by
        ' project code across all branches.
        sqlText &= vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(sqlText)


    End Function

    ''' <summary>
    ''' Returns the first citemcode found in the given table, or an empty string. On Error sends any
    ''' failure, such as a missing table or a missing citemcode column, to eH, so such a table
    ''' counts as having no items.
    ''' </summary>
    Private Function OnIsExistItemClass(ByVal sTable As String) As String
        OnIsExistItemClass = ""
        On Error GoTo eH

        Dim sCode As String
        ' TOP 1 without ORDER BY returns whichever row the server finds first. The value only
        ' matters as an empty or non-empty test.
        Dim sqlText As String = "SELECT Top 1 citemcode"
        sqlText &= vbCrLf & " FROM " & sTable
        Me.CurrentRowItem.ItemConn.CommandText = sqlText

        sCode = Common.FormatValue((Me.CurrentRowItem.ItemConn.GetValue).ToString, iDataFormat.iStr)
        If sCode <> "" Then
            OnIsExistItemClass = sCode
        End If
        Exit Function

eH:
        OnIsExistItemClass = ""
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sqlText As String = ""
        sqlText = ""

        ' Each fixed type comes from SELECT DISTINCT over its source table. A table with any rows
        ' therefore yields exactly one type row, and an empty table yields none.
        sqlText &= vbCrLf & " SELECT distinct 'S'" & AppendColName("ProjTypeCode")
        sqlText &= vbCrLf & ",'供应商'" & AppendColName("ProjTypeName")
        sqlText &= vbCrLf & " FROM Vendor"
        sqlText &= vbCrLf & " union all"
        sqlText &= vbCrLf & " SELECT distinct 'C','客户'"
        sqlText &= vbCrLf & " FROM Customer"

        sqlText &= vbCrLf & " union all"
        sqlText &= vbCrLf & " SELECT distinct 'D','部门'"
        sqlText &= vbCrLf & " FROM Department"

        sqlText &= vbCrLf & " union all"
        sqlText &= vbCrLf & " SELECT distinct 'P','人员'"
        sqlText &= vbCrLf & " FROM Person"

        sqlText &= vbCrLf & " union all"
        ' Item types get one row per fItem row and no DISTINCT. The 'I' + citem_class code is the
        ' same form that TransferProject writes for item projects.
        sqlText &= vbCrLf & " SELECT 'I' + citem_class ,citem_name"
        sqlText &= vbCrLf & " FROM fItem"

        sqlText &= vbCrLf & " ORDER BY 1"

        TransferProjectType = Me.CurrentTransfer.TranData(sqlText)

    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim sqlText As String = ""

        ' Columns are code, name, category, balance direction, project count and five project type
        ' slots. DISTINCT collapses Code rows that agree on every selected column.
        sqlText = "SELECT  distinct ccode" & AppendColName("AcctCode")
        sqlText &= vbCrLf & ",ccode_name" & AppendColName("AcctName")
        sqlText &= vbCrLf & "," &
            SQLOperator.GetSQLCase(Me.CurrentMainConfig.DataBaseType,
                                   "cclass='资产'", "1",
                                   "cclass ='负债'", "2",
                                   "cclass ='权益'", "3",
                                   "cclass ='成本'", "4",
                                   "5") & AppendColName("AcctCate")
        ' bproperty 1 gives direction 1. Any other value, including NULL, gives -1.
        sqlText &= vbCrLf & ",case when bproperty =1 then 1 else -1 end" & AppendColName("AcctDC")

        ' A person flag fills two slots below: 'D' in slot three and 'P' in slot four. Slot three
        ' counts once even when the department flag is also set.
        sqlText &= vbCrLf & ",convert(int,bsup)+convert(int,bcus)+(case when bdept=1 or bperson=1 then 1 else 0 end)+convert(int,bperson)+convert(int,bitem) " & AppendColName("AcctProjCount")

        '部门要兼容人员，部门项目优于人员项目
        sqlText &= vbCrLf & ",case when bsup =1 then 'S' else NULL end " & AppendColName("AcctProjTypeCode1")
        ' Each of the five slots holds a fixed type letter or NULL. The slot position matches
        ' ProjCode1 to ProjCode5 in TransferBalance and TransferVoucher (supplier, customer,
        ' department, person, item).
        sqlText &= vbCrLf & ",case when bcus =1 then 'C' else NULL end " & AppendColName("AcctProjTypeCode2")
        ' An account with only bperson set gets slots NULL, NULL, 'D', 'P', NULL and a count of 2.
        ' An account with both bdept and bperson set gets the same slots, and its count is also 2.
        sqlText &= vbCrLf & ",case when bdept=1 or bperson =1 then 'D' else NULL end " & AppendColName("AcctProjTypeCode3")
        sqlText &= vbCrLf & ",case when bperson=1 then 'P' else NULL end " & AppendColName("AcctProjTypeCode4")
        ' Concatenating with a NULL cass_item yields NULL, so an item-flagged account without an
        ' item class has an empty fifth slot.
        sqlText &= vbCrLf & ",case when bitem =1 then 'I' + cass_item else NULL end " & AppendColName("AcctProjTypeCode5")

        sqlText &= vbCrLf & " FROM code"
        sqlText &= vbCrLf & " Order by ccode"

        TransferAccount = Me.CurrentTransfer.TranData(sqlText)

    End Function

    Protected Overrides Function TransferBalance() As Boolean
        ' 移植期初数

        Dim sqlText As String = ""

        ' Opening balances are taken at BegPeriod. The first branch gives account-level rows from
        ' GL_accsum with all five project codes NULL, and the second gives per-project rows from
        ' GL_accass.
        sqlText = "SELECT b.ccode" & AppendColName("AcctCode")
        sqlText &= vbCrLf & ",NULL" & AppendColName("ProjCode1")
        sqlText &= vbCrLf & ",NULL" & AppendColName("ProjCode2")
        sqlText &= vbCrLf & ",NULL" & AppendColName("ProjCode3")
        sqlText &= vbCrLf & ",NULL" & AppendColName("ProjCode4")
        sqlText &= vbCrLf & ",NULL" & AppendColName("ProjCode5")
        ' The normal side of the account is the debit label when bproperty is 1 and the credit
        ' label otherwise. A balance recorded on that side keeps its sign, and one on the other
        ' side is negated. For example, mb 500 on a debit-nature account recorded as credit
        ' becomes -500.
        sqlText &= vbCrLf & ",b.mb * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end" & AppendColName("BegBal")
        sqlText &= vbCrLf & ",b.nb_s * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end" & AppendColName("BegQty")

        sqlText &= vbCrLf & " FROM GL_accsum b "
        sqlText &= vbCrLf & " inner JOIN Code a ON b.ccode=a.ccode "
        ' When GL_accsum has an iYPeriod column, the filter uses the four-digit Year followed by
        ' the period padded to two digits, so period 3 appends 03. Otherwise only the bare period
        ' number is compared.
        If SQLOperator.CheckTable(Me.CurrentRowItem.ItemConn, "GL_accsum", "iYPeriod") Then

            sqlText &= vbCrLf & " Where b.iYPeriod = " & CurrentRowItem.Year & Format(CurrentRowItem.BegPeriod, "00")
        Else
            sqlText &= vbCrLf & " Where b.iPeriod = " & CurrentRowItem.BegPeriod
        End If


        ' UNION, unlike UNION ALL, drops rows that are identical across all eight columns,
        ' whichever branch they came from.
        sqlText &= vbCrLf & " UNION  "

        sqlText &= vbCrLf & " SELECT b.ccode"
        sqlText &= vbCrLf & ",b.csup_id "
        sqlText &= vbCrLf & ",b.ccus_id "
        sqlText &= vbCrLf & ",b.cdept_id "
        sqlText &= vbCrLf & ",b.cperson_id "
        sqlText &= vbCrLf & ",b.citem_id "
        sqlText &= vbCrLf & ",b.mb * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"
        sqlText &= vbCrLf & ",b.nb_s * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"

        sqlText &= vbCrLf & " FROM GL_accass b"

        sqlText &= vbCrLf & " inner JOIN code a ON b.ccode=a.ccode  "

        ' GL_accass is checked separately from GL_accsum, so each branch picks its own filter form
        ' based on the columns that table actually has.
        If SQLOperator.CheckTable(Me.CurrentRowItem.ItemConn, "GL_accass", "iYPeriod") Then
            sqlText &= vbCrLf & " Where b.iYPeriod = " & CurrentRowItem.Year & Format(CurrentRowItem.BegPeriod, "00")
        Else
            sqlText &= vbCrLf & " Where b.iPeriod = " & CurrentRowItem.BegPeriod
        End If
        ' SQL Server sorts NULLs first, so each account's summary row, with NULL project codes,
        ' comes before its per-project rows.
        sqlText &= vbCrLf & " Order by 1,2,3,4,5,6"

        TransferBalance = Me.CurrentTransfer.TranData(sqlText)

    End Function
    Protected Overrides Function TransferBalanceFull() As Boolean

        Dim sqlText As String = ""

        ' The period range output keeps one row per account per period, with the same signed
        ' opening amounts as TransferBalance plus the raw debit and credit amounts and quantities
        ' of that period.
        sqlText = " SELECT b.ccode" & AppendColName("Code")
        sqlText &= vbCrLf & ",b.iperiod" & AppendColName("IntPeriod")
        sqlText &= vbCrLf & ",b.mb * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end" & AppendColName("BegBal")
        sqlText &= vbCrLf & ",b.nb_s * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end" & AppendColName("BegQty")
        sqlText &= vbCrLf & ",b.md" & AppendColName("DebitBal")
        sqlText &= vbCrLf & ",b.mc" & AppendColName("CreditBal")
        sqlText &= vbCrLf & ",b.nd_s " & AppendColName("DebitQty")
        sqlText &= vbCrLf & ",b.nc_s " & AppendColName("CreditQty")
        sqlText &= vbCrLf & " FROM GL_accsum b"
        sqlText &= vbCrLf & " inner JOIN Code a ON b.ccode=a.ccode "

        If SQLOperator.CheckTable(Me.CurrentRowItem.ItemConn, "GL_accsum", "iYPeriod") Then

            ' Both bounds use the year followed by a two-digit period, such as year then 01 and
            ' year then 12. Numbers of equal width compare in year-then-period order, so BETWEEN
            ' selects the whole range within the year.
            sqlText &= vbCrLf & " WHERE b.iYPeriod BETWEEN " & CurrentRowItem.Year & Format(CurrentRowItem.BegPeriod, "00") & " AND " & CurrentRowItem.Year & Format(CurrentRowItem.EndPeriod, "00")
        Else
            sqlText &= vbCrLf & " WHERE b.iperiod BETWEEN " & CurrentRowItem.BegPeriod & " AND " & CurrentRowItem.EndPeriod
        End If


        sqlText &= vbCrLf & " ORDER BY 1,2"

        TransferBalanceFull = Me.CurrentTransfer.TranData(sqlText)


    End Function

    Protected Overrides Function TransferVoucher() As Boolean
        Dim sqlText As String = ""

        ' Flag is always NULL here. The unaliased v.inid column at the end carries the line number
        ' that the ORDER BY uses.
        sqlText = "SELECT null" & AppendColName("Flag")
        sqlText &= vbCrLf & ",v.dbill_date" & AppendColName("MakeDate")
        sqlText &= vbCrLf & ",v.iperiod" & AppendColName("IntPeriod")
        sqlText &= vbCrLf & ",v.csign" & AppendColName("VchGroup")
        sqlText &= vbCrLf & ",v.ino_id" & AppendColName("GroupNum")
        sqlText &= vbCrLf & ",v.idoc" & AppendColName("AttachmentCount")
        sqlText &= vbCrLf & ",v.ccode" & AppendColName("AcctCode")
        sqlText &= vbCrLf & ",v.csup_id " & AppendColName("ProjCode1")
        sqlText &= vbCrLf & ",v.ccus_id " & AppendColName("ProjCode2")
        sqlText &= vbCrLf & ",v.cdept_id " & AppendColName("ProjCode3")
        sqlText &= vbCrLf & ",v.cperson_id " & AppendColName("ProjCode4")
        sqlText &= vbCrLf & ",v.citem_id " & AppendColName("ProjCode5")
        sqlText &= vbCrLf & ",v.cdigest" & AppendColName("Summary")
        sqlText &= vbCrLf & ",v.md" & AppendColName("DebitBal")
        sqlText &= vbCrLf & ",v.mc" & AppendColName("CreditBal")
        sqlText &= vbCrLf & ",v.nd_s" & AppendColName("DebitQty")
        sqlText &= vbCrLf & ",v.nc_s" & AppendColName("CreditQty")
        sqlText &= vbCrLf & ",v.cbill " & AppendColName("MakeUser")
        sqlText &= vbCrLf & ",v.inid"
        sqlText &= vbCrLf & " FROM GL_accvouch v"
        ' Voucher lines are kept only when the period falls in the range and the bill date falls
        ' in CurrentRowItem.Year. Rows with a non-NULL iflag are dropped.
        sqlText &= vbCrLf & " Where (v.iperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & ")"
        sqlText &= vbCrLf & " and Year(v.dbill_date)=" & CurrentRowItem.Year & " and v.iflag is null "


        ' Sorting by period, voucher group, voucher number and line id keeps the lines of each
        ' voucher together and in line order.
        sqlText &= vbCrLf & " Order by v.iperiod,v.csign,v.ino_id,v.inid"

        TransferVoucher = Me.CurrentTransfer.TranData(sqlText)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        '存货分类转换
        Dim sqlText As String = ""

        sqlText = "SELECT cInvCCode" & AppendColName("ICCode")
        sqlText &= vbCrLf & ",cInvCName" & AppendColName("ICName")
        sqlText &= vbCrLf & " FROM InventoryClass "
        sqlText &= vbCrLf & " Order by cInvCCode"
        TransferICCate = Me.CurrentTransfer.TranData(sqlText)

    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sqlText As String = ""

        sqlText = ""

        TransferICType = Me.CurrentTransfer.TranData(sqlText)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        '存货转换

        Dim sqlText As String = ""


        ' Four places test ExpPara sVersion against 8.5, and they must agree. The unit column
        ' u.cComunitName selected below exists only if the ComputationUnit join further down is
        ' also added.
        sqlText = "SELECT i.cInvCode" & AppendColName("ICItemCode")
        sqlText &= vbCrLf & ",i.cInvName" & AppendColName("ICItemName")
        sqlText &= vbCrLf & ",i.cInvCCode" & AppendColName("ICCateCode")
        sqlText &= vbCrLf & ",''" & AppendColName("ICTypeCode")
        sqlText &= vbCrLf & ",i.cInvStd" & AppendColName("ICItemModel")

        If Me.CurrentRowItem.ExpPara("sVersion") >= 8.5 Then
            sqlText &= vbCrLf & ",u.cComunitName" & AppendColName("ICItemUnit")
        Else
            sqlText &= vbCrLf & ",i.cInvM_Unit" & AppendColName("ICItemUnit")

        End If

        sqlText &= vbCrLf & ",i.iInvRCost" & AppendColName("PlanPrice")
        sqlText &= vbCrLf & ",i.iInvSCost" & AppendColName("SalePrice")
        sqlText &= vbCrLf & ",i.iInvSPrice" & AppendColName("BuyPrice")
        If Me.CurrentRowItem.ExpPara("sVersion") < 8.5 Then
            ' Below 8.5 every item gets PriceFlag 0. From 8.5 on, the valuation-method label maps
            ' plan price to 1, first-in first-out to 4, last-in first-out to 5, specific
            ' identification to 6 and moving average to 3. Any other label, including NULL, maps
            ' to 2.
            sqlText &= vbCrLf & ",0" & AppendColName("PriceFlag")
        Else
            '存货计价方式
            '发生存货业务后，存货档案中不能修改

            sqlText &= vbCrLf & "," &
            SQLOperator.GetSQLCase(Me.CurrentMainConfig.DataBaseType,
                                   "i.cValueType='计划价法'", "1",
                                   "i.cValueType='先进先出法'", "4",
                                   "i.cValueType='后进先出法'", "5",
                                   "i.cValueType='个别计价法'", "6",
                                   "i.cValueType='移动平均法'", "3",
                                   "2") & AppendColName("PriceFlag")
        End If
        sqlText &= vbCrLf & " FROM Inventory i"
        If Me.CurrentRowItem.ExpPara("sVersion") >= 8.5 Then
            ' The join is a LEFT JOIN, so an item without a matching unit code is still returned
            ' with a NULL unit name.
            sqlText &= vbCrLf & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        sqlText &= vbCrLf & " Order by i.cInvCode"

        TransferICItem = Me.CurrentTransfer.TranData(sqlText)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        '存货仓库

        Dim sqlText As String = ""

        sqlText = "SELECT distinct cWhCode" & AppendColName("ICStockCode")
        sqlText &= vbCrLf & ",cWhName" & AppendColName("ICStockName")
        sqlText &= vbCrLf & " FROM Warehouse"
        sqlText &= vbCrLf & " Order by cWhCode "
        TransferICStock = Me.CurrentTransfer.TranData(sqlText)

    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        '出入库类型

        Dim sqlText As String = ""
        ' The first branch lists terminal Rd_Style codes, showing each as code-name. A bRdFlag of
        ' 1 gives flag 0, and anything else gives 1.
        sqlText = "SELECT distinct cRdCode" & AppendColName("ICBussCode")
        sqlText &= vbCrLf & ",cRdCode + '-' + cRdName" & AppendColName("ICBussName")
        sqlText &= vbCrLf & ",case when bRdFlag=1 then 0 else 1 end " & AppendColName("ICBussTypeFlag")
        sqlText &= vbCrLf & " FROM Rd_Style "

        sqlText &= vbCrLf & " Where bRdEnd=1 "

        sqlText &= vbCrLf & " union all"
        ' Records without an Rd_Style code are grouped by voucher type and flag, so a voucher type
        ' that appears with both flags yields two rows. MAX picks one business-type label for the
        ' display name. From sVersion 10 the header table is RdRecord01.
        sqlText &= vbCrLf & " SELECT cVouchType"
        sqlText &= vbCrLf & ",cVouchType + '-' + max(cBusType)"
        sqlText &= vbCrLf & ",case when bRdFlag=1 then 0 else 1 end "
        If Me.CurrentRowItem.ExpPara("sVersion") >= 10 Then
            sqlText &= vbCrLf & " FROM RdRecord01 "
        Else
            sqlText &= vbCrLf & " FROM RdRecord "
        End If

        sqlText &= vbCrLf & " WHERE cRdCode is null"
        sqlText &= vbCrLf & " GROUP BY cVouchType, bRdFlag"

        sqlText &= vbCrLf & " UNION ALL "
        ' Adds a single fixed type '######' with flag 2, but only when TransVouch has at least one
        ' row. TransferICList uses the same code for every transfer line.
        sqlText &= vbCrLf & " Select Top 1 '######'"
        sqlText &= vbCrLf & ",'调拨出库'"
        sqlText &= vbCrLf & ",2 "
        sqlText &= vbCrLf & " From  TransVouch"

        TransferICBussType = Me.CurrentTransfer.TranData(sqlText)
    End Function

    ''' <summary>
    ''' Builds the SQL for the opening figure of month iMonth as closing minus received plus sent.
    ''' For example, a closing of 100 with 30 in and 10 out gives 80. Rows of other months add 0 to
    ''' the sum.
    ''' </summary>
    Private Function GetCurBeg(ByVal sEName As String, ByVal sIName As String, ByVal sOName As String, ByVal iMonth As Long) As String
        Dim funBeg As String
        funBeg = GetIsNull(sEName) & " - " & GetIsNull(sIName) & " + " & GetIsNull(sOName)
        GetCurBeg = "Sum(case when iMonth = " & iMonth & " then " & funBeg & " else 0 end)"

    End Function

    ''' <summary>
    ''' The default is inserted as SQL text, not as a value. Passing a column name, as
    ''' TransferICList does, gives a column fallback such as Isnull(m.cRdCode,m.cVouchType).
    ''' </summary>
    Private Function GetIsNull(ByVal sFieldName As String, Optional ByVal sDefault As String = "0") As String
        GetIsNull = "Isnull(" & sFieldName & "," & sDefault & ")"
    End Function

    ''' <summary>
    ''' Sums a field for exactly one month. Rows of other months contribute 0, so it returns only
    ''' that month's movement.
    ''' </summary>
    Private Function GetCurSum(ByVal sFieldName As String, ByVal iMonth As Long) As String
        GetCurSum = "Sum(case when iMonth = " & iMonth & " then " & GetIsNull(sFieldName) & " else 0 end)"
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sqlText As String = ""

        Dim i As Integer

        ' Each period gets its own SELECT over IA_Summary, joined with UNION ALL. The first
        ' iteration resets sqlText, so nothing is left over from earlier text.
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod


            If i = CurrentRowItem.BegPeriod Then
                sqlText = ""
            Else
                sqlText &= vbCrLf & vbCrLf & " UNION ALL" & vbCrLf
            End If

            sqlText &= vbCrLf & " SELECT " & i & AppendColName("ICBalPeriod")
            sqlText &= vbCrLf & ",cInvCode" & AppendColName("ICItemCode")
            sqlText &= vbCrLf & "," & GetCurBeg("iNum", "iINum", "iONum", i) & AppendColName("ICBegQty")

            sqlText &= vbCrLf & "," & GetCurBeg("iMoney", "iIMoney", "iOMoney", i) & AppendColName("ICBegBal")

            ' These running totals sum every row the WHERE keeps, that is months 1 through i. The
            ' month-specific columns below sum only month i.
            sqlText &= vbCrLf & ",sum(" & GetIsNull("iINum") & ")" & AppendColName("ICSumRecQty")
            sqlText &= vbCrLf & ",sum(" & GetIsNull("iIMoney") & ")" & AppendColName("ICSumRecBal")
            sqlText &= vbCrLf & ",sum(" & GetIsNull("iONum") & ")" & AppendColName("ICSumSendQty")
            sqlText &= vbCrLf & ",sum(" & GetIsNull("iOMoney") & ")" & AppendColName("ICSumSendBal")

            sqlText &= vbCrLf & "," & GetCurSum("iINum", i) & AppendColName("ICRecQty")
            sqlText &= vbCrLf & "," & GetCurSum("iIMoney", i) & AppendColName("ICRecBal")
            sqlText &= vbCrLf & "," & GetCurSum("iONum", i) & AppendColName("ICSendQty")
            sqlText &= vbCrLf & "," & GetCurSum("iOMoney", i) & AppendColName("ICSendBal")
            sqlText &= vbCrLf & "," & GetCurSum("iNum", i) & AppendColName("ICEndQty")
            sqlText &= vbCrLf & "," & GetCurSum("iMoney", i) & AppendColName("ICEndBal")

            sqlText &= vbCrLf & "," & GetCurBeg("iDif", "iIDif", "iODif", i) & AppendColName("ICBegDiff")

            sqlText &= vbCrLf & ",sum(" & GetIsNull("iIDif") & ")" & AppendColName("ICSumRecDiff")
            sqlText &= vbCrLf & ",sum(" & GetIsNull("iODif") & ")" & AppendColName("ICSumSendDiff")
            sqlText &= vbCrLf & "," & GetCurSum("iIDif", i) & AppendColName("ICRecDiff")
            sqlText &= vbCrLf & "," & GetCurSum("iODif", i) & AppendColName("ICSendDiff")
            sqlText &= vbCrLf & "," & GetCurSum("iDif", i) & AppendColName("ICEndDiff")

            sqlText &= vbCrLf & " FROM IA_Summary"
            ' For periods 1 to 3, the SELECT for period 3 reads months 1 to 3. An item with
            ' earlier activity but none in month 3 still appears, with zero current figures.
            sqlText &= vbCrLf & " Where iMonth<=" & i
            sqlText &= vbCrLf & " GROUP BY cInvCode "

        Next
        ' This ORDER BY closes the whole union, so rows come out by period and then item code.
        sqlText &= vbCrLf & " ORDER BY  1,2 "

        TransferICBal = Me.CurrentTransfer.TranData(sqlText)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        '存货流水表
        Dim sqlText As String = ""

        sqlText = "SELECT NULL" & AppendColName("ICListID")
        ' The type code falls back to the voucher type when cRdCode is NULL, which matches the
        ' second branch of TransferICBussType.
        sqlText &= vbCrLf & "," & GetIsNull("m.cRdCode", "m.cVouchType") & AppendColName("ICTypeCode")
        ' The list number joins the warehouse code and the document code, so equal document
        ' numbers in different warehouses stay distinct.
        sqlText &= vbCrLf & ",m.cWhCode + m.cCode " & AppendColName("ICListNo")
        sqlText &= vbCrLf & ",m.dDate" & AppendColName("ICListDate")
        sqlText &= vbCrLf & ",m.cWhCode" & AppendColName("ICStockCode")
        sqlText &= vbCrLf & ",''" & AppendColName("ICSendStockCode")
        ' The customer name is used when the record has a non-empty customer code. Otherwise the
        ' vendor name is used, which is NULL when neither joined.
        sqlText &= vbCrLf & ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end" & AppendColName("ICCustomName")
        sqlText &= vbCrLf & ",f.cInvCode" & AppendColName("ICItemCode")
        sqlText &= vbCrLf & ",f.iUnitCost" & AppendColName("ICPrice")
        sqlText &= vbCrLf & ",f.iQuantity" & AppendColName("ICQty")
        sqlText &= vbCrLf & ",f.iPrice" & AppendColName("ICAmount")
        sqlText &= vbCrLf & ",0" & AppendColName("ICPlanPrice")
        sqlText &= vbCrLf & ",0" & AppendColName("ICPlanAmount")
        sqlText &= vbCrLf & ",m.cMemo" & AppendColName("ICSummary")
        sqlText &= vbCrLf & ",m.cMaker" & AppendColName("ICMaker")
        sqlText &= vbCrLf & ",f.AutoID"

        If Me.CurrentRowItem.ExpPara("sVersion") >= 10 Then
            ' The two parentheses opened here are closed by the two LEFT JOIN lines below in both
            ' version branches. A new join must keep that count balanced.
            sqlText &= vbCrLf & " FROM ((RdRecord01 m "
            sqlText &= vbCrLf & "  INNER JOIN RdRecords01 f ON m.ID = f.ID"
        Else
            sqlText &= vbCrLf & " FROM ((RdRecord m "
            sqlText &= vbCrLf & "  INNER JOIN RdRecords f ON m.ID = f.ID"
        End If
        sqlText &= vbCrLf & ") left join Vendor v ON v.cVenCode = m.cVenCode"
        sqlText &= vbCrLf & ") left join Customer c ON c.cCusCode = m.cCusCode"
        ' BegDate and EndDate from ExpPara are pasted in as quoted text, and SQL Server converts
        ' them to dates for the BETWEEN.
        sqlText &= vbCrLf & " WHERE (m.dDate BETWEEN '" & CurrentRowItem.ExpPara("BegDate") & "' AND '" & CurrentRowItem.ExpPara("EndDate") & "')"

        sqlText &= vbCrLf & " UNION ALL "
        sqlText &= vbCrLf & " SELECT NULL"
        ' Transfer lines use the fixed '######' type. The receiving warehouse goes in the stock
        ' column and the sending warehouse in the send-stock column.
        sqlText &= vbCrLf & ",'######'"
        sqlText &= vbCrLf & ",m.cTVCode"
        sqlText &= vbCrLf & ",m.dTVDate"
        sqlText &= vbCrLf & ",m.cIWhCode"
        sqlText &= vbCrLf & ",m.cOWhCode"
        sqlText &= vbCrLf & ",''"
        sqlText &= vbCrLf & ",f.cInvCode"
        sqlText &= vbCrLf & ",f.iTVACost"
        sqlText &= vbCrLf & ",f.iTVQuantity"
        sqlText &= vbCrLf & ",f.iTVAPrice"
        sqlText &= vbCrLf & ",0"
        sqlText &= vbCrLf & ",0"
        sqlText &= vbCrLf & ",m.cTVMemo"
        sqlText &= vbCrLf & ",m.cMaker"
        sqlText &= vbCrLf & ",f.AutoID"
        sqlText &= vbCrLf & " FROM TransVouch m INNER JOIN TransVouchs f ON m.cTVCode = f.cTVCode"
        sqlText &= vbCrLf & " WHERE (m.dTVDate BETWEEN '" & CurrentRowItem.ExpPara("BegDate") & "' AND '" & CurrentRowItem.ExpPara("EndDate") & "')"

        ' Rows are sorted by date, type, list number and AutoID. This interleaves receipt, issue
        ' and transfer lines by date.
        sqlText &= vbCrLf & " ORDER BY 4,2,3,16"
        TransferICList = Me.CurrentTransfer.TranData(sqlText)

    End Function


    Protected Overrides Function TransferIC_Buy() As Boolean
        '购货流水表
        Dim sqlText As String = ""

        sqlText = "SELECT NULL" & AppendColName("ICBuyID")
        sqlText &= vbCrLf & ",m.dPBVDate" & AppendColName("ICBuyDate")
        sqlText &= vbCrLf & ",p.cTypeName" & AppendColName("ICBuyCate")

        sqlText &= vbCrLf & ",m.cPBVCode" & AppendColName("ICListNO")
        sqlText &= vbCrLf & ",m.cPBVCode" & AppendColName("ICInvoice")

        sqlText &= vbCrLf & ",v.cVenName" & AppendColName("ICCustomer")
        sqlText &= vbCrLf & ",m.cexch_name" & AppendColName("ICCurrency")
        sqlText &= vbCrLf & ",m.cExchRate" & AppendColName("ICExchangeRate")

        sqlText &= vbCrLf & ",b.cInvCode" & AppendColName("ICItemCode")
        sqlText &= vbCrLf & ",b.iPBVQuantity" & AppendColName("ICQty")
        If Me.CurrentRowItem.ExpPara("sVersion") >= 8.5 Then
            sqlText &= vbCrLf & ",u.cComunitName" & AppendColName("ICUnit")
        Else
            sqlText &= vbCrLf & ",i.cInvM_Unit" & AppendColName("ICUnit")

        End If
        ' The unit price is derived from the line total and is guarded against zero quantity. For
        ' example, a total of 300 for 4 units gives 75, and a quantity of 0 gives a price of 0.
        sqlText &= vbCrLf & ",(case when b.iPBVQuantity=0 then 0 else b.iOriSum/b.iPBVQuantity end)" & AppendColName("ICPrice")
        sqlText &= vbCrLf & ",b.iOriSum" & AppendColName("ICAmount")
        sqlText &= vbCrLf & ",1" & AppendColName("ICHasTax")
        ' The rate is stored as a percentage and divided by 100, so 17 becomes 0.17.
        sqlText &= vbCrLf & ",m.iPBVTaxRate/100" & AppendColName("ICTaxRate")
        sqlText &= vbCrLf & ",b.iOriTaxPrice" & AppendColName("ICTaxAmount")
        sqlText &= vbCrLf & ",m.cPBVMemo" & AppendColName("ICMemo")
        sqlText &= vbCrLf & ",''" & AppendColName("ICBefListNO")
        sqlText &= vbCrLf & ",m.cPBVMaker" & AppendColName("ICMaker")

        ' Four parentheses open here. The joins with the voucher detail, the voucher type and the
        ' inventory table close three of them, and the lone closing parenthesis below closes the
        ' fourth whether or not the unit join is added.
        sqlText &= vbCrLf & " FROM ((((PurBillVouch m"
        sqlText &= vbCrLf & " Inner join PurBillVouchs b on m.PBVID=b.PBVID)"
        sqlText &= vbCrLf & " Left Join Ap_VouchType p ON m.cPBVBillType = p.cTypeCode)"
        sqlText &= vbCrLf & " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If Me.CurrentRowItem.ExpPara("sVersion") >= 8.5 Then
            sqlText &= vbCrLf & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        sqlText &= vbCrLf & " )"
        sqlText &= vbCrLf & " Left Join Vendor v ON v.cVenCode = m.cVenCode"

        sqlText &= vbCrLf & " WHERE (m.dPBVDate BETWEEN '" & CurrentRowItem.ExpPara("BegDate") & "' AND '" & CurrentRowItem.ExpPara("EndDate") & "')"


        sqlText &= vbCrLf & " Order by m.dPBVDate, m.PBVID,b.ID"
        TransferIC_Buy = Me.CurrentTransfer.TranData(sqlText)

    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sqlText As String = ""

        sqlText = "SELECT NULL" & AppendColName("ICSaleID")
        sqlText &= vbCrLf & ",m.dDate" & AppendColName("ICSaleDate")
        sqlText &= vbCrLf & ",p.cTypeName" & AppendColName("ICSaleCate")
        sqlText &= vbCrLf & ",m.cSBVCode" & AppendColName("ICListNO")
        sqlText &= vbCrLf & ",m.cSBVCode" & AppendColName("ICInvoice")
        sqlText &= vbCrLf & ",v.cCusName" & AppendColName("ICCustomer")

        sqlText &= vbCrLf & ",m.cexch_name" & AppendColName("ICCurrency")
        sqlText &= vbCrLf & ",m.iExchRate" & AppendColName("ICExchangeRate")

        sqlText &= vbCrLf & ",b.cInvCode" & AppendColName("ICItemCode")
        sqlText &= vbCrLf & ",b.iQuantity" & AppendColName("ICQty")
        If Me.CurrentRowItem.ExpPara("sVersion") >= 8.5 Then
            sqlText &= vbCrLf & ",u.cComunitName" & AppendColName("ICUnit")
        Else
            sqlText &= vbCrLf & ",i.cInvM_Unit" & AppendColName("ICUnit")

        End If
        sqlText &= vbCrLf & ",b.iTaxUnitPrice" & AppendColName("ICPrice")
        sqlText &= vbCrLf & ",b.iSum" & AppendColName("ICAmount")
        sqlText &= vbCrLf & ",1" & AppendColName("ICHasTax")
        sqlText &= vbCrLf & ",m.iTaxRate/100" & AppendColName("ICTaxRate")
        sqlText &= vbCrLf & ",b.iTax" & AppendColName("ICTaxAmount")

        sqlText &= vbCrLf & ",m.cMemo" & AppendColName("ICMemo")
        sqlText &= vbCrLf & ",''" & AppendColName("ICBefListNO")
        sqlText &= vbCrLf & ",m.cMaker" & AppendColName("ICMaker")

        sqlText &= vbCrLf & " FROM ((((SaleBillVouch m"
        sqlText &= vbCrLf & " Inner join SaleBillVouchs b on m.SBVID=b.SBVID)"
        sqlText &= vbCrLf & " Left Join Ap_VouchType p ON m.cVouchType = p.cTypeCode)"
        sqlText &= vbCrLf & " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If Me.CurrentRowItem.ExpPara("sVersion") >= 8.5 Then
            sqlText &= vbCrLf & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        sqlText &= vbCrLf & " )"

        sqlText &= vbCrLf & " Left Join Customer v ON v.cCusCode = m.cCusCode"


        sqlText &= vbCrLf & " WHERE (m.dDate BETWEEN '" & CurrentRowItem.ExpPara("BegDate") & "' AND '" & CurrentRowItem.ExpPara("EndDate") & "')"

        ' Bills with any non-empty cInvalider are left out. Only bills where it is NULL or empty
        ' are transferred.
        sqlText &= vbCrLf & " and (m.cInvalider is NULL or m.cInvalider = '')"

        sqlText &= vbCrLf & " Order by m.dDate, m.SBVID,b.AutoID"

        TransferIC_Sale = Me.CurrentTransfer.TranData(sqlText)

    End Function

    Protected Overrides Function TransferWage() As Boolean
        '工资

        Dim sqlText As String = ""
        ' The first query collects the ids of wage items with iSetGZItemStyle 0. Each id n then
        ' becomes a CASE arm that reads data column F_n.
        sqlText &= "select distinct i.iGZItem_id "
        sqlText &= vbCrLf & " from WA_GZItem i"
        sqlText &= vbCrLf & " inner join WA_GZtblset t on i.iGZItem_id=t.iGZItem_id"
        sqlText &= vbCrLf & " where t.iSetGZItemStyle=0"
        sqlText &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sqlText
        Dim zTDt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        Dim tmpList As New ArrayList
        If Not Common.CheckEmpty(zTDt) Then
            For i As Integer = 0 To zTDt.Rows.Count - 1
                tmpList.Add(zTDt.Rows(i)(0))
            Next
        End If
        ' Ids 3 and 7 give the expression case i.iGZItem_id when 3 then d.F_3 when 7 then d.F_7
        ' else 0 end. With no ids, ItemValue is a fixed text literal for every row.
        Dim 产品 As String
        If tmpList.Count = 0 Then
            产品 = "'<无名称>'"
        Else
            产品 = "case i.iGZItem_id "
            For i As Integer = 0 To tmpList.Count - 1
                产品 &= " when " & Common.FormatValue(tmpList(i), iDataFormat.iNumeric) & " then d.F_" & Common.FormatValue(tmpList(i), iDataFormat.iNumeric)
            Next
            产品 &= " else 0 end"
        End If
        sqlText = "select d.iMonth" & AppendColName("WageMonth")
        sqlText &= vbCrLf & ",d.cPsn_Num" & AppendColName("UserCode")
        sqlText &= vbCrLf & ",d.cPsn_Name" & AppendColName("UserName")
        sqlText &= vbCrLf & ",l.cPsnGrd" & AppendColName("UserType")
        sqlText &= vbCrLf & ",p.bTaxBz" & AppendColName("HasTax")
        ' The item name is suffixed with the grade name in parentheses, so the same item in two
        ' grades yields two distinct names.
        sqlText &= vbCrLf & ",n.cSetGZItemName + '(' + a.cGZGradeName + ')' " & AppendColName("ItemName")
        sqlText &= vbCrLf & "," & 产品 & AppendColName("ItemValue")

        sqlText &= vbCrLf & " from ((((WA_GZItem i"
        sqlText &= vbCrLf & " inner join WA_GZtblset n on n.iGZItem_id=i.iGZItem_id)"
        ' Every item of a grade is paired with every data row of that grade, which gives one
        ' output row per person, month and item. The sort by i.iOrder keeps each person's items in
        ' their configured order.
        sqlText &= vbCrLf & " inner join WA_GZData d on i.cGZGradeNum=d.cGZGradeNum)"
        sqlText &= vbCrLf & " inner join WA_psn p on d.cGZGradeNum=p.cGZGradeNum and d.cPsn_Num=p.cPsn_Num and d.cPsn_Name=p.cPsn_Name)"
        sqlText &= vbCrLf & " inner join WA_grade l on p.iPsnGrd_id=l.iPsnGrd_id)"
        sqlText &= vbCrLf & " inner join WA_account a on a.cGZGradeNum = p.cGZGradeNum"
        ' Rows are limited to CurrentRowItem.Year and the months from BegPeriod to EndPeriod,
        ' inclusive.
        sqlText &= vbCrLf & " where d.iYear=" & CurrentRowItem.Year
        sqlText &= vbCrLf & " and d.iMonth between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod

        sqlText &= vbCrLf & " order by 1,2,3,4,5, i.iOrder"

        TransferWage = Me.CurrentTransfer.TranData(sqlText)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sqlText As String

        sqlText = "select sNum" & AppendColName("FACode")
        sqlText &= vbCrLf & ",sName" & AppendColName("FAName")
        sqlText &= vbCrLf & ",sParentNum" & AppendColName("FAParent")
        sqlText &= vbCrLf & ",iLevel" & AppendColName("FALevel")
        ' A type with lChilds 0 is marked as a detail type. Rows with iLevel 0 or below are left
        ' out.
        sqlText &= vbCrLf & ",case when lChilds=0 then 1 else 0 end" & AppendColName("FAIsDetail")
        sqlText &= vbCrLf & " from fa_AssetTypes"
        sqlText &= vbCrLf & " where iLevel >0"
        sqlText &= vbCrLf & " order by 1"

        TransferFA_Cate = Me.CurrentTransfer.TranData(sqlText)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sqlText As String = ""

        sqlText = "select c.sTypeNum" & AppendColName("FACate")
        sqlText &= vbCrLf & ",c.sCardNum" & AppendColName("FACardNO")
        sqlText &= vbCrLf & ",c.sAssetNum" & AppendColName("FACode")
        sqlText &= vbCrLf & ",c.sAssetName" & AppendColName("FAName")
        sqlText &= vbCrLf & ",c.sStyle" & AppendColName("FAModel")
        sqlText &= vbCrLf & ",t.sUnit" & AppendColName("FAUnit")
        ' Every card is reported with a quantity of 1.
        sqlText &= vbCrLf & ",1" & AppendColName("FAQty")
        sqlText &= vbCrLf & ",c.dInputDate" & AppendColName("FADate")
        sqlText &= vbCrLf & ",z.sName" & AppendColName("FADeprMethod")
        sqlText &= vbCrLf & ",c.lLife" & AppendColName("FAYear")
        sqlText &= vbCrLf & ",c.dblValue" & AppendColName("FAOrgValue")
        sqlText &= vbCrLf & ",c.dblTransInDeprTCard" & AppendColName("FASumDepr")
        sqlText &= vbCrLf & ",c.dblBVRate" & AppendColName("FARate")
        sqlText &= vbCrLf & " from (fa_Cards c"
        sqlText &= vbCrLf & " Inner Join fa_Depreciations z on c.sDeprMethodID=z.sID) "
        sqlText &= vbCrLf & " Inner Join fa_AssetTypes t on c.sTypeNum=t.sNum "
        sqlText &= vbCrLf & " where c.sCardID IN("
        ' For each card number, the subquery keeps the largest sCardID among rows whose dTransDate
        ' is NULL or earlier than EndDate. Only that one version of each card is returned.
        sqlText &= vbCrLf & " SELECT  MAX(sCardID) "
        sqlText &= vbCrLf & " FROM fa_Cards "
        sqlText &= vbCrLf & " where (dTransDate is null "
        sqlText &= vbCrLf & " or dTransDate < convert(datetime, '" & CurrentRowItem.ExpPara("EndDate") & "')"

        sqlText &= vbCrLf & " )"
        sqlText &= vbCrLf & " GROUP BY sCardNum"
        sqlText &= vbCrLf & " )"
        sqlText &= vbCrLf & " order by 1,2"

        TransferFA_Card = Me.CurrentTransfer.TranData(sqlText)
    End Function


    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sqlText As String = ""
        sqlText = ""
        Dim i As Integer
        ' fa_DeprTransactions holds one column per month, such as dblDepr1 to dblDepr12. Each
        ' period i selects its own columns and keeps only the cards with nonzero depreciation in
        ' that month.
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            ' The union separator is added only when text already exists, so the first SELECT has
            ' no leading UNION ALL.
            If sqlText <> "" Then
                sqlText &= vbCrLf
                sqlText &= vbCrLf & "union all"
            End If

            sqlText &= vbCrLf & " select " & i & AppendColName("FAPeriod")
            ' Adding one month to the first of month i and subtracting a day gives the month's
            ' last day. Period 2 therefore yields the 28th or 29th of February, depending on
            ' CurrentRowItem.Year.
            sqlText &= vbCrLf & ",'" & Format(DateAdd("m", 1, DateSerial(CurrentRowItem.Year, i, 1)).AddDays(-1), "yyyy-MM-dd") & "'" & AppendColName("FADate")

            sqlText &= vbCrLf & ",sCardNum" & AppendColName("FACardNo")
            sqlText &= vbCrLf & ",dblMonthValue" & i & AppendColName("FABegOrgValue")
            sqlText &= vbCrLf & ",dblDeprRate" & i & AppendColName("FACurRate")
            sqlText &= vbCrLf & ",dblDepr" & i & AppendColName("FACurDepr")
            sqlText &= vbCrLf & ",''" & AppendColName("FAGroup")
            sqlText &= vbCrLf & ",''" & AppendColName("FAGroupNum")
            sqlText &= vbCrLf & " from fa_DeprTransactions"
            sqlText &= vbCrLf & " where dblDepr" & i & " <> 0"
        Next
        sqlText &= vbCrLf
        ' The ORDER BY closes the whole union and sorts by period, then card number.
        sqlText &= vbCrLf & " order by 1,3"

        TransferFA_Depreciation = Me.CurrentTransfer.TranData(sqlText)

    End Function

End Class
