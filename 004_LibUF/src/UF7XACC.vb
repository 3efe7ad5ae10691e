' Reads an Access accounting database and hands its account sets, chart of accounts, auxiliary
' project lists, opening balances, period totals and vouchers to CurrentTransfer.TranData as SQL
' strings. InstallResults finds candidate database paths, AutoGet copies the chosen one into the
' connection settings, and GetAccounts opens it and builds the FinRowItem list whose current entry
' the later calls read. GetItem stores the item-class table and its row count in
' CurrentRowItem.ExpPara. TransferProject, TransferBalance and TransferVoucher use those entries
' to add one g_itemss table per class, so GetItem must have run for the current item before they
' do.
Imports Std
Imports Extend
Imports Core
Imports Core.Enums
Imports Microsoft.Win32


''' <summary>
''' State passes between the overrides through the inherited CurrentMainConfig, CurrentSearchResult
''' and CurrentRowItem rather than through parameters.
''' </summary>
Public Class UF7XACC
    Inherits LibFinCollect
    ''' <summary>
    ''' Sets the database type, the file-search patterns and the checker lists, and does nothing
    ''' else.
    ''' </summary>
    Protected Overrides Sub Initial()

        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Access
        ' Each filter pairs a display label with a file name to search for, so the search can
        ' match either the account-set file or a single data file.
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("帐套文件", "ZWSET.MDB", False))
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "zw.mdb", False))


        ' Each Checker pairs a numeric code with a table name. The same code recurs with several
        ' tables, and one table can appear under several codes; G_accsum, for instance, appears
        ' under both 105 and 110.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "g_code"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "g_enter"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "g_depart"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "g_person"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "G_Accass"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "g_itemss"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "G_accsum"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "G_accsum"))
        ' Some checkers, like this one, carry an empty table name, so they are registered by code
        ' alone.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "g_enter"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "g_depart"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "g_person"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "g_itemss"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "g_enter"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "g_depart"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "g_person"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "g_itemss"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_Sign"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_enter"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_depart"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_person"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_user"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_pvouch"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_pvouchs"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_itemss"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_vouch"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "g_vouchs"))


        ' The IC, FA and wage checkers all use empty table names.
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, ""))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, ""))

        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))


    End Sub

    ''' <summary>
    ''' Returns True only when the search produced a non-empty path. The path is copied into
    ''' ConnectParamter.DataBase even when it is empty, so an earlier value is overwritten.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim bFlag As Boolean = False
        CurrentMainConfig.ConnectParamter.DataBase = CurrentSearchResult.Parameter
        If CurrentSearchResult.Parameter <> "" Then
            bFlag = True
        End If
        Return bFlag
    End Function

    ''' <summary>
    ''' Collects up to two candidates: a fixed file under the system folder, and a file found
    ''' through the uninstall registry entry. Each is added only if the file exists on disk.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim varReturn As List(Of SearchParameter) = Nothing
        Dim lstIS As New List(Of SearchParameter)
        Dim sPath As String, swTitle As String = "", sguid As String = "", SearchKey As String = "", dirStr As String = ""
        ' Builds the path by joining the Windows system directory with UFSystem\ZWSET.MDB.
        sPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "UFSystem\ZWSET.MDB")
        If IO.File.Exists(sPath) Then
            swTitle = "用友财务7X"
            lstIS.Add(New SearchParameter(swTitle, sPath))
        End If
        ' Searches uninstall entries by a wildcard display-name pattern. The call fills swTitle,
        ' SearchKey and sguid by reference, and the branch below runs only when swTitle ends up
        ' non-empty.
        Common.GetUninstall("用友财务*7.*", swTitle, SearchKey, sguid)
        If swTitle <> "" Then
            ' Reads the AppRegisterKey property of the matched uninstall entry. That value names
            ' the HKLM subkey whose CurrentInstPath holds the install folder.
            Common.GetUninstallPropValue(sguid, "AppRegisterKey", dirStr)
            sPath = RegistryHelper.GetValue(Registry.LocalMachine, dirStr & "\CurrentInstPath", "")
            ' Drops one trailing backslash so that appending "\ZWSET.MDB" does not produce a
            ' doubled separator; for example, C:\App\ becomes C:\App\ZWSET.MDB.
            If Right(sPath, 1) = "\" Then
                sPath = Left(sPath, Len(sPath) - 1)
            End If
            sPath = sPath & "\ZWSET.MDB"
            If IO.File.Exists(sPath) Then
                ' The display title combines the uninstall title with SearchKey, which keeps it
                ' apart from the system-folder entry.
                lstIS.Add(New SearchParameter(swTitle & SearchKey, sPath))
            End If
        End If

        varReturn = lstIS
        Return varReturn
    End Function

    ''' <summary>
    ''' Returns Nothing when no database is set, or when the account query returns no rows.
    ''' Otherwise it returns one FinRowItem per account set, or a single item for a plain data file.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim varReturn As List(Of FinRowItem) = Nothing
        Dim sSQL As String = ""
        Dim lstFinRowItem As New List(Of FinRowItem)
        If Common.CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then
            Exit Function
        End If

        ' Rebuilds MainConn for the chosen database. GetYears, GetPeriods and the account query
        ' below all run on this connection.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Config, CurrentMainConfig.ConnectParamter.DataBase)
        ' In HAS_ENTER mode the file is an account-set catalog: g_account lists each set, and its
        ' cacc_path gives the database that the set's ItemConn opens.
        If AccountLoadCate = StdEnum.LoadCate.HAS_ENTER Then
            sSQL = "SELECT cacc_id"
            sSQL = sSQL & vbCrLf & ",cacc_name "
            sSQL = sSQL & vbCrLf & ",cacc_path "
            sSQL = sSQL & vbCrLf & ",iacc_id"
            sSQL = sSQL & vbCrLf & " FROM g_account "
            sSQL = sSQL & vbCrLf & " WHERE not cacc_id is null"
            sSQL = sSQL & vbCrLf & " ORDER BY 1"
            CurrentMainConfig.MainConn.CommandText = sSQL
            Dim dtAccount As DataTable = CurrentMainConfig.MainConn.GetDataTable
            If Common.CheckEmpty(dtAccount) Then Exit Function
            Dim i As Integer
            For i = 0 To dtAccount.Rows.Count - 1
                Dim rowAcc As New FinRowItem
                rowAcc.Code = Common.FormatValue(dtAccount.Rows(i).Item(0), iDataFormat.DefaultFmt, Nothing, -1)
                rowAcc.Name = Common.FormatValue(dtAccount.Rows(i).Item(1), iDataFormat.DefaultFmt, Nothing, -1)
                ' Seeds ExpPara with placeholders. iacc_id is used later to filter g_period.
                ' iItemCount, iMaxProjectCount and vItem start at 0 until GetItem overwrites them.
                rowAcc.ExpPara.Add("iacc_id", dtAccount.Rows(i).Item(3))
                rowAcc.ExpPara.Add("iItemCount", 0)
                rowAcc.ExpPara.Add("iMaxProjectCount", 0)
                rowAcc.ExpPara.Add("vItem", 0)
                ' Each account set gets its own connection, derived from MainConn but pointed at
                ' the path in column 2.
                rowAcc.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Config, Common.FormatValue(dtAccount.Rows(i).Item(2), iDataFormat.DefaultFmt, Nothing, -1))
                lstFinRowItem.Add(rowAcc)
            Next
        Else
            ' Without account sets, the opened file itself is the only item. Its Code is empty,
            ' its name is the file name without extension, and it has no iacc_id entry, which the
            ' non-HAS_ENTER branches of GetYears and GetPeriods never read.
            Dim rowItem As New FinRowItem
            rowItem.Code = ""
            rowItem.Name = FileOperator.GetFileNameWOExt(CurrentMainConfig.ConnectParamter.DataBase)
            rowItem.ExpPara.Add("iItemCount", 0)
            rowItem.ExpPara.Add("iMaxProjectCount", 0)
            rowItem.ExpPara.Add("vItem", 0)
            rowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Config, CurrentMainConfig.ConnectParamter.DataBase)
            lstFinRowItem.Add(rowItem)

        End If

        varReturn = lstFinRowItem

        Return varReturn
    End Function


    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function


    ''' <summary>
    ''' Returns every year from the minimum to the maximum inclusive. If g_period holds 2 and 5 as
    ''' bounds, the list is 2, 3, 4, 5.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim varReturn As List(Of Integer) = Nothing
        Dim lstYears As New List(Of Integer)
        Dim sSQL As String = ""
        Dim vYears As DataTable
        Dim i As Integer
        Dim MinYear, MaxYear As Integer

        If AccountLoadCate = StdEnum.LoadCate.HAS_ENTER Then
            ' An aggregate without GROUP BY yields exactly one row, so DISTINCT has no effect. The
            ' iacc_id value is concatenated into the SQL text.
            sSQL = "select distinct min(iYear),max(iYear) "
            sSQL &= vbCrLf & " from g_period "
            sSQL &= vbCrLf & " where iacc_id=" & CurrentRowItem.ExpPara("iacc_id")

            CurrentMainConfig.MainConn.CommandText = sSQL
            vYears = CurrentMainConfig.MainConn.GetDataTable

            ' With no row, MinYear and MaxYear keep their default of 0, and the loop below adds
            ' the single value 0.
            If Not Common.CheckEmpty(vYears) Then
                MinYear = Common.FormatValue(vYears.Rows(0).Item(0), iDataFormat.Int, Nothing, -1)
                MaxYear = Common.FormatValue(vYears.Rows(0).Item(1), iDataFormat.Int, Nothing, -1)
            End If
        Else
            ' Without an account catalog, seven years are offered: for current year Y, the list
            ' runs from Y-6 through Y.
            MinYear = Date.Now.Year - 6
            MaxYear = Date.Now.Year
        End If

        For i = MinYear To MaxYear
            lstYears.Add(i)
        Next

        varReturn = lstYears

        Return varReturn
    End Function


    ''' <summary>
    ''' Returns Nothing if the period query finds no rows. Otherwise it returns the g_period iID
    ''' values for the current account and year in the order the database returns them; without
    ''' account sets it returns the fixed months 1 to 12.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim varReturn As List(Of Integer) = Nothing
        Dim lstPeriods As New List(Of Integer)
        Dim sSQL As String = ""
        Dim vPeriods As DataTable
        Dim i, itemp As Integer

        If AccountLoadCate = StdEnum.LoadCate.HAS_ENTER Then
            sSQL = "Select iID "
            sSQL &= vbCrLf & " From g_Period "
            sSQL &= vbCrLf & " Where iacc_id=" & Common.FormatValue(CurrentRowItem.ExpPara("iacc_id"), iDataFormat.Int, Nothing, -1)
            sSQL &= vbCrLf & " and iYear=" & CurrentRowItem.Year

            CurrentMainConfig.MainConn.CommandText = sSQL
            vPeriods = CurrentMainConfig.MainConn.GetDataTable

            If Common.CheckEmpty(vPeriods) Then
                Exit Function
            End If

            For i = 0 To vPeriods.Rows.Count - 1
                lstPeriods.Add(vPeriods.Rows(i).Item(0))
            Next
        Else
            itemp = 1
            While itemp <= 12
                lstPeriods.Add(itemp)
                itemp += 1
            End While
        End If

        varReturn = lstPeriods

        Return varReturn

    End Function

    ''' <summary>
    ''' Runs on the current item's own connection. It stores the g_item table in ExpPara("vItem")
    ''' and its row count in ExpPara("iItemCount"), and fixes iMaxProjectCount at 4, which is the
    ''' number of ProjCode columns in the balance query. Callers of TransferProject, TransferBalance
    ''' and TransferVoucher rely on these values.
    ''' </summary>
    Private Sub GetItem()
        Dim sSQL As String
        sSQL = " SELECT citem_id,citem_name"
        sSQL = sSQL & vbCrLf & " FROM g_item"
        sSQL = sSQL & vbCrLf & " order by 1"
        CurrentRowItem.ItemConn.CommandText = sSQL
        Dim vItem As DataTable = CurrentRowItem.ItemConn.GetDataTable
        CurrentRowItem.ExpPara.Item("vItem") = vItem
        ' An empty or missing table counts as zero item classes, which turns off every
        ' item-specific join and union built later.
        If Common.CheckEmpty(vItem) Then
            CurrentRowItem.ExpPara.Item("iItemCount") = 0
        Else
            CurrentRowItem.ExpPara.Item("iItemCount") = vItem.Rows.Count
        End If
        CurrentRowItem.ExpPara.Item("iMaxProjectCount") = 4
    End Sub

    ''' <summary>
    ''' Adds up the row counts of the first iItemCount g_itemss tables and sets iItemCount to 0 when
    ''' all of them are empty. For example, classes with 0 and 3 rows give a total of 3, and the
    ''' count is kept. The loop reads rows of vItem by index, so iItemCount must not exceed vItem's
    ''' row count.
    ''' </summary>
    Private Sub CheckItem(ByVal vItem As DataTable, ByRef iItemCount As Long)
        Dim i, icount As Integer
        If iItemCount <> 0 Then
            For i = 0 To iItemCount - 1
                ' The table name is g_itemss followed by the class id from column 0 of vItem, so
                ' class 01 is counted from g_itemss01.
                icount += Common.FormatValue(GetSQLValues("select count(1) from g_itemss" & vItem.Rows(i).Item(0)), iDataFormat.Dbl, Nothing, -1)
            Next
            If icount = 0 Then
                iItemCount = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs a scalar query on the current item's connection and returns its formatted text, or an
    ''' empty string when the formatted value is empty.
    ''' </summary>
    Private Function GetSQLValues(ByVal sSQL As String) As String
        Dim varReturn As String = ""
        CurrentRowItem.ItemConn.CommandText = sSQL
        Dim sValue As String
        sValue = Common.FormatValue(CurrentRowItem.ItemConn.GetValue.ToString, iDataFormat.DefaultFmt, Nothing, -1)
        If sValue <> "" Then
            varReturn = sValue
        End If
        Return varReturn
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' GetItem runs first, so the item-class entries in ExpPara belong to the current item
        ' before any later project or voucher transfer reads them.
        GetItem()
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim varReturn As Boolean = False

        varReturn = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Month, 0))

        Return varReturn
    End Function

    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        sSQL &= vbCrLf & " SELECT 'E'" & AppendColName("ProjTypeCode")
        ' When the text code is null or empty, the code becomes the literal prefix followed by the
        ' numeric id, so ienter_id 7 with no center_id gives '无代码7'. The same fallback is used for
        ' every project source and is repeated in the balance and voucher queries, so that their
        ' codes match.
        sSQL &= vbCrLf & ",iif(isnull(center_id) or center_id='','无代码' + cstr(ienter_id),center_id)" & AppendColName("ProjCode")
        sSQL &= vbCrLf & ",center_name" & AppendColName("ProjName")
        sSQL &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjLevel")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sSQL &= vbCrLf & " FROM g_enter"
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT 'D'"
        sSQL &= vbCrLf & ",iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id)"
        sSQL &= vbCrLf & ",cname"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " FROM g_depart"
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT 'P'"
        sSQL &= vbCrLf & ",iif(isnull(cperson_id) or cperson_id='', '无代码' + cstr(iperson_id),cperson_id)"
        sSQL &= vbCrLf & ",cname"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " FROM g_person"

        Dim i As Object
        ' Adds one union branch per item class counted by GetItem. The column names come only from
        ' the first SELECT, so each branch must keep the same six columns in the same order.
        For i = 0 To CurrentRowItem.ExpPara("iItemCount") - 1
            sSQL &= vbCrLf & " union all"
            ' For class id 01, the type code is 'I01' and the rows come from g_itemss01. In that
            ' table FIELD0 is the numeric id, FIELD1 the code and FIELD2 the name.
            sSQL = sSQL & vbCrLf & " SELECT 'I" & CurrentRowItem.ExpPara("vItem").Rows(i).Item(0) & "'"
            sSQL &= vbCrLf & ",iif(isnull(FIELD1) or FIELD1='', '无代码' + cstr(FIELD0),FIELD1)"
            sSQL &= vbCrLf & ",FIELD2"
            sSQL &= vbCrLf & ",''"
            sSQL &= vbCrLf & ",1"
            sSQL &= vbCrLf & ",1"
            sSQL = sSQL & vbCrLf & " FROM g_itemss" & CurrentRowItem.ExpPara("vItem").Rows(i).Item(0)
        Next
        sSQL &= vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Lists the E, D and P types, each produced once by DISTINCT and only if its source table has
    ''' rows, plus one type per g_item row. The item types take the same 'I' prefix used in
    ''' TransferProject.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        sSQL &= vbCrLf & " SELECT distinct 'E'" & AppendColName("ProjTypeCode")
        sSQL &= vbCrLf & ",'单位'" & AppendColName("ProjTypeName")
        sSQL &= vbCrLf & " FROM g_enter"
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT distinct 'D','部门'"
        sSQL &= vbCrLf & " FROM g_depart"
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT distinct 'P','人员'"
        sSQL &= vbCrLf & " FROM g_person"
        sSQL &= vbCrLf & " union all"
        sSQL &= vbCrLf & " SELECT 'I'+citem_id,citem_name"
        sSQL &= vbCrLf & " FROM g_item"
        sSQL &= vbCrLf & " ORDER BY 1"
        GetItem()
        ' GetItem and CheckItem run after the SQL string is complete and do not change it. They
        ' only refresh the ExpPara entries that the later transfers read.
        CheckItem(CurrentRowItem.ExpPara("vItem"), CurrentRowItem.ExpPara("iItemCount"))
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT ccode" & AppendColName("AcctCode")
        sSQL = sSQL & vbCrLf & ",ccode_name" & AppendColName("AcctName")
        ' The four listed class names map to 1 through 4 in that order. Any other value, including
        ' null, falls through to 5.
        sSQL &= vbCrLf & ",iif(cclass='资产',1"
        sSQL &= vbCrLf & "   ,iif(cclass='负债',2"
        sSQL &= vbCrLf & "   ,iif(cclass='权益',3"
        sSQL &= vbCrLf & "   ,iif(cclass='成本',4"
        sSQL = sSQL & vbCrLf & "   ,5))))" & AppendColName("AcctCate")
        ' An nproperty flag that is true gives 1; false or null gives -1.
        sSQL = sSQL & vbCrLf & ",iif(nproperty,1,-1)" & AppendColName("AcctDC")
        ' A brings both the D and P types and C the D type alone, so D counts once when A and C
        ' are both set; B and D add 1 each. For example, cass_book "AB" gives 1 + 2 = 3, with
        ' types E, D and P.
        sSQL = sSQL & vbCrLf & ",iif(cass_book like '%B%',1,0)+iif(cass_book like '%C%' or cass_book like '%A%',1,0)+iif(cass_book like '%A%',1,0) + iif(cass_book like '%D%',1,0)" & AppendColName("AcctProjCount")
        sSQL = sSQL & vbCrLf & ",iif(cass_book like '%B%','E',NULL) " & AppendColName("AcctProjTypeCode1")
        sSQL = sSQL & vbCrLf & ",iif(cass_book like '%C%' or cass_book like '%A%' ,'D',NULL) " & AppendColName("AcctProjTypeCode2")
        sSQL = sSQL & vbCrLf & ",iif(cass_book like '%A%','P',NULL) " & AppendColName("AcctProjTypeCode3")
        ' The fourth project type is the item class linked to the account in g_items, prefixed
        ' with 'I', and it matches the type codes from TransferProjectType.
        sSQL = sSQL & vbCrLf & ",(select 'I'+citem_id from g_items where ccode =g_code.ccode)" & AppendColName("AcctProjTypeCode4")
        sSQL &= vbCrLf & " FROM g_code "
        sSQL &= vbCrLf & " Order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Combines the auxiliary opening balances from G_Accass with the account-level opening
    ''' balances from G_accsum, both for BegPeriod only. The second half fills the project columns
    ''' with NULL, so both halves have the same column count.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""

        sSQL = " SELECT a.ccode" & AppendColName("AcctCode")
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(center_id) or center_id='','无代码' + cstr(ienter_id),center_id) from g_enter where ienter_id=a.ienter_id)" & AppendColName("ProjCode1")
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id) from g_depart where idept_id=a.idept_id)" & AppendColName("ProjCode2")
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(cperson_id) or cperson_id='', '无代码' + cstr(iperson_id),cperson_id) from g_person where iperson_id=a.iperson_id)" & AppendColName("ProjCode3")
        ' A nonzero iItemCount counts as True. With no item classes, ProjCode4 is an empty string
        ' and the item join below is left out.
        If CurrentRowItem.ExpPara("iItemCount") Then
            sSQL = sSQL & vbCrLf & ",iif(isnull(a.iitem_id),'', iif(isnull(i.FIELD1) or i.FIELD1='' , '无代码' + cstr(a.iitem_id),i.FIELD1))" & AppendColName("ProjCode4")
        Else
            sSQL = sSQL & vbCrLf & ",''" & AppendColName("ProjCode4")
        End If
        sSQL = sSQL & vbCrLf & ",a.mb" & AppendColName("BegBal")
        sSQL = sSQL & vbCrLf & ",a.nb_s" & AppendColName("BegQty")
        sSQL &= vbCrLf & " FROM G_Accass a"

        Dim i, k As Object
        If CurrentRowItem.ExpPara("iItemCount") Then
            ' Merges all g_itemss tables into one derived table, tagging each row with its class
            ' id. A balance row then finds its item by class and numeric id together, because ids
            ' can repeat across classes.
            sSQL = sSQL & vbCrLf & " left join ("
            For i = 0 To CurrentRowItem.ExpPara("iItemCount") - 1
                ' i is 0 on the first pass, which counts as False, so "union all" goes only
                ' between branches.
                If i Then
                    sSQL &= vbCrLf & " union all"
                End If
                sSQL = sSQL & vbCrLf & " SELECT '" & CurrentRowItem.ExpPara("vItem").Rows(i).Item(0) & "' as ClassID"
                sSQL = sSQL & vbCrLf & ",FIELD0"
                sSQL = sSQL & vbCrLf & ",FIELD1"
                sSQL = sSQL & vbCrLf & ",FIELD2"
                sSQL = sSQL & vbCrLf & " FROM g_itemss" & CurrentRowItem.ExpPara("vItem").Rows(i).Item(0)
            Next
            sSQL = sSQL & vbCrLf & " ) i on a.citem_class = i.ClassID and a.iitem_id=i.FIELD0"
        End If

        sSQL = sSQL & vbCrLf & " Where a.iperiod=" & CurrentRowItem.BegPeriod
        sSQL &= vbCrLf & " UNION ALL "
        sSQL &= vbCrLf & " SELECT ccode"
        ' Adds one NULL per project column. With iMaxProjectCount at 4 as set by GetItem, this
        ' produces ccode, four NULLs, mb and nb_s, which matches the seven columns of the first
        ' half.
        For k = 1 To CurrentRowItem.ExpPara("iMaxProjectCount")
            sSQL &= vbCrLf & ",NULL"
        Next
        sSQL &= vbCrLf & ",mb"
        sSQL &= vbCrLf & ",nb_s"
        sSQL &= vbCrLf & " FROM G_accsum "
        sSQL = sSQL & vbCrLf & " WHERE iperiod=" & CurrentRowItem.BegPeriod
        sSQL &= vbCrLf & " ORDER BY 1"

        Dim j As Object
        ' Extends ORDER BY 1 with the project columns. With iMaxProjectCount at 4, the clause
        ' becomes ORDER BY 1,2,3,4,5.
        For j = 1 To CurrentRowItem.ExpPara("iMaxProjectCount")
            sSQL = sSQL & vbCrLf & "," & j + 1
        Next
        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Returns per-period totals for each account from G_accsum, inclusive of both BegPeriod and
    ''' EndPeriod, sorted by account and then by period.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""

        sSQL = " SELECT ccode" & AppendColName("Code")
        sSQL = sSQL & vbCrLf & ",iperiod" & AppendColName("IntPeriod")
        sSQL = sSQL & vbCrLf & ",mb" & AppendColName("BegBal")
        sSQL = sSQL & vbCrLf & ",nb_s" & AppendColName("BegQty")
        sSQL = sSQL & vbCrLf & ",md" & AppendColName("DebitBal")
        sSQL = sSQL & vbCrLf & ",mc" & AppendColName("CreditBal")
        sSQL = sSQL & vbCrLf & ",nd_s" & AppendColName("DebitQty")
        sSQL = sSQL & vbCrLf & ",nc_s" & AppendColName("CreditQty")
        sSQL &= vbCrLf & " FROM G_accsum "
        sSQL = sSQL & vbCrLf & " WHERE iperiod BETWEEN " & CurrentRowItem.BegPeriod & " AND " & CurrentRowItem.EndPeriod
        sSQL = sSQL & vbCrLf & " ORDER BY 1,2"

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Reads voucher lines from two header/line table pairs, g_pvouch/g_pvouchs and
    ''' g_vouch/g_vouchs, with identical column lists. Both halves keep only rows in the period
    ''' range whose iFlag is null, and the item join is repeated for each half.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT v.isid" & AppendColName("Flag")
        sSQL = sSQL & vbCrLf & ",v.dbill_date" & AppendColName("MakeDate")
        sSQL = sSQL & vbCrLf & ",v.iperiod" & AppendColName("IntPeriod")
        sSQL = sSQL & vbCrLf & ",(select ctext from g_Sign where csign=v.csign)" & AppendColName("VchGroup")
        sSQL = sSQL & vbCrLf & ",v.ino_id" & AppendColName("GroupNum")
        sSQL = sSQL & vbCrLf & ",v.idoc" & AppendColName("AttachmentCount")
        sSQL = sSQL & vbCrLf & ",s.ccode" & AppendColName("AcctCode")
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(center_id) or center_id='','无代码' + cstr(ienter_id),center_id) from g_enter where ienter_id=s.ienter_id)" & AppendColName("ProjCode1")
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id) from g_depart where idept_id=s.idept_id)" & AppendColName("ProjCode2")
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(cperson_id) or cperson_id='', '无代码' + cstr(iperson_id),cperson_id) from g_person where iperson_id=s.iperson_id)" & AppendColName("ProjCode3")
        If CurrentRowItem.ExpPara("iItemCount") Then
            sSQL = sSQL & vbCrLf & ",iif(isnull(s.iitem_id),'',iif(isnull(i.FIELD1) or i.FIELD1='' , '无代码' + cstr(s.iitem_id),i.FIELD1))" & AppendColName("ProjCode4")
        Else
            sSQL = sSQL & vbCrLf & ",''" & AppendColName("ProjCode4")
        End If
        sSQL = sSQL & vbCrLf & ",s.cdigest" & AppendColName("Summary")
        ' A true cd_c puts the amount on the debit side and a false one puts it on the credit
        ' side. For example, cd_c true with mmoney 100 gives DebitBal 100 and CreditBal 0;
        ' quantities are split the same way.
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,s.mmoney,0)" & AppendColName("DebitBal")
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,0,s.mmoney)" & AppendColName("CreditBal")
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,s.namount,0)" & AppendColName("DebitQty")
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,0,s.namount)" & AppendColName("CreditQty")
        ' The preparer's name is looked up in g_user by matching iuser_id to the header's
        ' ibill_id.
        sSQL = sSQL & vbCrLf & ",(select cuser_name from g_user where iuser_id = v.ibill_id)" & AppendColName("MakeUser")
        ' snid is the 18th column; the final ORDER BY sorts on it after isid.
        sSQL &= vbCrLf & ",s.snid"
        sSQL &= vbCrLf & " FROM (g_pvouch v "
        sSQL &= vbCrLf & " INNER JOIN g_pvouchs s ON v.isid = s.isid)"
        ' Same class-tagged item join as in TransferBalance, applied here to the voucher line
        ' table.
        If CurrentRowItem.ExpPara("iItemCount") Then
            sSQL = sSQL & vbCrLf & " left join ("
            Dim i As Object
            For i = 0 To CurrentRowItem.ExpPara("iItemCount") - 1
                If i Then
                    sSQL &= vbCrLf & " union all"
                End If
                sSQL = sSQL & vbCrLf & " SELECT '" & CurrentRowItem.ExpPara("vItem").Rows(i).Item(0) & "' as ClassID"
                sSQL = sSQL & vbCrLf & ",FIELD0"
                sSQL = sSQL & vbCrLf & ",FIELD1"
                sSQL = sSQL & vbCrLf & ",FIELD2"
                sSQL = sSQL & vbCrLf & " FROM g_itemss" & CurrentRowItem.ExpPara("vItem").Rows(i).Item(0)
            Next
            sSQL = sSQL & vbCrLf & " ) i on s.citem_class = i.ClassID and s.iitem_id=i.FIELD0"
        End If
        sSQL = sSQL & vbCrLf & " Where (v.iperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & " ) "
        sSQL = sSQL & vbCrLf & " and (v.iFlag is null) "
        sSQL = sSQL & vbCrLf & " union all"
        ' Column names come from the first half, so this SELECT needs no aliases but must keep the
        ' same column order.
        sSQL = sSQL & vbCrLf & " SELECT v.isid"
        sSQL = sSQL & vbCrLf & ",v.dbill_date"
        sSQL = sSQL & vbCrLf & ",v.iperiod"
        sSQL = sSQL & vbCrLf & ",(select ctext from g_Sign where csign=v.csign)"
        sSQL = sSQL & vbCrLf & ",v.ino_id"
        sSQL = sSQL & vbCrLf & ",v.idoc"
        sSQL = sSQL & vbCrLf & ",s.ccode"
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(center_id) or center_id='','无代码' + cstr(ienter_id),center_id) from g_enter where ienter_id=s.ienter_id)"
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(cdept_id) or cdept_id='','无代码' + cstr(idept_id),cdept_id) from g_depart where idept_id=s.idept_id)"
        sSQL = sSQL & vbCrLf & ",(select iif(isnull(cperson_id) or cperson_id ='', '无代码' + cstr(iperson_id),cperson_id) from g_person where iperson_id=s.iperson_id)"
        If CurrentRowItem.ExpPara("iItemCount") Then
            sSQL = sSQL & vbCrLf & ",iif(isnull(s.iitem_id),'',iif(isnull(i.FIELD1) or i.FIELD1='' , '无代码' + cstr(s.iitem_id),i.FIELD1))"
        Else
            sSQL = sSQL & vbCrLf & ",''"
        End If
        sSQL = sSQL & vbCrLf & ",s.cdigest"
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,s.mmoney,0)"
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,0,s.mmoney)"
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,s.namount,0)"
        sSQL = sSQL & vbCrLf & ",iif(s.cd_c,0,s.namount)"
        sSQL = sSQL & vbCrLf & ",(select cuser_name from g_user where iuser_id = v.ibill_id)"
        sSQL = sSQL & vbCrLf & ",s.snid"
        sSQL = sSQL & vbCrLf & " FROM ( g_vouch v "
        sSQL = sSQL & vbCrLf & " INNER JOIN g_vouchs s ON v.isid = s.isid)"
        If CurrentRowItem.ExpPara("iItemCount") Then
            sSQL = sSQL & vbCrLf & " left join ("
            Dim j As Object
            For j = 0 To CurrentRowItem.ExpPara("iItemCount") - 1
                If j Then
                    sSQL &= vbCrLf & " union all"
                End If
                sSQL = sSQL & vbCrLf & " SELECT '" & CurrentRowItem.ExpPara("vItem").Rows(j).Item(0) & "' as ClassID"
                sSQL = sSQL & vbCrLf & ",FIELD0"
                sSQL = sSQL & vbCrLf & ",FIELD1"
                sSQL = sSQL & vbCrLf & ",FIELD2"
                sSQL = sSQL & vbCrLf & " FROM g_itemss" & CurrentRowItem.ExpPara("vItem").Rows(j).Item(0)
            Next
            sSQL = sSQL & vbCrLf & " ) i on s.citem_class = i.ClassID and s.iitem_id=i.FIELD0"
        End If
        sSQL = sSQL & vbCrLf & " Where (v.iperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & " ) "
        sSQL = sSQL & vbCrLf & " and (v.iFlag is null) "
        ' Sorts by column position across both halves, so adding or removing a select column
        ' changes which column position 18 refers to.
        sSQL = sSQL & vbCrLf & " Order by 1,18 "

        Return CurrentTransfer.TranData(sSQL)

    End Function


    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""

        sSQL = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function

End Class
