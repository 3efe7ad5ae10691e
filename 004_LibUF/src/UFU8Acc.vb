' Connects one accounting data source, kept in Access databases, to the LibFinCollect collection
' pipeline. Initial sets the database type, the file-picker filters and the table checks.
' InstallResults and AutoGet find the system database path. GetAccounts, GetYears and GetPeriods
' list the account sets, years and periods, building MainConn and each account's ItemConn on the
' way. Each Transfer method builds one Jet SQL string, passes it to CurrentTransfer.TranData and
' returns its result. TransferDefine must run before the inventory and fixed-asset transfers,
' because it fills the ExpPara entries "sVersion", "BegDate" and "EndDate" that those methods
' read.
Imports Std
Imports Core
Imports Core.Enums
Imports Extend
''' <summary>
''' Overrides the LibFinCollect hooks for this data source. All shared state lives in base members:
''' CurrentMainConfig holds the connection settings and MainConn, and CurrentRowItem holds the
''' selected account, its ItemConn, the year and period range, and ExpPara.
''' </summary>
Public Class UFU8Acc
    Inherits LibFinCollect
    ''' <summary>
    ''' Runs before any query. It fixes the provider as Access and fills the file filters and four
    ''' check lists. Each Std.Checker pairs a numeric code with a table or column name. Nothing in
    ''' this file reads or interprets those codes; they are only registered.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSAccess
        ' Two file types are offered to the picker. Both use False as the third argument.
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("用友帐套文件 (UFSystem.MDB)", "UFSystem.MDB", False))
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("用友数据文件 (UFData.mdb)", "UFData.mdb", False))

        ' General-ledger checks. One code can be paired with several names; 105, for example,
        ' appears with three.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "code"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GL_accsum"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "Code"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GL_accass"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "GL_accsum"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "Code"))
        ' This entry pairs its code with an empty name.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, ""))

        ' Codes 108 and 109 each list the same five tables. These are the Vendor, Customer,
        ' Department, Person and fItem sources that TransferProject and TransferProjectType turn
        ' into project items.
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "Vendor"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "Customer"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "Department"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "Person"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "fItem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "Vendor"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "Customer"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "Department"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "Person"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "fItem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "dsign"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_accvouch"))

        ' Inventory checks name the tables that the IC transfer methods below read, such as
        ' IA_Summary, RdRecord, TransVouch and the purchase and sales invoice tables.
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(206, "IA_Summary"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "Rd_Style"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "RdRecord"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(204, "TransVouch"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "PurBillVouch"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "PurBillVouchs"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "Ap_VouchType"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "Inventory"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(209, "Vendor"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(201, "InventoryClass"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(203, "Inventory"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "RdRecord"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "RdRecords"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "Vendor"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "Customer"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "TransVouch"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(207, "TransVouchs"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "SaleBillVouch"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "SaleBillVouchs"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "Ap_VouchType"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "Inventory"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(210, "Customer"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(205, "Warehouse"))
        CurrentMainConfig.CheckService.ICChecker.Add(New Std.Checker(202, ""))

        ' Fixed-asset checks cover the four fa_ tables that TransferFA_Cate, TransferFA_Card and
        ' TransferFA_Depreciation query.
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "fa_Cards"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "fa_Depreciations"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "fa_AssetTypes"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "fa_Cards"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, "fa_AssetTypes"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "fa_DeprTransactions"))

        ' Wage checks list the six WA_ tables that TransferWage joins.
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, "WA_GZItem"))
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, "WA_GZtblset"))
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, "WA_GZData"))
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, "WA_psn"))
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, "WA_grade"))
        CurrentMainConfig.CheckService.WageChecker.Add(New Std.Checker(301, "WA_account"))
    End Sub

    ''' <summary>
    ''' Copies the selected search result's Parameter into ConnectParamter.DataBase even when it is
    ''' empty. It reports success only for a non-empty path. With an empty path, GetAccounts later
    ''' returns Nothing.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean

        Dim isOK As Boolean = False
        CurrentMainConfig.ConnectParamter.DataBase = CurrentSearchResult.Parameter

        If CurrentSearchResult.Parameter <> "" Then
            isOK = True
        End If

        Return isOK
    End Function
    ''' <summary>
    ''' Lists the install subkeys in the local-machine registry and reads each one's
    ''' CurrentInstGroup value. The first subkey with a non-empty group yields a single
    ''' SearchParameter, and the loop stops there. The result therefore holds zero or one entry, and
    ''' an empty key list gives an empty list.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of SearchParameter)

        Dim outList As List(Of SearchParameter) = Nothing
        Dim k As Long
        Dim fDBName As String
        Dim fcomname As String
        Dim fresult As New List(Of SearchParameter)
        Dim f As String() = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\UfSoft\UfErp-M\8.0\Install")
        For k = 0 To f.Length - 1
            fcomname = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\UfSoft\UfErp-M\8.0\Install\" & f(k) & "\CurrentInstGroup", "")
            If fcomname <> "" Then
                ' The database path does not depend on the subkey. It is always
                ' UFSystem\UFSystem.MDB under the Windows system folder, for example
                ' C:\Windows\System32\UFSystem\UFSystem.MDB.
                fDBName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\UFSystem\UFSystem.MDB"
                If fcomname = "" Then fcomname = f(k)
                fresult.Add(New SearchParameter(fcomname, fDBName))
                ' Stops after the first usable installation, so any later subkeys are never
                ' reported.
                Exit For
            End If
        Next
        outList = fresult

        Return outList
    End Function

    ''' <summary>
    ''' Returns Nothing when no database path is set, and otherwise returns a list that may be
    ''' empty. In OrgName mode the path is the system database: each UA_Account row becomes one item
    ''' whose ItemConn opens that account's own data file. In any other mode the path itself is
    ''' treated as a single account's data file.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim outObj As List(Of Std.FinRowItem) = Nothing

        If CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then Return outObj

        ' MainConn is rebuilt here on the chosen MDB file. GetYears and GetPeriods query through
        ' MainConn, so this method must run before them.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.MDBFile, CurrentMainConfig.ConnectParamter.DataBase)
        outObj = New List(Of Std.FinRowItem)
        If AccountLoadCate = Std.StdEnum.LoadCate.OrgName Then

            Dim fSql As String
            Dim AccTable As DataTable
            Dim Counter As Integer
            ' Column positions used below: 0 is the account id, 1 and 2 both hold the name (the
            ' loop reads position 2), and 3 is the account's data path. Rows with an empty id are
            ' excluded, and the rest are sorted by id.
            fSql = "SELECT cAcc_ID"
            fSql &= vbCrLf & ",cacc_Name"
            fSql &= vbCrLf & ",cacc_Name "
            fSql &= vbCrLf & ",cAcc_Path "
            fSql &= vbCrLf & " from UA_Account "
            fSql &= vbCrLf & " WHERE cAcc_ID<>''"
            fSql &= vbCrLf & " ORDER BY 1"
            CurrentMainConfig.MainConn.CommandText = fSql
            AccTable = CurrentMainConfig.MainConn.GetDataTable

            ' An empty or missing table sets Counter to 0. The method then returns an empty list,
            ' not Nothing.
            If CheckEmpty(AccTable) Then
                Counter = 0
            Else
                Counter = AccTable.Rows.Count
            End If

            Dim tItem As Std.FinRowItem
            For i As Integer = 0 To Counter - 1
                tItem = New Std.FinRowItem
                tItem.Code = FormatValue(AccTable.Rows(i).Item(0), iDataFormat.iString, Nothing, -1)
                tItem.Name = FormatValue(AccTable.Rows(i).Item(2), iDataFormat.iString, Nothing, -1)
                ' "vAcct.Item(0)" keeps the account id that GetYears, GetPeriods and
                ' TransferDefine use as the cAcc_ID filter. The version and date entries start at
                ' 0 here and are overwritten in TransferDefine.
                tItem.ExpPara.Add("CompanyName", AccTable.Rows(i).Item(2))
                tItem.ExpPara.Add("vAcct.Item(0)", AccTable.Rows(i).Item(0))
                tItem.ExpPara.Add("sVersion ", 0)
                tItem.ExpPara.Add("BegDate", 0)
                tItem.ExpPara.Add("EndDate", 0)
                ' Each account gets its own connection to the file at cAcc_Path. Every per-account
                ' query, including OnGetU8Option and all Transfer methods, runs on ItemConn, not
                ' on MainConn.
                tItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.MDBFile, FormatValue(AccTable.Rows(i).Item(3), iDataFormat.iString, Nothing, -1))

                outObj.Add(tItem)
            Next
        Else
            ' In single-file mode the account id is empty. Name and CompanyName come from the path
            ' through GetPathWithOutSeparator, and ItemConn opens the same file as MainConn.
            Dim tItem As New Std.FinRowItem
            tItem.Code = ""
            tItem.Name = FileOperator.GetPathWithOutSeparator(CurrentMainConfig.ConnectParamter.DataBase)
            tItem.ExpPara.Add("CompanyName", FileOperator.GetPathWithOutSeparator(CurrentMainConfig.ConnectParamter.DataBase))
            tItem.ExpPara.Add("vAcct.Item(0)", "")
            tItem.ExpPara.Add("sVersion ", 0)
            tItem.ExpPara.Add("BegDate", 0)
            tItem.ExpPara.Add("EndDate", 0)
            tItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.MDBFile, FormatValue(CurrentMainConfig.ConnectParamter.DataBase, iDataFormat.iString, Nothing, -1))
            outObj.Add(tItem)
        End If
        Return outObj
    End Function

    ''' <summary>
    ''' Always returns an empty string. The only company name this class records is the ExpPara
    ''' "CompanyName" entry set in GetAccounts.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every year from the smallest to the largest year found, with no gaps. If min is Y
    ''' and max is Y+2, the list is Y, Y+1, Y+2. In OrgName mode the bounds come from UA_Period for
    ''' the current account. Otherwise they come from the iSystemYear option in AccInformation. Both
    ''' queries run on MainConn.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim outObj As List(Of Integer) = Nothing
        Dim fSql As String
        Dim MinYear As Integer
        Dim MaxYear As Integer
        Dim yTable As DataTable

        If AccountLoadCate = StdEnum.LoadCate.OrgName Then
            fSql = "select distinct min(iYear),max(iYear) "
            fSql &= vbCrLf & " from UA_Period "
            fSql &= vbCrLf & " where cAcc_ID='" & FormatValue(CurrentRowItem.ExpPara.Item("vAcct.Item(0)"), iDataFormat.iText, Nothing, -1) & "'"
            CurrentMainConfig.MainConn.CommandText = fSql
            yTable = CurrentMainConfig.MainConn.GetDataTable

            ' Exit Function leaves outObj unset, so an empty result makes the method return
            ' Nothing rather than an empty list.
            If CheckEmpty(yTable) Then Exit Function

            MinYear = FormatValue(yTable.Rows(0).Item(0), iDataFormat.iText, Nothing, -1)
            MaxYear = FormatValue(yTable.Rows(0).Item(1), iDataFormat.iText, Nothing, -1)

            Dim pList As New List(Of Integer)

            For k As Integer = MinYear To MaxYear
                pList.Add(k)
            Next
            outObj = pList

        Else

            fSql = "select min(cValue),max(cValue) from AccInformation where cSysID='AA' and cName='iSystemYear'"
            CurrentMainConfig.MainConn.CommandText = fSql
            yTable = CurrentMainConfig.MainConn.GetDataTable

            If CheckEmpty(yTable) Then Exit Function

            MinYear = FormatValue(yTable.Rows(0).Item(0), iDataFormat.iText, Nothing, -1)
            MaxYear = FormatValue(yTable.Rows(0).Item(1), iDataFormat.iText, Nothing, -1)

            Dim pList As New List(Of Integer)

            For i As Integer = MinYear To MaxYear
                pList.Add(i)
            Next
            outObj = pList
        End If


        Return outObj
    End Function

    ''' <summary>
    ''' In OrgName mode, returns the UA_Period ids for the account in BegYear from BegPeriod upward,
    ''' in the order the query returns them. With BegPeriod 4 and twelve periods, that gives 4 to
    ''' 12. An empty result returns Nothing. Any other mode always returns the fixed months 1 to 12.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim outObj As List(Of Integer) = Nothing
        Dim rSQL As String
        Dim rResult
        If AccountLoadCate = StdEnum.LoadCate.OrgName Then
            rSQL = "Select iID"
            rSQL &= vbCrLf & " From UA_Period"
            rSQL &= vbCrLf & " Where cAcc_id='" & FormatValue(CurrentRowItem.ExpPara.Item("vAcct.Item(0)"), iDataFormat.iText, Nothing, -1) & "'"
            rSQL &= vbCrLf & " and iYear=" & CurrentRowItem.BegYear
            rSQL &= vbCrLf & " and iID>=" & CurrentRowItem.BegPeriod
            CurrentMainConfig.MainConn.CommandText = rSQL
            ' rResult is declared without a type, so Rows and Item are resolved late, at run time.
            rResult = CurrentMainConfig.MainConn.GetDataTable

            If Common.CheckEmpty(rResult) Then Exit Function

            outObj = New List(Of Integer)
            For i As Integer = 0 To rResult.Rows.Count - 1
                outObj.Add(rResult.Rows(i).Item(0))
            Next
        Else

            outObj = New List(Of Integer)

            For i As Integer = 1 To 12
                outObj.Add(i)
            Next

        End If
        Return outObj
    End Function

    ''' <summary>
    ''' Must run before the IC and FA transfers, because it stores the version flag and the period
    ''' date range in ExpPara. TransferICItem and the purchase and sales transfers compare sVersion
    ''' with 8.5, while TransferICBussType and TransferICList compare it with 10. The date pair
    ''' bounds the list, invoice and card queries.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Dim BegDate As String = ""
        Dim EndDate As String = ""

        CurrentRowItem.ExpPara.Item("sVersion") = FormatValue(OnGetU8Option("AA", "VersionFlag"), iDataFormat.iString, Nothing, -1)

        ' BegDate and EndDate start empty and are passed ByRef. If the UA_Period lookups find
        ' nothing, OnGetPeriodDate builds calendar dates instead.
        OnGetPeriodDate(FormatValue(CurrentRowItem.ExpPara.Item("vAcct.Item(0)"), iDataFormat.iText, Nothing, -1), CurrentRowItem.Year, ePeriodType.iMonthIndex, 0, CurrentRowItem.BegPeriod, CurrentRowItem.EndPeriod, BegDate, EndDate)
        CurrentRowItem.ExpPara.Item("BegDate") = BegDate
        CurrentRowItem.ExpPara.Item("EndDate") = EndDate

        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' The period SQL comes from the base GetPeriodSQL, using month-index periods and 0 as the day
    ''' count.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim outVar As Boolean = False

        outVar = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.iMonthIndex, 0))

        Return outVar
    End Function

    ''' <summary>
    ''' Turns Nothing or DBNull into "" and doubles every single quote, so O'Neil becomes O''Neil
    ''' and still fits inside a quoted SQL literal.
    ''' </summary>
    Private Function SqlText(ByVal sValue As Object) As String
        If sValue Is Nothing OrElse IsDBNull(sValue) Then Return ""
        Return Replace(CStr(sValue), "'", "''")
    End Function

    ''' <summary>
    ''' Reads one cValue from AccInformation for a system id and option name, using the current
    ''' account's ItemConn. It returns "" when the value formats to an empty string. GetAccounts
    ''' must already have set CurrentRowItem.ItemConn.
    ''' </summary>
    Private Function OnGetU8Option(ByVal sCategory As String, ByVal sKey As String) As String
        Dim outVar As String = ""
        Dim fSQL As String

        fSQL = "Select cValue "
        fSQL &= vbCrLf & " from AccInformation"
        fSQL &= vbCrLf & " where cSysID='" & SqlText(sCategory) & "'"
        fSQL &= vbCrLf & " and cName='" & SqlText(sKey) & "'"
        CurrentRowItem.ItemConn.CommandText = fSQL
        Dim rValue As String = Common.FormatValue(CurrentRowItem.ItemConn.GetValue.ToString, iDataFormat.iString, Nothing, -1)
        If Not rValue = "" Then outVar = rValue

        Return outVar
    End Function
    ''' <summary>
    ''' Returns the first citemcode in the named table, or "". Callers treat a non-empty result as
    ''' proof that the table has at least one item row. The table name is inserted into the SQL as
    ''' given.
    ''' </summary>
    Private Function OnIsExistItemClass(ByVal sTable As String) As String
        Dim outVar As String = ""
        Dim fSQL As String
        fSQL = "SELECT Top 1 citemcode"
        fSQL &= vbCrLf & " FROM " & sTable

        CurrentRowItem.ItemConn.CommandText = fSQL
        Dim rValue As String = Common.FormatValue(CurrentRowItem.ItemConn.GetValue.ToString, iDataFormat.iString, Nothing, -1)
        If Not rValue = "" Then outVar = rValue

        Return outVar
    End Function
    Protected Overrides Function TransferProject() As Boolean

        Dim fSql As String
        Dim fProj As String
        fProj = ""
        fProj = ""
        fProj &= vbCrLf & " SELECT " & "'S'" & AppendColName("ProjTypeCode")
        fProj &= vbCrLf & "," & "cVenCode" & AppendColName("ProjCode")
        fProj &= vbCrLf & "," & "cVenName" & AppendColName("ProjName")
        fProj &= vbCrLf & "," & "''" & AppendColName("ProjParentCode")
        fProj &= vbCrLf & "," & "1" & AppendColName("ProjLevel")
        fProj &= vbCrLf & "," & "1" & AppendColName("ProjIsDetail")
        fProj &= vbCrLf & " FROM Vendor"
        fProj &= vbCrLf & " where cVenCode <> ''"
        fProj &= vbCrLf & " union all"
        fProj &= vbCrLf & " SELECT 'C'"
        fProj &= vbCrLf & "," & "cCusCode"
        fProj &= vbCrLf & "," & "cCusName"
        fProj &= vbCrLf & "," & "''"
        fProj &= vbCrLf & ",1"
        fProj &= vbCrLf & ",1"
        fProj &= vbCrLf & " FROM Customer"
        fProj &= vbCrLf & " where cCusCode <> ''"
        fProj &= vbCrLf & " union all"
        fProj &= vbCrLf & " SELECT 'D'"
        fProj &= vbCrLf & "," & "cDepCode"
        fProj &= vbCrLf & "," & "cDepName"
        ' The department parent-code expression comes from SQLOperator.GetParentCode. It receives
        ' the column name and the cDepLevel option text, which is read through ItemConn while the
        ' string is being built. The other branches use ''.
        fProj &= vbCrLf & "," & SQLOperator.GetParentCode(CurrentMainConfig.DataBaseType, "cDepCode", OnGetU8Option("AA", "cDepLevel"), "")
        fProj &= vbCrLf & "," & "iDepGrade"
        fProj &= vbCrLf & "," & "bDepEnd"
        fProj &= vbCrLf & " FROM Department"
        fProj &= vbCrLf & " where cDepCode <> ''"
        fProj &= vbCrLf & " union all"
        fProj &= vbCrLf & " SELECT 'P'"
        fProj &= vbCrLf & "," & "cPersonCode"
        fProj &= vbCrLf & "," & "cPersonName"
        fProj &= vbCrLf & "," & "''"
        fProj &= vbCrLf & "," & "1"
        fProj &= vbCrLf & "," & "1"
        fProj &= vbCrLf & " FROM Person"
        fProj &= vbCrLf & " where cPersonCode <> ''"

        ' fItem pairs each item class with the table that holds its items. Rows with an empty
        ' class are skipped.
        fSql = "select citem_class,ctable "
        fSql &= " from fItem"
        fSql &= " where citem_class <> ''"
        fSql &= " order by 1"
        CurrentRowItem.ItemConn.CommandText = fSql
        Dim rTable
        rTable = CurrentRowItem.ItemConn.GetDataTable
        If Not CheckEmpty(rTable) Then
            For i = 0 To rTable.Rows.Count - 1
                ' A class whose table returns no citemcode row adds no branch. This also keeps the
                ' union length tied to the classes that actually have data.
                If OnIsExistItemClass(rTable.Rows(i).Item(1)) <> "" Then
                    fProj &= vbCrLf & " union all"
                    Select Case LCase(FormatValue(rTable.Rows(i).Item(1), iDataFormat.iString, "", -1))
                        Case "inventory"
                            fProj &= vbCrLf & " SELECT 'I" & rTable.Rows(i).Item(0) & "'"
                            fProj &= vbCrLf & "," & "cInvCode"
                            fProj &= vbCrLf & "," & "cInvName"
                            fProj &= vbCrLf & "," & "''"
                            fProj &= vbCrLf & ",1"
                            fProj &= vbCrLf & ",1"
                            fProj &= vbCrLf & " FROM " & rTable.Rows(i).Item(1)
                            fProj &= vbCrLf & " where cInvCode <> ''"
                        Case Else
                            fProj &= vbCrLf & " SELECT 'I" & rTable.Rows(i).Item(0) & "'"
                            fProj &= vbCrLf & "," & "citemcode"
                            fProj &= vbCrLf & "," & "citemname"
                            fProj &= vbCrLf & "," & "''"
                            fProj &= vbCrLf & ",1"
                            fProj &= vbCrLf & ",1"
                            fProj &= vbCrLf & " FROM " & rTable.Rows(i).Item(1)
                            fProj &= vbCrLf & " where citemcode <> ''"
                    End Select
                End If
            Next
        End If

        ' This ordering applies to the whole union: first by type code, then by project code.
        fProj &= vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(fProj)
    End Function

    ''' <summary>
    ''' Emits one row per project type. A SELECT DISTINCT of a constant from a table returns one row
    ''' when the table has rows and none when it is empty, so an empty Customer table produces no C
    ''' type. fItem adds one I-prefixed type per class, named by citem_name.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim fProj As String

        fProj = ""
        fProj = ""
        fProj &= vbCrLf & " SELECT distinct " & "'S'" & AppendColName("ProjTypeCode")
        fProj &= vbCrLf & ",'供应商'" & AppendColName("ProjTypeName")
        fProj &= vbCrLf & " FROM Vendor"
        fProj &= vbCrLf & " union all"
        fProj &= vbCrLf & " SELECT distinct 'C','客户'"
        fProj &= vbCrLf & " FROM Customer"
        fProj &= vbCrLf & " union all"
        fProj &= vbCrLf & " SELECT distinct 'D','部门'"
        fProj &= vbCrLf & " FROM Department"
        fProj &= vbCrLf & " union all"
        fProj &= vbCrLf & " SELECT distinct 'P','人员'"
        fProj &= vbCrLf & " FROM Person"
        fProj &= vbCrLf & " union all"
        fProj &= vbCrLf & " SELECT 'I' + citem_class ,citem_name"
        fProj &= vbCrLf & " FROM fItem"

        fProj &= vbCrLf & " ORDER BY 1"
        Return CurrentTransfer.TranData(fProj)
    End Function

    ''' <summary>
    ''' Maps each account in code to its category, normal side and up to five project slots.
    ''' GetSQLCase turns four cclass texts into 1 to 4 and any other value into 5. AcctDC is 1 when
    ''' bproperty is true and -1 otherwise. Slots 1 to 5 line up with ProjCode1 to ProjCode5 in
    ''' TransferBalance and TransferVoucher: supplier, customer, department, person and item.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim fSql As String
        fSql = ""
        fSql = "SELECT  distinct ccode" & AppendColName("AcctCode")
        fSql &= vbCrLf & ",ccode_name" & AppendColName("AcctName")
        fSql = fSql & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "cclass='资产'", "1", "cclass ='负债'", "2", "cclass ='权益'", "3", "cclass ='成本'", "4", "5") & AppendColName("AcctCate")
        fSql = fSql & vbCrLf & ",iif(bproperty,1,-1)" & AppendColName("AcctDC")
        ' Jet booleans are -1 for True, so abs() turns each flag into 1. Slot 3 ('D') counts once
        ' when department or person is set, and person also fills slot 4 ('P') below. For example,
        ' bsup and bperson set give 1 + 2 = 3.
        fSql = fSql & vbCrLf & ",abs(bsup)+abs(bcus)+abs(bdept or bperson)+abs(bperson)+abs(bitem) " & AppendColName("AcctProjCount")
        fSql = fSql & vbCrLf & ",iif(bsup,'S',NULL) " & AppendColName("AcctProjTypeCode1")
        fSql = fSql & vbCrLf & ",iif(bcus,'C',NULL) " & AppendColName("AcctProjTypeCode2")
        fSql = fSql & vbCrLf & ",iif(bdept or bperson,'D',NULL) " & AppendColName("AcctProjTypeCode3")
        fSql = fSql & vbCrLf & ",iif(bperson,'P',NULL) " & AppendColName("AcctProjTypeCode4")
        fSql = fSql & vbCrLf & ",iif(bitem,'I' + cass_item,NULL) " & AppendColName("AcctProjTypeCode5")
        fSql &= vbCrLf & " FROM code"
        fSql &= vbCrLf & " Order by ccode"

        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Builds opening balances for BegPeriod. GL_accsum gives account-level rows with null project
    ''' codes, and GL_accass gives rows split by the five project ids. The account's normal side is
    ''' chosen from bproperty, and an amount keeps its sign only when cbegind_c names that same
    ''' side. For example, mb 500 on an account whose side differs from cbegind_c becomes -500.
    ''' Quantities follow the same rule.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim fBal As String
        fBal = ""
        fBal = "SELECT b.ccode" & AppendColName("AcctCode")
        fBal = fBal & vbCrLf & ",NULL" & AppendColName("ProjCode1")
        fBal = fBal & vbCrLf & ",NULL" & AppendColName("ProjCode2")
        fBal = fBal & vbCrLf & ",NULL" & AppendColName("ProjCode3")
        fBal = fBal & vbCrLf & ",NULL" & AppendColName("ProjCode4")
        fBal = fBal & vbCrLf & ",NULL" & AppendColName("ProjCode5")
        fBal = fBal & vbCrLf & ",b.mb * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)" & AppendColName("BegBal")
        fBal = fBal & vbCrLf & ",b.nb_s * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)" & AppendColName("BegQty")

        fBal = fBal & vbCrLf & " FROM GL_accsum b "
        fBal = fBal & vbCrLf & " inner JOIN Code a ON b.ccode=a.ccode "
        ' The period filter depends on the table's schema. With an iYPeriod column, the literal is
        ' the year digits followed by the two-digit period, so period 3 ends in 03. Without it,
        ' only iPeriod is compared.
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GL_accsum", "iYPeriod") Then
            fBal = fBal & vbCrLf & " Where b.iYPeriod = " & CurrentRowItem.Year & Format(CurrentRowItem.BegPeriod, "00")
        Else
            fBal = fBal & vbCrLf & " Where b.iPeriod = " & CurrentRowItem.BegPeriod
        End If
        ' UNION, not UNION ALL, so identical rows from the two parts collapse into one.
        fBal = fBal & vbCrLf & " UNION  "
        fBal = fBal & vbCrLf & " SELECT b.ccode"
        fBal = fBal & vbCrLf & ",b.csup_id "        '供应商
        fBal = fBal & vbCrLf & ",b.ccus_id "        '客户
        fBal = fBal & vbCrLf & ",b.cdept_id "
        fBal = fBal & vbCrLf & ",b.cperson_id "
        fBal = fBal & vbCrLf & ",b.citem_id "
        fBal = fBal & vbCrLf & ",b.mb * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
        fBal = fBal & vbCrLf & ",b.nb_s * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)"
        fBal = fBal & vbCrLf & " FROM GL_accass b"
        fBal = fBal & vbCrLf & " inner JOIN code a ON b.ccode=a.ccode  "
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GL_accass", "iYPeriod") Then
            fBal = fBal & vbCrLf & " Where b.iYPeriod = " & CurrentRowItem.Year & Format(CurrentRowItem.BegPeriod, "00")
        Else
            fBal = fBal & vbCrLf & " Where b.iPeriod = " & CurrentRowItem.BegPeriod
        End If
        fBal = fBal & vbCrLf & " Order by 1,2,3,4,5,6"


        Return CurrentTransfer.TranData(fBal)
    End Function

    ''' <summary>
    ''' Returns one row per account and period from BegPeriod to EndPeriod. The opening amount and
    ''' quantity are signed by the same side rule as TransferBalance, and the period's debit and
    ''' credit amounts and quantities are added. With iYPeriod, periods 3 to 6 become the range from
    ''' year-plus-03 to year-plus-06.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim fBal As String
        fBal = ""
        fBal = " SELECT b.ccode" & AppendColName("Code")
        fBal = fBal & vbCrLf & ",b.iperiod" & AppendColName("IntPeriod")
        fBal = fBal & vbCrLf & ",b.mb * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)" & AppendColName("BegBal")
        fBal = fBal & vbCrLf & ",b.nb_s * iif(iif(a.bproperty,'借','贷')=b.cbegind_c,1,-1)" & AppendColName("BegQty")
        fBal = fBal & vbCrLf & ",b.md" & AppendColName("DebitBal")
        fBal = fBal & vbCrLf & ",b.mc" & AppendColName("CreditBal")
        fBal = fBal & vbCrLf & ",b.nd_s " & AppendColName("DebitQty")
        fBal = fBal & vbCrLf & ",b.nc_s " & AppendColName("CreditQty")
        fBal = fBal & vbCrLf & " FROM GL_accsum b"
        fBal = fBal & vbCrLf & " inner JOIN Code a ON b.ccode=a.ccode "
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "GL_accsum", "iYPeriod") Then
            fBal = fBal & vbCrLf & " WHERE b.iYPeriod BETWEEN " & CurrentRowItem.Year & Format(CurrentRowItem.BegPeriod, "00") & " AND " & CurrentRowItem.Year & Format(CurrentRowItem.EndPeriod, "00")
        Else
            fBal = fBal & vbCrLf & " WHERE b.iperiod BETWEEN " & CurrentRowItem.BegPeriod & " AND " & CurrentRowItem.EndPeriod
        End If

        fBal = fBal & vbCrLf & " ORDER BY 1,2"


        Return CurrentTransfer.TranData(fBal)
    End Function

    ''' <summary>
    ''' Reads voucher lines from GL_accvouch. A line is kept only when its period is inside the
    ''' range, its bill-date year equals CurrentRowItem.Year, and iflag is null. The five dimension
    ''' ids fill ProjCode1 to ProjCode5 in the same order as the account slots.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim fBal As String
        fBal = ""


        fBal = "SELECT null" & AppendColName("Flag")
        fBal = fBal & vbCrLf & ",v.dbill_date" & AppendColName("MakeDate")
        fBal = fBal & vbCrLf & ",v.iperiod" & AppendColName("IntPeriod")

        ' The existence test runs on ItemConn; when dsign is present the group shows its text
        ' instead of the code.
        If SQLOperator.CheckTable(CurrentRowItem.ItemConn, "dsign") Then
            fBal = fBal & vbCrLf & ",(select top 1 ctext from dsign where csign =v.csign)" & AppendColName("VchGroup")
        Else
            fBal = fBal & vbCrLf & ",v.csign" & AppendColName("VchGroup")
        End If

        fBal = fBal & vbCrLf & ",v.ino_id" & AppendColName("GroupNum")
        fBal = fBal & vbCrLf & ",v.idoc" & AppendColName("AttachmentCount")
        fBal = fBal & vbCrLf & ",v.ccode" & AppendColName("AcctCode")
        fBal = fBal & vbCrLf & ",v.csup_id " & AppendColName("ProjCode1")
        fBal = fBal & vbCrLf & ",v.ccus_id " & AppendColName("ProjCode2")
        fBal = fBal & vbCrLf & ",v.cdept_id " & AppendColName("ProjCode3")
        fBal = fBal & vbCrLf & ",v.cperson_id " & AppendColName("ProjCode4")
        fBal = fBal & vbCrLf & ",v.citem_id " & AppendColName("ProjCode5")
        fBal = fBal & vbCrLf & ",v.cdigest" & AppendColName("Summary")
        fBal = fBal & vbCrLf & ",v.md" & AppendColName("DebitBal")
        fBal = fBal & vbCrLf & ",v.mc" & AppendColName("CreditBal")
        fBal = fBal & vbCrLf & ",v.nd_s" & AppendColName("DebitQty")
        fBal = fBal & vbCrLf & ",v.nc_s" & AppendColName("CreditQty")
        fBal = fBal & vbCrLf & ",v.cbill " & AppendColName("MakeUser")
        ' inid is added without AppendColName. The final ORDER BY uses it to keep lines in order
        ' within each voucher.
        fBal &= vbCrLf & ",v.inid"
        fBal = fBal & vbCrLf & " FROM GL_accvouch v"
        fBal = fBal & vbCrLf & " Where (v.iperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & ")"
        fBal = fBal & vbCrLf & " and Year(v.dbill_date)=" & CurrentRowItem.Year & " and v.iflag is null "

        ' Sorting uses the raw csign code, even when the VchGroup column shows dsign text.
        fBal = fBal & vbCrLf & " Order by v.iperiod,v.csign,v.ino_id,v.inid"


        Return CurrentTransfer.TranData(fBal)
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim fSql As String
        fSql = ""

        ' Exports each inventory class code and name from InventoryClass in code order.
        fSql = "SELECT cInvCCode" & AppendColName("ICCode")
        fSql = fSql & vbCrLf & ",cInvCName" & AppendColName("ICName")
        fSql &= vbCrLf & " FROM InventoryClass "
        fSql &= vbCrLf & " Order by cInvCCode"


        Return CurrentTransfer.TranData(fSql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim fSql As String
        fSql = ""
        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Builds inventory items. From version 8.5, the unit comes from ComputationUnit joined on
    ''' cComUnitCode; earlier versions use cInvM_Unit. The u alias exists only when the join at the
    ''' FROM clause is added, so the two version tests must agree. ICTypeCode is always ''.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim fSql As String
        fSql = ""

        fSql = "SELECT i.cInvCode" & AppendColName("ICItemCode")
        fSql = fSql & vbCrLf & ",i.cInvName" & AppendColName("ICItemName")
        fSql = fSql & vbCrLf & ",i.cInvCCode" & AppendColName("ICCateCode")
        fSql = fSql & vbCrLf & ",''" & AppendColName("ICTypeCode")
        fSql = fSql & vbCrLf & ",i.cInvStd" & AppendColName("ICItemModel")
        If CurrentRowItem.ExpPara.Item("sVersion") >= 8.5 Then
            fSql = fSql & vbCrLf & ",u.cComunitName" & AppendColName("ICItemUnit")
        Else
            fSql = fSql & vbCrLf & ",i.cInvM_Unit" & AppendColName("ICItemUnit")
        End If

        fSql = fSql & vbCrLf & ",i.iInvRCost" & AppendColName("PlanPrice")
        fSql = fSql & vbCrLf & ",i.iInvSCost" & AppendColName("SalePrice")
        fSql = fSql & vbCrLf & ",i.iInvSPrice" & AppendColName("BuyPrice")
        If CurrentRowItem.ExpPara.Item("sVersion") < 8.5 Then
            fSql = fSql & vbCrLf & ",0" & AppendColName("PriceFlag")
        Else
            ' Five valuation-method texts map to 1, 4, 5, 6 and 3 in the order listed, and any
            ' other value maps to 2. Before 8.5, every item gets PriceFlag 0.
            fSql = fSql & vbCrLf & "," & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "i.cValueType='计划价法'", "1", "i.cValueType='先进先出法'", "4", "i.cValueType='后进先出法'", "5", "i.cValueType='个别计价法'", "6", "i.cValueType='移动平均法'", "3", "2") & AppendColName("PriceFlag")
        End If

        fSql = fSql & vbCrLf & " FROM Inventory i"
        If CurrentRowItem.ExpPara.Item("sVersion") >= 8.5 Then
            fSql = fSql & vbCrLf & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        fSql &= vbCrLf & " Order by i.cInvCode"

        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Lists each warehouse code and name once, sorted by code.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim fSql As String
        fSql = ""

        fSql = "SELECT distinct cWhCode" & AppendColName("ICStockCode")
        fSql = fSql & vbCrLf & ",cWhName" & AppendColName("ICStockName")
        fSql = fSql & vbCrLf & " FROM Warehouse"

        fSql = fSql & vbCrLf & " Order by cWhCode "

        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Builds three groups of business types. The first holds Rd_Style leaf categories, coded
    ''' cRdCode. The second holds voucher types from receipt/issue rows that have no cRdCode, one
    ''' per type and flag, named with max(cBusType). The third is one fixed transfer row. bRdFlag
    ''' true gives flag 0 and false gives 1. With the provider set in Initial, the Access iif
    ''' branches apply.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim fSql As String
        fSql = ""

        fSql = "SELECT distinct cRdCode" & AppendColName("ICBussCode")
        fSql = fSql & vbCrLf & ",cRdCode + '-' + cRdName" & AppendColName("ICBussName")

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSAccess Then
            fSql = fSql & vbCrLf & ",iif(bRdFlag,0,1) " & AppendColName("ICBussTypeFlag")
        Else
            fSql = fSql & vbCrLf & ",case when bRdFlag=1 then 0 else 1 end " & AppendColName("ICBussTypeFlag")
        End If

        fSql &= vbCrLf & " FROM Rd_Style "

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSAccess Then
            fSql = fSql & vbCrLf & " Where bRdEnd"
        Else
            fSql = fSql & vbCrLf & " Where bRdEnd=1 "
        End If

        fSql = fSql & vbCrLf & " union all"
        fSql = fSql & vbCrLf & " SELECT cVouchType"
        fSql = fSql & vbCrLf & ",cVouchType + '-' + max(cBusType)"

        If CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSAccess Then
            fSql = fSql & vbCrLf & ",iif(bRdFlag,0,1) "
        Else
            fSql = fSql & vbCrLf & ",case when bRdFlag=1 then 0 else 1 end "
        End If

        ' From version 10 the header table is RdRecord01, otherwise RdRecord. TransferICList makes
        ' the same switch.
        If CurrentRowItem.ExpPara.Item("sVersion") >= 10 Then
            fSql = fSql & vbCrLf & " FROM RdRecord01 "
        Else
            fSql = fSql & vbCrLf & " FROM RdRecord "
        End If

        fSql = fSql & vbCrLf & " WHERE cRdCode is null"
        fSql = fSql & vbCrLf & " GROUP BY cVouchType, bRdFlag"


        fSql = fSql & vbCrLf & " UNION ALL "
        ' Top 1 returns one row only when TransVouch has any rows. Its '######' code is the
        ' ICTypeCode that TransferICList gives every transfer line.
        fSql = fSql & vbCrLf & " Select Top 1 '######'"
        fSql = fSql & vbCrLf & ",'调拨出库'"
        fSql = fSql & vbCrLf & ",2 "
        fSql = fSql & vbCrLf & " From  TransVouch"

        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Returns the Jet expression for one month's opening figure: closing minus receipts plus
    ''' issues, summed over rows where iMonth equals the given month. For example, iNum 100, iINum
    ''' 30 and iONum 10 give 100 - 30 + 10 = 80. Each field goes through GetIsNull, so a Null field
    ''' counts as 0.
    ''' </summary>
    Private Function GetCurBeg(ByVal sEName As String, ByVal sIName As String, ByVal sOName As String, ByVal iMonth As Int64) As String
        Dim tValue As String
        tValue = GetIsNull(sEName) + " - " + GetIsNull(sIName) + " + " + GetIsNull(sOName)
        Return "Sum(iif(iMonth=" & iMonth & "," + tValue + ",0))"
    End Function

    ''' <summary>
    ''' Wraps a field as iif(Isnull(f), default, f). The default can be another column;
    ''' TransferICList uses this so a null m.cRdCode falls back to m.cVouchType.
    ''' </summary>
    Private Function GetIsNull(ByVal sFieldName As String, Optional ByVal sDefault As String = "0") As String
        Return "iif(Isnull(" + sFieldName + ")," + sDefault + "," + sFieldName + ")"
    End Function
    ''' <summary>
    ''' Sums a field, with Null read as 0, only over rows whose iMonth equals the given month. Rows
    ''' of other months add 0.
    ''' </summary>
    Private Function GetCurSum(ByVal sFieldName As String, ByVal iMonth As Int64) As String
        Return "Sum(iif(iMonth=" & iMonth & "," + GetIsNull(sFieldName) + ",0))"
    End Function
    ''' <summary>
    ''' Builds one SELECT per period k from BegPeriod to EndPeriod and joins them with UNION ALL.
    ''' Periods 3 to 5, for example, give three blocks. Each block groups IA_Summary rows with
    ''' iMonth up to k by cInvCode. Opening, current and ending figures use month k rows only, while
    ''' the ICSum columns add up every month through k. If BegPeriod exceeds EndPeriod, the SQL is
    ''' only the ORDER BY clause.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim fSql As String
        fSql = ""

        For k As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' The first block starts the string fresh, and each later block is preceded by UNION
            ' ALL.
            If k = CurrentRowItem.BegPeriod Then
                fSql = ""
            Else
                fSql &= vbCrLf & vbCrLf & " UNION ALL" & vbCrLf
            End If
            fSql = fSql & vbCrLf & " SELECT " & k & AppendColName("ICBalPeriod")
            fSql = fSql & vbCrLf & ",cInvCode" & AppendColName("ICItemCode")
            fSql = fSql & vbCrLf & "," + GetCurBeg("iNum", "iINum", "iONum", k) & AppendColName("ICBegQty")
            fSql = fSql & vbCrLf & "," + GetCurBeg("iMoney", "iIMoney", "iOMoney", k) & AppendColName("ICBegBal")
            fSql = fSql & vbCrLf & ",sum(" + GetIsNull("iINum") + ")" & AppendColName("ICSumRecQty")
            fSql = fSql & vbCrLf & ",sum(" + GetIsNull("iIMoney") + ")" & AppendColName("ICSumRecBal")
            fSql = fSql & vbCrLf & ",sum(" + GetIsNull("iONum") + ")" & AppendColName("ICSumSendQty")
            fSql = fSql & vbCrLf & ",sum(" + GetIsNull("iOMoney") + ")" & AppendColName("ICSumSendBal")
            fSql = fSql & vbCrLf & "," + GetCurSum("iINum", k) & AppendColName("ICRecQty")
            fSql = fSql & vbCrLf & "," + GetCurSum("iIMoney", k) & AppendColName("ICRecBal")
            fSql = fSql & vbCrLf & "," + GetCurSum("iONum", k) & AppendColName("ICSendQty")
            fSql = fSql & vbCrLf & "," + GetCurSum("iOMoney", k) & AppendColName("ICSendBal")
            ' The ending quantity and amount are the month-k iNum and iMoney values themselves,
            ' not values derived from the opening figure.
            fSql = fSql & vbCrLf & "," + GetCurSum("iNum", k) & AppendColName("ICEndQty")
            fSql = fSql & vbCrLf & "," + GetCurSum("iMoney", k) & AppendColName("ICEndBal")
            fSql = fSql & vbCrLf & "," + GetCurBeg("iDif", "iIDif", "iODif", k) & AppendColName("ICBegDiff")
            fSql = fSql & vbCrLf & ",sum(" + GetIsNull("iIDif") + ")" & AppendColName("ICSumRecDiff")
            fSql = fSql & vbCrLf & ",sum(" + GetIsNull("iODif") + ")" & AppendColName("ICSumSendDiff")
            fSql = fSql & vbCrLf & "," + GetCurSum("iIDif", k) & AppendColName("ICRecDiff")
            fSql = fSql & vbCrLf & "," + GetCurSum("iODif", k) & AppendColName("ICSendDiff")
            fSql = fSql & vbCrLf & "," + GetCurSum("iDif", k) & AppendColName("ICEndDiff")
            fSql = fSql & vbCrLf & " FROM IA_Summary"
            fSql = fSql & vbCrLf & " Where iMonth<=" & k
            fSql = fSql & vbCrLf & " GROUP BY cInvCode "

        Next

        ' Sorts the whole union by period, then by item code.
        fSql &= vbCrLf & " ORDER BY  1,2 "
        Return CurrentTransfer.TranData(fSql)
    End Function



    ''' <summary>
    ''' Looks up dBegin for BegPeriod and dEnd for EndPeriod in UA_Period, matched on the account id
    ''' and year, through ItemConn. Each result is kept only if it formats to a non-empty string.
    ''' Any date that is still empty or does not parse falls back to a calendar date. The account id
    ''' is inserted into the SQL without quote doubling.
    ''' </summary>
    Private Sub OnGetPeriodDate(ByVal sAccno As String, ByVal CurYear As Int64, ByVal iPeriodType As ePeriodType, ByVal iDays As Int64, ByVal BegPeriod As Int64, ByVal EndPeriod As Int64, ByRef BegDate As String, ByRef EndDate As String)
        Dim fGetPeriodDays As String
        fGetPeriodDays = "Select dBegin "
        fGetPeriodDays &= vbCrLf & " from UA_Period"
        fGetPeriodDays &= vbCrLf & " where Cacc_id='" & sAccno & "'"
        fGetPeriodDays &= vbCrLf & " and iYear=" & CurYear
        fGetPeriodDays &= vbCrLf & " and iID = " & BegPeriod
        CurrentRowItem.ItemConn.CommandText = fGetPeriodDays
        Dim tValue As String = Common.FormatValue(CurrentRowItem.ItemConn.GetValue, iDataFormat.iString, Nothing, -1)
        If Not tValue = "" Then BegDate = tValue
        If BegDate = "" Or Not IsDate(BegDate) Then
            ' The fallback start is the first day of BegPeriod. Period 4 gives the year, then
            ' -04-01.
            BegDate = Format(CurYear, "0000") & "-" & Format(BegPeriod, "00") & "-01"
        End If


        fGetPeriodDays = "Select dEnd "
        fGetPeriodDays &= vbCrLf & " from UA_Period"
        fGetPeriodDays &= vbCrLf & " where cAcc_id='" & sAccno & "'"
        fGetPeriodDays &= vbCrLf & " and iYear=" & CurYear
        fGetPeriodDays &= vbCrLf & " and iID = " & EndPeriod
        CurrentRowItem.ItemConn.CommandText = fGetPeriodDays
        tValue = Common.FormatValue(CurrentRowItem.ItemConn.GetValue, iDataFormat.iString, Nothing, -1)
        If Not tValue = "" Then EndDate = tValue
        If EndDate = "" Or Not IsDate(EndDate) Then
            ' Adding one month to the first of EndPeriod and then subtracting a day gives that
            ' month's last day. For EndPeriod 2, that is the 1st of March minus one day, so the
            ' 28th or 29th of February depending on the year.
            EndDate = Format(DateAdd("m", 1, DateSerial(CurYear, EndPeriod, 1)).AddDays(-1), "yyyy-MM-dd")
        End If
    End Sub

    ''' <summary>
    ''' Exports receipt/issue lines (RdRecord/RdRecords, or the 01 tables from version 10) and
    ''' transfer lines (TransVouch/TransVouchs) dated within the ExpPara date range. The list number
    ''' joins the warehouse code and document code. Transfer lines carry the '######' type, with the
    ''' in-warehouse as stock and the out-warehouse as the sending stock. Columns in the second
    ''' branch match the first by position.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim fSql As String
        fSql = ""

        fSql = "SELECT NULL" & AppendColName("ICListID")
        fSql = fSql & vbCrLf & "," + GetIsNull("m.cRdCode", "m.cVouchType") & AppendColName("ICTypeCode")
        fSql = fSql & vbCrLf & ",m.cWhCode + m.cCode " & AppendColName("ICListNo")
        fSql = fSql & vbCrLf & ",m.dDate" & AppendColName("ICListDate")
        fSql = fSql & vbCrLf & ",m.cWhCode" & AppendColName("ICStockCode")
        fSql = fSql & vbCrLf & ",''" & AppendColName("ICSendStockCode")
        ' When cCusCode is Null, the comparison is Null and iif takes the false branch, so the
        ' vendor name is used.
        fSql = fSql & vbCrLf & ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)" & AppendColName("ICCustomName")
        fSql = fSql & vbCrLf & ",f.cInvCode" & AppendColName("ICItemCode")
        fSql = fSql & vbCrLf & ",f.iUnitCost" & AppendColName("ICPrice")
        fSql = fSql & vbCrLf & ",f.iQuantity" & AppendColName("ICQty")
        fSql = fSql & vbCrLf & ",f.iPrice" & AppendColName("ICAmount")
        fSql = fSql & vbCrLf & ",0" & AppendColName("ICPlanPrice")
        fSql = fSql & vbCrLf & ",0" & AppendColName("ICPlanAmount")
        fSql = fSql & vbCrLf & ",m.cMemo" & AppendColName("ICSummary")
        fSql = fSql & vbCrLf & ",m.cMaker" & AppendColName("ICMaker")
        fSql = fSql & vbCrLf & ",f.AutoID"

        If CurrentRowItem.ExpPara.Item("sVersion") >= 10 Then
            ' Jet needs the parentheses to chain several joins. The two opening brackets here
            ' close before each LEFT JOIN that follows.
            fSql = fSql & vbCrLf & " FROM ((RdRecord01 m "
            fSql = fSql & vbCrLf & "  INNER JOIN RdRecords01 f ON m.ID = f.ID"
        Else
            fSql = fSql & vbCrLf & " FROM ((RdRecord m "
            fSql = fSql & vbCrLf & "  INNER JOIN RdRecords f ON m.ID = f.ID"
        End If
        fSql = fSql & vbCrLf & ") left join Vendor v ON v.cVenCode = m.cVenCode"
        fSql = fSql & vbCrLf & ") left join Customer c ON c.cCusCode = m.cCusCode"
        ' The dates come from TransferDefine. SqlText doubles any quotes, and cdate turns the text
        ' into a date for BETWEEN.
        fSql = fSql & vbCrLf & " WHERE (m.dDate BETWEEN cdate('" & SqlText(CurrentRowItem.ExpPara("BegDate")) & "') AND cdate('" & SqlText(CurrentRowItem.ExpPara("EndDate")) & "'))"

        fSql = fSql & vbCrLf & " UNION ALL "
        fSql = fSql & vbCrLf & " SELECT NULL"
        fSql = fSql & vbCrLf & ",'######'"
        fSql = fSql & vbCrLf & ",m.cTVCode"
        fSql = fSql & vbCrLf & ",m.dTVDate"
        fSql = fSql & vbCrLf & ",m.cIWhCode"
        fSql = fSql & vbCrLf & ",m.cOWhCode"
        fSql = fSql & vbCrLf & ",''"
        fSql = fSql & vbCrLf & ",f.cInvCode"
        fSql = fSql & vbCrLf & ",f.iTVACost"
        fSql = fSql & vbCrLf & ",f.iTVQuantity"
        fSql = fSql & vbCrLf & ",f.iTVAPrice"
        fSql = fSql & vbCrLf & ",0"
        fSql = fSql & vbCrLf & ",0"
        fSql = fSql & vbCrLf & ",m.cTVMemo"
        fSql = fSql & vbCrLf & ",m.cMaker"
        fSql = fSql & vbCrLf & ",f.AutoID"
        fSql = fSql & vbCrLf & " FROM TransVouch m INNER JOIN TransVouchs f ON m.cTVCode = f.cTVCode"
        fSql = fSql & vbCrLf & " WHERE (m.dTVDate BETWEEN cdate('" & SqlText(CurrentRowItem.ExpPara("BegDate")) & "') AND cdate('" & SqlText(CurrentRowItem.ExpPara("EndDate")) & "'))"


        ' Rows are sorted by date, type code, list number, and finally column 16, the line AutoID.
        fSql = fSql & vbCrLf & " ORDER BY 4,2,3,16"
        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Exports purchase invoice lines dated within the ExpPara range. The unit price is the
    ''' original sum divided by the quantity, or 0 when the quantity is 0; 1000 over 4 gives 250.
    ''' The tax rate is stored as a percent and divided by 100, so 17 becomes 0.17. The list number
    ''' and invoice number are both cPBVCode.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim fSql As String

        fSql = ""
        fSql = "SELECT NULL" & AppendColName("ICBuyID")
        fSql = fSql & vbCrLf & ",m.dPBVDate" & AppendColName("ICBuyDate")
        fSql = fSql & vbCrLf & ",p.cTypeName" & AppendColName("ICBuyCate")
        fSql = fSql & vbCrLf & ",m.cPBVCode" & AppendColName("ICListNO")
        fSql = fSql & vbCrLf & ",m.cPBVCode" & AppendColName("ICInvoice")
        fSql = fSql & vbCrLf & ",v.cVenName" & AppendColName("ICCustomer")
        fSql = fSql & vbCrLf & ",m.cexch_name" & AppendColName("ICCurrency")
        fSql = fSql & vbCrLf & ",m.cExchRate" & AppendColName("ICExchangeRate")
        fSql = fSql & vbCrLf & ",b.cInvCode" & AppendColName("ICItemCode")
        fSql = fSql & vbCrLf & ",b.iPBVQuantity" & AppendColName("ICQty")
        If CurrentRowItem.ExpPara.Item("sVersion") >= 8.5 Then
            fSql = fSql & vbCrLf & ",u.cComunitName" & AppendColName("ICUnit")
        Else
            fSql = fSql & vbCrLf & ",i.cInvM_Unit" & AppendColName("ICUnit")
        End If

        fSql = fSql & vbCrLf & ",iif(b.iPBVQuantity=0,0, b.iOriSum/b.iPBVQuantity)" & AppendColName("ICPrice")
        fSql = fSql & vbCrLf & ",b.iOriSum" & AppendColName("ICAmount")

        fSql = fSql & vbCrLf & ",1" & AppendColName("ICHasTax")
        fSql = fSql & vbCrLf & ",m.iPBVTaxRate/100" & AppendColName("ICTaxRate")
        fSql = fSql & vbCrLf & ",b.iOriTaxPrice" & AppendColName("ICTaxAmount")

        fSql = fSql & vbCrLf & ",m.cPBVMemo" & AppendColName("ICMemo")
        fSql = fSql & vbCrLf & ",''" & AppendColName("ICBefListNO")
        fSql = fSql & vbCrLf & ",m.cPBVMaker" & AppendColName("ICMaker")

        ' Four opening brackets match the closes after the invoice-line, voucher-type and
        ' inventory joins, plus the lone close that follows. The ComputationUnit join sits inside
        ' that last group only from version 8.5.
        fSql = fSql & vbCrLf & " FROM ((((PurBillVouch m"
        fSql = fSql & vbCrLf & " Inner join PurBillVouchs b on m.PBVID=b.PBVID)"
        fSql = fSql & vbCrLf & " Left Join Ap_VouchType p ON m.cPBVBillType = p.cTypeCode)"
        fSql = fSql & vbCrLf & " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If CurrentRowItem.ExpPara.Item("sVersion") >= 8.5 Then
            fSql = fSql & vbCrLf & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        fSql = fSql & vbCrLf & " )"
        fSql = fSql & vbCrLf & " Left Join Vendor v ON v.cVenCode = m.cVenCode"

        fSql = fSql & vbCrLf & " WHERE (m.dPBVDate BETWEEN cdate('" & SqlText(CurrentRowItem.ExpPara("BegDate")) & "') AND cdate('" & SqlText(CurrentRowItem.ExpPara("EndDate")) & "'))"

        fSql = fSql & vbCrLf & " Order by m.dPBVDate, m.PBVID,b.ID"


        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Exports sales invoice lines dated within the ExpPara range, skipping invoices marked with a
    ''' cInvalider. The price is the tax-inclusive unit price, and the amount and tax come straight
    ''' from the line. The version test controls both the unit column and the ComputationUnit join,
    ''' just as in TransferIC_Buy.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim fSql As String

        fSql = ""
        fSql = "SELECT NULL" & AppendColName("ICSaleID")
        fSql = fSql & vbCrLf & ",m.dDate" & AppendColName("ICSaleDate")
        fSql = fSql & vbCrLf & ",p.cTypeName" & AppendColName("ICSaleCate")
        fSql = fSql & vbCrLf & ",m.cSBVCode" & AppendColName("ICListNO")
        fSql = fSql & vbCrLf & ",m.cSBVCode" & AppendColName("ICInvoice")
        fSql = fSql & vbCrLf & ",v.cCusName" & AppendColName("ICCustomer")
        fSql = fSql & vbCrLf & ",m.cexch_name" & AppendColName("ICCurrency")
        fSql = fSql & vbCrLf & ",m.iExchRate" & AppendColName("ICExchangeRate")
        fSql = fSql & vbCrLf & ",b.cInvCode" & AppendColName("ICItemCode")
        fSql = fSql & vbCrLf & ",b.iQuantity" & AppendColName("ICQty")

        If CurrentRowItem.ExpPara.Item("sVersion") >= 8.5 Then
            fSql = fSql & vbCrLf & ",u.cComunitName" & AppendColName("ICUnit")
        Else
            fSql = fSql & vbCrLf & ",i.cInvM_Unit" & AppendColName("ICUnit")
        End If

        fSql = fSql & vbCrLf & ",b.iTaxUnitPrice" & AppendColName("ICPrice")
        fSql = fSql & vbCrLf & ",b.iSum" & AppendColName("ICAmount")

        fSql = fSql & vbCrLf & ",1" & AppendColName("ICHasTax")
        fSql = fSql & vbCrLf & ",m.iTaxRate/100" & AppendColName("ICTaxRate")
        fSql = fSql & vbCrLf & ",b.iTax" & AppendColName("ICTaxAmount")

        fSql = fSql & vbCrLf & ",m.cMemo" & AppendColName("ICMemo")
        fSql = fSql & vbCrLf & ",''" & AppendColName("ICBefListNO")
        fSql = fSql & vbCrLf & ",m.cMaker" & AppendColName("ICMaker")

        fSql = fSql & vbCrLf & " FROM ((((SaleBillVouch m"
        fSql = fSql & vbCrLf & " Inner join SaleBillVouchs b on m.SBVID=b.SBVID)"
        fSql = fSql & vbCrLf & " Left Join Ap_VouchType p ON m.cVouchType = p.cTypeCode)"
        fSql = fSql & vbCrLf & " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If CurrentRowItem.ExpPara.Item("sVersion") >= 8.5 Then
            fSql = fSql & vbCrLf & " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        fSql = fSql & vbCrLf & " )"
        fSql = fSql & vbCrLf & " Left Join Customer v ON v.cCusCode = m.cCusCode"
        fSql = fSql & vbCrLf & " WHERE (m.dDate BETWEEN cdate('" & SqlText(CurrentRowItem.ExpPara("BegDate")) & "') AND cdate('" & SqlText(CurrentRowItem.ExpPara("EndDate")) & "'))"
        ' Treats both Null and an empty string as not invalidated.
        fSql = fSql & vbCrLf & " and (m.cInvalider is NULL or m.cInvalider = '')"

        fSql = fSql & vbCrLf & " Order by m.dDate, m.SBVID,b.AutoID"


        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Runs in two steps. First it collects the wage item ids whose set style is 0 and stores them
    ''' in ExpPara "vProj". It then turns them into a CASE that picks the matching d.F_ column per
    ''' item. For ids 1 and 7, that reads: case i.iGZItem_id when 1 then d.F_1 when 7 then d.F_7
    ''' else 0 end.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim fSql As String
        Dim fItemList As String
        Dim tTable As DataTable
        Dim vProj As New ArrayList
        fSql = ""
        fSql = "select distinct i.iGZItem_id "
        fSql &= vbCrLf & " from WA_GZItem i"
        fSql &= vbCrLf & " inner join WA_GZtblset t on i.iGZItem_id=t.iGZItem_id"
        fSql &= vbCrLf & " where t.iSetGZItemStyle=0"
        fSql &= vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = fSql
        tTable = CurrentRowItem.ItemConn.GetDataTable
        If Not CheckEmpty(tTable) Then
            vProj = New ArrayList
            For i = 0 To tTable.Rows.Count - 1
                vProj.Add(tTable.Rows(i).Item(0))
            Next
            ' vProj is stored only when the id query returned rows. Otherwise it stays the empty
            ' list created above.
            CurrentRowItem.ExpPara.Item("vProj") = vProj
        End If
        If vProj.Count = 0 Then
            ' With no items, the value column becomes a fixed quoted text instead of a CASE.
            fItemList = "'<无名称>'"
        Else
            fItemList = "case i.iGZItem_id "
            For i = 0 To vProj.Count - 1
                fItemList &= " when " + FormatValue(vProj(i), iDataFormat.iText, Nothing, -1) + " then d.F_" + FormatValue(vProj(i), iDataFormat.iText, Nothing, -1)
            Next
            fItemList &= " else 0 end"
        End If

        ' Produces one row per person, wage item and month in the year and period range. ItemName
        ' joins the item name with the grade name in brackets.
        fSql = "select d.iMonth" & AppendColName("WageMonth")
        fSql = fSql & vbCrLf & ",d.cPsn_Num" & AppendColName("UserCode")
        fSql = fSql & vbCrLf & ",d.cPsn_Name" & AppendColName("UserName")
        fSql = fSql & vbCrLf & ",l.cPsnGrd" & AppendColName("UserType")
        fSql = fSql & vbCrLf & ",p.bTaxBz" & AppendColName("HasTax")
        fSql = fSql & vbCrLf & ",n.cSetGZItemName + '(' + a.cGZGradeName + ')' " & AppendColName("ItemName")
        fSql = fSql & vbCrLf & "," & fItemList & AppendColName("ItemValue")
        fSql = fSql & vbCrLf & " from ((((WA_GZItem i"
        fSql = fSql & vbCrLf & " inner join WA_GZtblset n on n.iGZItem_id=i.iGZItem_id)"
        fSql = fSql & vbCrLf & " inner join WA_GZData d on i.cGZGradeNum=d.cGZGradeNum)"
        ' The person row must match on grade number, person code and person name together.
        fSql = fSql & vbCrLf & " inner join WA_psn p on d.cGZGradeNum=p.cGZGradeNum and d.cPsn_Num=p.cPsn_Num and d.cPsn_Name=p.cPsn_Name)"
        fSql = fSql & vbCrLf & " inner join WA_grade l on p.iPsnGrd_id=l.iPsnGrd_id)"
        fSql = fSql & vbCrLf & " inner join WA_account a on a.cGZGradeNum = p.cGZGradeNum"

        fSql = fSql & vbCrLf & " where d.iYear=" & CurrentRowItem.Year
        fSql = fSql & vbCrLf & " and d.iMonth between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        ' i.iOrder keeps each person's items in their configured order after the five sort
        ' columns.
        fSql = fSql & vbCrLf & " order by 1,2,3,4,5, i.iOrder"

        Return CurrentTransfer.TranData(fSql)
    End Function

    ''' <summary>
    ''' Exports asset types from level 1 upward. A type is a detail type when lChilds is 0.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim fSql As String
        fSql = ""
        fSql = "select sNum" & AppendColName("FACode")
        fSql = fSql & vbCrLf & ",sName" & AppendColName("FAName")
        fSql = fSql & vbCrLf & ",sParentNum" & AppendColName("FAParent")
        fSql = fSql & vbCrLf & ",iLevel" & AppendColName("FALevel")
        fSql = fSql & vbCrLf & ",iif(lChilds=0 ,1 ,0)" & AppendColName("FAIsDetail")
        fSql = fSql & vbCrLf & " from fa_AssetTypes"
        fSql = fSql & vbCrLf & " where iLevel >0"
        fSql = fSql & vbCrLf & " order by 1"


        Return CurrentTransfer.TranData(fSql)
    End Function
    ''' <summary>
    ''' Picks one version of each card: the highest sCardID per sCardNum among rows with no transfer
    ''' date or a transfer date before EndDate. The depreciation method name comes from
    ''' fa_Depreciations, and the unit comes from the card's asset type.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim fSql As String
        fSql = ""
        fSql = "select c.sTypeNum" & AppendColName("FACate")
        fSql = fSql & vbCrLf & ",c.sCardNum" & AppendColName("FACardNO")
        fSql = fSql & vbCrLf & ",c.sAssetNum" & AppendColName("FACode")
        fSql = fSql & vbCrLf & ",c.sAssetName" & AppendColName("FAName")
        fSql = fSql & vbCrLf & ",c.sStyle" & AppendColName("FAModel")
        fSql = fSql & vbCrLf & ",t.sUnit" & AppendColName("FAUnit")
        fSql = fSql & vbCrLf & ",1" & AppendColName("FAQty")    '此处该字段没有
        fSql = fSql & vbCrLf & ",c.dInputDate" & AppendColName("FADate")
        fSql = fSql & vbCrLf & ",z.sName" & AppendColName("FADeprMethod")
        fSql = fSql & vbCrLf & ",c.lLife" & AppendColName("FAYear")
        fSql = fSql & vbCrLf & ",c.dblValue" & AppendColName("FAOrgValue")
        fSql = fSql & vbCrLf & ",c.dblTransInDeprTCard" & AppendColName("FASumDepr")
        fSql = fSql & vbCrLf & ",c.dblBVRate" & AppendColName("FARate")
        fSql = fSql & vbCrLf & " from (fa_Cards c"
        fSql = fSql & vbCrLf & " Inner Join fa_Depreciations z on c.sDeprMethodID=z.sID) "
        fSql = fSql & vbCrLf & " Inner Join fa_AssetTypes t on c.sTypeNum=t.sNum "
        fSql = fSql & vbCrLf & " where c.sCardID IN("
        fSql = fSql & vbCrLf & " SELECT  MAX(sCardID) "
        fSql = fSql & vbCrLf & " FROM fa_Cards "
        fSql = fSql & vbCrLf & " where (dTransDate is null "
        fSql = fSql & vbCrLf & " or dTransDate < CDate('" & SqlText(CurrentRowItem.ExpPara("EndDate")) & "')"
        fSql = fSql & vbCrLf & " )"
        fSql = fSql & vbCrLf & " GROUP BY sCardNum"
        fSql = fSql & vbCrLf & " )"
        fSql = fSql & vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(fSql)
    End Function
    ''' <summary>
    ''' Builds one SELECT per period i. Each reads that period's numbered columns, so period 3 reads
    ''' dblMonthValue3, dblDeprRate3 and dblDepr3. Rows with zero depreciation are dropped. FADate
    ''' is the last day of month i, computed here and inserted as a quoted literal. Group and group
    ''' number are always empty.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim fSql As String
        fSql = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            ' Adds UNION ALL before every block except the first.
            If Not fSql = "" Then fSql = fSql & vbCrLf & vbCrLf & "union all"
            fSql = fSql & vbCrLf & " select " & i & AppendColName("FAPeriod")
            fSql = fSql & vbCrLf & ",'" & String.Format(DateAdd("m", 1, DateSerial(CurrentRowItem.Year, i, 1)).AddDays(-1), "yyyy-MM-dd") & "'" & AppendColName("FADate")
            fSql = fSql & vbCrLf & ",sCardNum" & AppendColName("FACardNo")
            fSql = fSql & vbCrLf & ",dblMonthValue" & i & AppendColName("FABegOrgValue")
            fSql = fSql & vbCrLf & ",dblDeprRate" & i & AppendColName("FACurRate")
            fSql = fSql & vbCrLf & ",dblDepr" & i & AppendColName("FACurDepr")
            fSql = fSql & vbCrLf & ",''" & AppendColName("FAGroup")
            fSql = fSql & vbCrLf & ",''" & AppendColName("FAGroupNum")
            fSql = fSql & vbCrLf & " from fa_DeprTransactions"
            fSql = fSql & vbCrLf & " where dblDepr" & i & " <> 0"
        Next

        ' The whole union is sorted by period, then card number.
        fSql = fSql & vbCrLf & vbCrLf & " order by 1,3"

        Return CurrentTransfer.TranData(fSql)
    End Function
End Class
