' Collects general-ledger, inventory and fixed-asset data from one family of SQL Server 2000
' accounting databases. It turns each request from the LibFinCollect base into SQL text and hands
' that text to CurrentTransfer.TranData. Initial registers table checks per module, InstallResults
' looks for an installed client in the registry, and GetAccounts lists account-set databases.
' GetAccounts gives each FinRowItem its own connection plus the start and current year and month
' read from AM_SYSPARAM. GetYears, GetPeriods and SD_Option query through CurrentRowItem.ItemConn,
' so a row item must be current before they run, and the Transfer methods use its Year, BegPeriod
' and EndPeriod to build date and period filters. Auxiliary accounting is carried as five fixed
' slots coded '1' to '5' (traders, departments, employees, goods, projects), in the same slot
' order across the project, account, balance and voucher queries.
Imports Core
Imports Core.Common
Imports Core.SQLOperator
Imports Core.Enums
Imports Core.Enums.iDataFormat
Imports Std

''' <summary>
''' Every member overrides or supports a hook of LibFinCollect. The class declares no fields of its
''' own and keeps its state in the inherited CurrentMainConfig, CurrentRowItem and CurrentTransfer.
''' </summary>
Public Class SDCWProSQL630
    Inherits LibFinCollect
    ''' <summary>
    ''' Sets the database type, then fills four checker lists. Each Checker pairs a numeric code
    ''' with a table name, and one table can be registered under several codes, as AL_SUBJECT is
    ''' under 104, 105, 106 and 110. The codes run 1xx for GLChecker, 2xx for ICChecker, 3xx for
    ''' WageChecker and 4xx for FAChecker.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' Fixed to SQL2000 for every account set this class loads. The queries below rely on SQL
        ' Server syntax such as ISNULL, cast, convert and three-part database names.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQL2000
        ' The With block binds CheckService once, so every Add below goes into the lists of that
        ' same object.
        With CurrentMainConfig.CheckService
            '总帐检测树
            '系统设置检测
            .GLChecker.Add(New Checker(104, "AL_SUBJECT"))
            '科目与憑证检测
            .GLChecker.Add(New Checker(105, "AA_CRED"))
            .GLChecker.Add(New Checker(105, "AA_CREDITEM"))
            .GLChecker.Add(New Checker(105, "AL_SUBJECT"))
            .GLChecker.Add(New Checker(105, "L_TRADER"))
            .GLChecker.Add(New Checker(105, "L_EMPLOY"))
            .GLChecker.Add(New Checker(105, "L_GOODS"))
            '余額表检测
            .GLChecker.Add(New Checker(110, "AA_CRED"))
            .GLChecker.Add(New Checker(110, "AA_CREDITEM"))
            .GLChecker.Add(New Checker(110, "AL_SUBJECT"))
            '主表检测
            .GLChecker.Add(New Checker(101, ""))
            '辅助核算
            '客商辅助核算
            .GLChecker.Add(New Checker(108, "L_TRADER"))
            ' The 108 group and the 109 group name the same five tables. These are the five
            ' auxiliary slots that TransferProject unions: L_TRADER, L_DEPARTMENT, L_EMPLOY,
            ' L_GOODS and AL_PROJECT.
            .GLChecker.Add(New Checker(108, "L_DEPARTMENT"))
            .GLChecker.Add(New Checker(108, "L_EMPLOY"))
            .GLChecker.Add(New Checker(108, "L_GOODS"))
            .GLChecker.Add(New Checker(108, "AL_PROJECT"))
            '币种
            '辅助核算余額表检测
            .GLChecker.Add(New Checker(109, "L_TRADER"))
            .GLChecker.Add(New Checker(109, "L_DEPARTMENT"))
            .GLChecker.Add(New Checker(109, "L_EMPLOY"))
            .GLChecker.Add(New Checker(109, "L_GOODS"))
            .GLChecker.Add(New Checker(109, "AL_PROJECT"))
            '凭证查询
            .GLChecker.Add(New Checker(106, "AA_CRED"))
            ' The 106 entries cover every table that TransferVoucher joins except AL_money and
            ' l_unit, and they add L_DEPARTMENT.
            .GLChecker.Add(New Checker(106, "AA_CREDITEM"))
            .GLChecker.Add(New Checker(106, "AL_SUBJECT"))
            .GLChecker.Add(New Checker(106, "AL_CREDTYPE"))
            .GLChecker.Add(New Checker(106, "M_OPERATOR"))
            .GLChecker.Add(New Checker(106, "L_TRADER"))
            .GLChecker.Add(New Checker(106, "L_DEPARTMENT"))
            .GLChecker.Add(New Checker(106, "L_EMPLOY"))
            .GLChecker.Add(New Checker(106, "L_GOODS"))

            '供应链检测
            '初始结存
            .ICChecker.Add(New Checker(206, "aa_storebalance"))
            '结存流水帐
            .ICChecker.Add(New Checker(204, "aa_billflow"))
            ' Inventory entries spell table names in lower or mixed case (for example l_GoodsType
            ' under 201 and l_goodstype under 203), and each name is passed to Checker exactly as
            ' written.
            .ICChecker.Add(New Checker(204, "l_billtype"))
            '采购单
            .ICChecker.Add(New Checker(209, "l_trader"))
            ' The 209 group, like the 210 group below, names every table that the purchase
            ' transfer (and the sale transfer) reads, header and detail tables included.
            .ICChecker.Add(New Checker(209, "am_kind"))
            .ICChecker.Add(New Checker(209, "l_goods"))
            .ICChecker.Add(New Checker(209, "l_unit"))
            .ICChecker.Add(New Checker(209, "m_operator"))
            .ICChecker.Add(New Checker(209, "p_purchasedetail"))
            .ICChecker.Add(New Checker(209, "p_purchase"))
            '分类
            .ICChecker.Add(New Checker(201, "l_GoodsType"))
            '存货
            .ICChecker.Add(New Checker(203, "l_goodstype"))
            .ICChecker.Add(New Checker(203, "am_kind"))
            .ICChecker.Add(New Checker(203, "l_goods"))
            '仓库
            .ICChecker.Add(New Checker(207, "l_Store"))
            .ICChecker.Add(New Checker(207, "l_goods"))
            .ICChecker.Add(New Checker(207, "aa_billflow"))
            '销售单
            .ICChecker.Add(New Checker(210, "am_kind"))
            .ICChecker.Add(New Checker(210, "l_trader"))
            .ICChecker.Add(New Checker(210, "l_goods"))
            .ICChecker.Add(New Checker(210, "l_unit"))
            .ICChecker.Add(New Checker(210, "m_operator"))
            .ICChecker.Add(New Checker(210, "s_sale"))
            .ICChecker.Add(New Checker(210, "s_saledetail"))
            '收发
            .ICChecker.Add(New Checker(205, "l_STORE"))
            '单据类型
            .ICChecker.Add(New Checker(202, "am_kind"))

            '固定资产检测
            '固定资产卡片
            .FAChecker.Add(New Checker(404, "aa_msfasset"))
            ' The fixed-asset checks cover the card, category, method and depreciation tables read
            ' by TransferFA_Card, TransferFA_Cate and TransferFA_Depreciation.
            .FAChecker.Add(New Checker(404, "af_fixedasset"))
            .FAChecker.Add(New Checker(404, "al_fatype"))
            .FAChecker.Add(New Checker(404, "al_fadeprmethod"))
            '类别
            .FAChecker.Add(New Checker(401, "al_fatype"))
            '折旧单
            .FAChecker.Add(New Checker(406, "aa_msfasset"))
            .FAChecker.Add(New Checker(406, "af_fixedasset"))

            '薪资检测
            '人员
            .WageChecker.Add(New Checker(301, ""))
        End With

    End Sub

    ''' <summary>
    ''' Reports False to the base class unconditionally.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Enumerates the child keys of a vendor key under HKEY_LOCAL_MACHINE and looks for a name
    ''' matching the Like pattern. For a match, the name of that key's first child key is taken as
    ''' the main version, one SearchParameter is added and the loop ends. If a matching key has no
    ''' children, the loop moves on to later keys. The result therefore holds zero or one entry.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        ' The explicit Return at the end overrides this assignment, so callers receive an empty
        ' list rather than Nothing when nothing is found.
        InstallResults = Nothing
        Dim lisResults As New List(Of SearchParameter)
        Dim sKey As String = ""
        Dim mainVer As String
        Dim keys() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData")
        For i As Integer = 0 To keys.Length - 1
            sKey = FormatValue(keys(i), iDataFormat.iString, Nothing, -1)
            ' Like with a leading and a trailing * matches any key name that contains the text
            ' between them.
            If sKey Like "*速达财务Pro 3G本地客户端程序*" Then
                Dim key32() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "Software\SuperData\" + keys(i))
                If key32.Length > 0 Then
                    ' Only the first name returned by EnumKeys is used; any further child keys are
                    ' ignored.
                    mainVer = key32(0)
                    lisResults.Add(New SearchParameter("速达财务CFO系列 V" + mainVer, ""))
                    Exit For
                End If
            End If
        Next i
        Return lisResults
    End Function

    ''' <summary>
    ''' Builds the account-set list in one of two ways, chosen by AccountLoadCate. AutoGet reads the
    ''' ACCSET tables of up to two catalog databases found in master. Any other mode starts from the
    ''' databases found by GetDataBases, keeps those with the expected name prefixes and reads each
    ''' one's company name from AM_SYSPARAM. Either way, a set is added only after CheckDataBase
    ''' accepts it, and each set gets its own DataProvider plus the four year and month values from
    ''' OnGetKingDeeOption.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        GetAccounts = Nothing
        Dim lisAcct As New List(Of FinRowItem)

        Dim sSQL As String = ""
        ' MainConn on CurrentMainConfig is replaced by a provider derived from it that targets
        ' master. The replacement outlives this call, so later users of MainConn work against
        ' master.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, "master")
        Dim i As Integer
        Dim vData As Object

        Dim rowItem As FinRowItem
        If AccountLoadCate = StdEnum.LoadCate.AutoGet Then
            '公司名检查
            sSQL = "select name "
            sSQL += vbCrLf + " from sysdatabases"
            ' upper() makes the match independent of how the names are stored. Ordering by name
            ' fixes which catalog comes first in the union.
            sSQL += vbCrLf + " where upper(name) = 'SDCW6003_CWACCSET' or upper(name) = 'SDCWSTD5000_CWACCSET'"
            sSQL += vbCrLf + " order by name"

            CurrentMainConfig.MainConn.CommandText = sSQL
            vData = CurrentMainConfig.MainConn.GetDataTable()
            If Not CheckEmpty(vData) Then
                sSQL = ""
                For i = 0 To vData.Rows.Count - 1
                    ' The separator goes before every select except the first, so the built text
                    ' forms a single UNION ALL.
                    If i <> 0 Then sSQL += vbCrLf + vbCrLf + " Union All " + vbCrLf
                    ' The account database name is the catalog name minus its last 8 characters,
                    ' followed by ACCSET.NAME. For example, SDCW6003_CWACCSET (17 characters)
                    ' keeps SDCW6003_, so a set named 001 maps to SDCW6003_001. Mid works on the
                    ' name as returned by sysdatabases, not on the uppercased form.
                    sSQL += vbCrLf + " select '" + Mid(vData.Rows(i).item(0), 1, Len(vData.Rows(i).Item(0)) - 8) + "' + NAME "
                    ' Sets with DELFLAG='1' are still listed; only their display name gets the
                    ' deleted suffix.
                    sSQL += vbCrLf + ", NAME + case when DELFLAG='1' then '(已删除)' else '' end "
                    sSQL += vbCrLf + ", CORPNAME"
                    ' Each branch reads ACCSET through a three-part name, so the query runs from
                    ' master without switching database.
                    sSQL &= vbCrLf + " from " & vData.Rows(i).Item(0) & ".dbo.ACCSET "
                Next
                ' Ordering by the first column sorts the combined rows by derived database name
                ' across both catalogs.
                sSQL += vbCrLf + " order by 1"
                CurrentMainConfig.MainConn.CommandText = sSQL
                vData = CurrentMainConfig.MainConn.GetDataTable()

                For i = 0 To vData.Rows.Count - 1
                    ' Column 0 holds the derived database name. Rows that CheckDataBase rejects
                    ' get no entry.
                    If CheckDataBase(CurrentMainConfig.MainConn, FormatValue(vData.Rows(i).Item(0), iDataFormat.iString, Nothing, -1), "") Then
                        Dim aConn As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, FormatValue(vData.Rows(i).Item(0), iDataFormat.iString, Nothing, -1))

                        rowItem = New FinRowItem
                        ' Code is the row's position in the sorted result, not a count of kept
                        ' rows, so a rejected row leaves a gap such as 000, 002.
                        rowItem.Code = Format(i, "000")
                        rowItem.Name = FormatValue(vData.Rows(i).Item(1), iString, Nothing, -1)
                        rowItem.CompanyName = FormatValue(vData.Rows(i).Item(2), iString, Nothing, -1)
                        ' DBName is the only place the physical database name is kept; Name holds
                        ' the display name from column 1.
                        rowItem.ExpPara.Add("DBName", FormatValue(vData.Rows(i).Item(0), iString, Nothing, -1))
                        ' Fills STARTYEAR, STARTMONTH, CURRACCYEAR and CURRACCMONTH from this
                        ' set's own AM_SYSPARAM through aConn. GetPeriods later relies on the
                        ' AcctInfo_UseMonth value filled here.
                        Me.OnGetKingDeeOption(aConn, rowItem.AcctInfo_UseYear, rowItem.AcctInfo_UseMonth, rowItem.AcctInfo_CurrentYear, rowItem.AcctInfo_CurrentMonth)
                        ' Once this row becomes CurrentRowItem, ItemConn is the connection that
                        ' SD_Option and GetYears query.
                        rowItem.ItemConn = aConn

                        lisAcct.Add(rowItem)
                    End If
                Next i
            End If
        Else
            'aa_cred
            'ala_subject

            vData = GetDataBases(CurrentMainConfig.MainConn, "aa_cred,AM_SYSPARAM")

            ' The table produced by GetDataBases must have a COL1 column holding database names,
            ' because the filter below reads it.
            If Not CheckEmpty(vData) Then
                ' A LIKE with a trailing % keeps only databases whose names begin with one of the
                ' two prefixes. If nothing is left, this branch adds no account sets.
                vData = New DataView(vData, "COL1 like 'SDCW6003%' or COL1 like 'SDCWSTD5000%'", "", DataViewRowState.CurrentRows).ToTable
            End If

            If Not CheckEmpty(vData) Then
                sSQL = ""
                For i = 0 To vData.Rows.Count - 1
                    ' Contains is case-sensitive, so only names that hold Template in exactly that
                    ' case are skipped.
                    If FormatValue(vData.rows(i).item(0), iString, Nothing, -1).ToString.Contains("Template") Then
                        Continue For
                    End If
                    ' The separator depends on whether text already exists rather than on the loop
                    ' index; otherwise skipped rows would leave a leading union all.
                    If sSQL <> "" Then
                        sSQL += vbCrLf + " union all "
                    End If
                    sSQL &= vbCrLf + "Select '" & FormatValue(vData.rows(i).item(0), iString, Nothing, -1)
                    ' The scalar subquery yields the COMPANYNAME parameter, or NULL when the
                    ' database has none. SQL Server raises an error if more than one row matches.
                    sSQL += "',(select DATAVALUE "
                    ' Brackets around the database name allow names with special characters, and
                    ' the .. form resolves AM_SYSPARAM through the default schema.
                    sSQL &= vbCrLf + " from [" & FormatValue(vData.rows(i).item(0), iString, Nothing, -1) & "]..AM_SYSPARAM"
                    sSQL += vbCrLf + " WHERE upper(NAME)='COMPANYNAME')"
                Next
                If sSQL <> "" Then
                    sSQL += vbCrLf + " order by 1"
                End If

                CurrentMainConfig.MainConn.CommandText = sSQL
                vData = CurrentMainConfig.MainConn.GetDataTable()

                If Not CheckEmpty(vData) Then
                    Dim j As Integer
                    For j = 0 To vData.Rows.Count - 1

                        ' A fresh master provider is built for each row and used only for the
                        ' existence check.
                        Dim db1 As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, "master")
                        If Not CheckDataBase(db1, vData.Rows(j).Item(0), "") Then
                            Continue For
                        End If

                        Dim aConn As DataProvider = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, vData.Rows(j).Item(0))


                        rowItem = New FinRowItem
                        ' As in the AutoGet branch, Code is the position in the sorted result, so
                        ' rejected databases leave gaps.
                        rowItem.Code = Format(j, "000")
                        rowItem.Name = FormatValue(vData.Rows(j).Item(1), iString, Nothing, -1)
                        ' Name and CompanyName both take the company name from column 1; the
                        ' database name is kept only in DBName.
                        rowItem.CompanyName = FormatValue(vData.Rows(j).Item(1), iString, Nothing, -1)
                        rowItem.ExpPara.Add("DBName", FormatValue(vData.Rows(j).item(0), iString, Nothing, -1))
                        Me.OnGetKingDeeOption(aConn, rowItem.AcctInfo_UseYear, rowItem.AcctInfo_UseMonth, rowItem.AcctInfo_CurrentYear, rowItem.AcctInfo_CurrentMonth)
                        rowItem.ItemConn = aConn

                        lisAcct.Add(rowItem)
                    Next j
                End If


            End If
        End If

        Return lisAcct
    End Function

    ''' <summary>
    ''' All four outputs are reset to 0 first, so an empty result leaves the set with zero years and
    ''' months. Values are then matched to the outputs by parameter name.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, _
    ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        Dim dt As DataTable
        ' NAME is compared in uppercase and also returned in uppercase, so the Select Case labels
        ' below match regardless of the stored case.
        db.CommandText = "Select DATAVALUE, upper(NAME) from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'" _
        + " or upper(NAME)='STARTMONTH' or upper(NAME)='CURRACCYEAR' or upper(NAME)='CURRACCMONTH' "
        dt = db.GetDataTable()
        If CheckEmpty(dt) Then Exit Sub
        For Each dr As DataRow In dt.Rows
            ' Rows are matched by name, not by position, and a repeated name overwrites the
            ' earlier value. For example, a STARTMONTH row holding 3 sets FStartPeriod to 3.
            Select Case FormatValue(dr.Item(1), iString, Nothing, -1).ToString
                Case "STARTYEAR" : FStartYear = FormatValue(dr.Item(0), iNumber, Nothing, -1)
                Case "STARTMONTH" : FStartPeriod = FormatValue(dr.Item(0), iNumber, Nothing, -1)
                Case "CURRACCYEAR" : FCurrYear = FormatValue(dr.Item(0), iNumber, Nothing, -1)
                Case "CURRACCMONTH" : FCurrPeriod = FormatValue(dr.Item(0), iNumber, Nothing, -1)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string unconditionally; GetAccounts already sets CompanyName on each row.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Lists every year from STARTYEAR to CURRACCYEAR inclusive for the current account set; for
    ''' example, start 2008 and current 2010 give 2008, 2009, 2010. STARTYEAR is read directly and
    ''' CURRACCYEAR through SD_Option, both on CurrentRowItem.ItemConn. The result is Nothing when
    ''' STARTYEAR is missing or not positive, and an empty list when the current year is earlier
    ''' than the start year.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        GetYears = Nothing
        Dim lisYears As New List(Of Integer)
        Dim iBegYear As Integer
        Dim iEndYear As Integer
        Dim sSQL As String
        Dim vData As DataTable
        Dim iYear As Integer
        sSQL = " Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='STARTYEAR'"

        CurrentRowItem.ItemConn.CommandText = sSQL
        vData = CurrentRowItem.ItemConn.GetDataTable

        If Not CheckEmpty(vData) Then
            iBegYear = FormatValue(vData.Rows(0).Item(0), iNumber, Nothing, -1)
            ' SD_Option overwrites ItemConn.CommandText. It runs only after the STARTYEAR result
            ' has been fetched into vData, so that read is unaffected.
            iEndYear = FormatValue(SD_Option("CURRACCYEAR"), iNumber, Nothing, -1)
        End If

        ' Exiting here returns the Nothing assigned at the top, not an empty list.
        If iBegYear <= 0 Then Exit Function
        For iYear = iBegYear To iEndYear
            lisYears.Add(iYear)
        Next
        GetYears = lisYears
    End Function
    ''' <summary>
    ''' Fetches one AM_SYSPARAM value by name from CurrentRowItem.ItemConn, uppercasing the name on
    ''' both sides so the lookup ignores case. It returns the first DATAVALUE, or an empty string
    ''' when the table is Nothing or has no rows.
    ''' </summary>
    Private Function SD_Option(ByVal str As String) As String

        CurrentRowItem.ItemConn.CommandText = "Select DATAVALUE from AM_SYSPARAM WHERE upper(NAME)='" + UCase(str) + "'"

        Dim dt As DataTable = CurrentRowItem.ItemConn.GetDataTable
        ' Rows.Count is used as a Boolean here, so any nonzero count is treated as True.
        If Not IsNothing(dt) AndAlso dt.Rows.Count Then
            ' When one name has several rows, only the first is returned. The value is converted
            ' to String by the function's return type.
            Return dt.Rows(0).Item(0)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Lists the months available for CurrentRowItem.Year. In the start year the list runs from
    ''' AcctInfo_UseMonth to 12; in any later year up to CURRACCYEAR it runs from 1 to 12; for a
    ''' year outside that range the result is Nothing. For example, start 2009 with UseMonth 4 gives
    ''' 4..12 for 2009 and 1..12 for 2010. The start month is the value cached on the row by
    ''' OnGetKingDeeOption, while both years are re-read through SD_Option.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        GetPeriods = Nothing
        Dim lisPeriods As New List(Of Integer)
        Dim iMonth As Integer
        Dim iBegYear As Integer
        Dim iEndYear As Integer

        iBegYear = FormatValue(SD_Option("STARTYEAR"), iNumber, Nothing, -1)
        iEndYear = FormatValue(SD_Option("CURRACCYEAR"), iNumber, Nothing, -1)

        If CurrentRowItem.Year < iBegYear OrElse CurrentRowItem.Year > iEndYear Then Exit Function
        If iBegYear = CurrentRowItem.Year Then
            ' If AcctInfo_UseMonth is above 12, this loop runs zero times and an empty list is
            ' returned.
            For iMonth = CurrentRowItem.AcctInfo_UseMonth To 12
                lisPeriods.Add(iMonth)
            Next
        Else
            For iMonth = 1 To 12
                lisPeriods.Add(iMonth)
            Next
        End If
        GetPeriods = lisPeriods
    End Function
    ''' <summary>
    ''' Passes the SQL produced by the inherited GetDefineData straight to TranData.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean

        Return CurrentTransfer.TranData(GetDefineData())

    End Function
    Protected Overrides Function TransferPeriod() As Boolean
        TransferPeriod = False
        ' TranData's result replaces the initial False. The period list comes from the inherited
        ' GetPeriodSQL, called with ePeriodType.KingDee and 0.
        TransferPeriod = CurrentTransfer.TranData(GetPeriodSQL(Core.Enums.ePeriodType.KingDee, 0))

    End Function

    ''' <summary>
    ''' Builds one UNION ALL that lists every auxiliary item, tagged with type codes '1' to '5' in
    ''' the same slot order used by TransferProjectType and by the AcctProjTypeCode columns of
    ''' TransferAccount. All items are flat: no parent, level 1, marked as detail.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        ' Column aliases appear only in the first branch, because a union takes its column names
        ' from the first select.
        sSQL = "Select '1'" + AppendColName("ProjTypeCode")
        ' Every code and name is cast to varchar(40), so numeric ids such as DEPARTMENTID and
        ' PROJECTID share a type with the string codes of the other branches.
        sSQL += vbCrLf + "," + SD_Cast("CODE") + AppendColName("ProjCode")
        sSQL += vbCrLf + "," + SD_Cast("NAME") + AppendColName("ProjName")
        sSQL += vbCrLf + ",''" + AppendColName("ProjParentCode")
        sSQL += vbCrLf + " ,1" + AppendColName("ProjLevel")
        sSQL += vbCrLf + " ,1" + AppendColName("ProjIsDetail")
        sSQL += vbCrLf + " From L_TRADER  "
        ' The trader with id -1 is left out; the other tables are taken in full.
        sSQL += vbCrLf + "where traderid <>-1 "


        sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf
        sSQL += vbCrLf + " Select '2'"
        ' Departments and projects are identified by their id rather than a code column.
        ' TransferBalance and TransferVoucher emit the same ids in slots 2 and 5, so the values
        ' match.
        sSQL += vbCrLf + "," + SD_Cast("DEPARTMENTID")
        sSQL += vbCrLf + "," + SD_Cast("NAME")
        sSQL += vbCrLf + ",''"
        sSQL += vbCrLf + " ,1"
        sSQL += vbCrLf + " ,1"
        sSQL += vbCrLf + " From L_DEPARTMENT"

        sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf
        sSQL += vbCrLf + " Select '3'"
        sSQL += vbCrLf + "," + SD_Cast("CODE")
        sSQL += vbCrLf + "," + SD_Cast("NAME")
        sSQL += vbCrLf + ",'',1,1"
        sSQL += vbCrLf + " From L_EMPLOY"

        sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf
        sSQL += vbCrLf + " Select '4'"
        sSQL += vbCrLf + "," + SD_Cast("CODE")
        sSQL += vbCrLf + "," + SD_Cast("NAME")
        sSQL += vbCrLf + ",'',1,1"
        sSQL += vbCrLf + " From L_GOODS"

        sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf
        sSQL += vbCrLf + " Select '5'"
        sSQL += vbCrLf + "," + SD_Cast("PROJECTID")
        sSQL += vbCrLf + "," + SD_Cast("NAME")
        sSQL += vbCrLf + ",'',1,1"
        sSQL += vbCrLf + " From AL_PROJECT"

        ' Sorts by type code, then item code. Because the codes are varchar, numeric ids sort as
        ' text, so 10 comes before 9.
        sSQL += vbCrLf + vbCrLf + " Order by 1,2"


        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Emits one row per auxiliary type, but only for types whose source table has at least one
    ''' row. SELECT distinct of a constant over a table returns one row when the table is non-empty
    ''' and none when it is empty.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        sSQL += vbCrLf + " SELECT distinct '1'" + AppendColName("ProjTypeCode")
        sSQL += vbCrLf + ",'往来核算'" + AppendColName("ProjTypeName")
        sSQL += vbCrLf + " FROM L_TRADER"

        sSQL += vbCrLf + " union all "
        sSQL += vbCrLf + " SELECT distinct '2','部门核算'"
        sSQL += vbCrLf + " FROM L_DEPARTMENT "
        sSQL += vbCrLf + " union all "
        sSQL += vbCrLf + " SELECT distinct '3','人员核算'"
        sSQL += vbCrLf + " FROM L_EMPLOY "
        sSQL += vbCrLf + " union all "

        sSQL += vbCrLf + " SELECT distinct '4','产品核算'"
        sSQL += vbCrLf + " FROM L_GOODS "
        sSQL += vbCrLf + " union all "

        sSQL += vbCrLf + " SELECT distinct '5','项目核算'"
        sSQL += vbCrLf + " FROM AL_PROJECT "


        sSQL += vbCrLf + " ORDER BY 1"

        Return CurrentTransfer.TranData(sSQL)

    End Function
    ''' <summary>
    ''' Wraps a column expression in cast(... as varchar(40)) so that union branches and join keys
    ''' compare as strings. String values longer than 40 characters are cut to 40 by the cast.
    ''' </summary>
    Private Function SD_Cast(ByVal sFeild As String) As String
        Return "cast(" + sFeild + " as varchar(40))"
    End Function

    ''' <summary>
    ''' Lists the chart of accounts with category, balance direction, auxiliary slots, and quantity
    ''' and currency extras. DISTINCT drops repeated rows, and the left joins keep subjects that
    ''' have no unit, currency or subtype row.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

            sSQL = "SELECT distinct s.SUBCODE" + AppendColName("AcctCode")
            sSQL += vbCrLf + ",s.name" + AppendColName("AcctName")
            ' AcctCate normally uses the subject's subtype. When that subtype is 0, it falls back
            ' to the highest subtypeid among subjects whose code starts with the same first
            ' character. The effective value maps 0 to 6, 1 and 2 to 1, 3 and 4 to 2, 5 to 3, 6 to
            ' 4, and anything else to 5. For example, subject 1002 with subtype 0, whose
            ' 1-prefixed subjects reach at most 3, gets category 2. A subtypeid with no al_subtype
            ' row leaves b.subtypeid NULL, every comparison fails, and the category is 5.
            sSQL += vbCrLf + "    ,case when (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=0 then 6"
            sSQL += vbCrLf + " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=1 then 1 "
            sSQL += vbCrLf + "  when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=2 then 1"

        sSQL += vbCrLf + " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=3 then 2"
            sSQL += vbCrLf + "  when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=4 then 2"
            sSQL += vbCrLf + " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=5 then 3"
            sSQL += vbCrLf + " when  (case when b.subtypeid =0 then (select MAX(subtypeid) from al_subject where subcode like  left(s.subcode,1)+'%'  ) else b.subtypeid end)=6 then 4"
            sSQL += vbCrLf + "  else 5 end" + AppendColName("AcctCate")
            ' isdebit 1 gives 1 and isdebit 0 gives -1.
            sSQL += vbCrLf + ",s.isdebit * 2 - 1 " + AppendColName("AcctDC")
            ' Adding the five flags counts the auxiliary types in use. For example, TOTRADER=1 and
            ' TOEMP=1 give 2, with codes '1' and '3' in slots 1 and 3 and empty strings elsewhere.
            sSQL += vbCrLf + ",s.TOTRADER + s.TODEPARTMENT + s.TOEMP + s.TOGOODS + s.TOPROJECT" + AppendColName("AcctProjCount")
            sSQL += vbCrLf + ",case when s.TOTRADER =1 then '1' else '' end" + AppendColName("AcctProjTypeCode1")
            sSQL += vbCrLf + ",case when s.TODEPARTMENT =1 then '2' else '' end" + AppendColName("AcctProjTypeCode2")
            sSQL += vbCrLf + ",case when s.TOEMP =1 then '3' else '' end" + AppendColName("AcctProjTypeCode3")
            sSQL += vbCrLf + ",case when s.TOGOODS =1 then '4' else '' end" + AppendColName("AcctProjTypeCode4")
            sSQL += vbCrLf + ",case when s.TOPROJECT =1 then '5' else '' end" + AppendColName("AcctProjTypeCode5")

        sSQL += vbCrLf + ",s.toqty" + AppendColName("FX_SFSLHS")
        sSQL += vbCrLf + ",u.name" + AppendColName("FX_SLHSUnit")
        sSQL += vbCrLf + ",s.isadjrate" + AppendColName("FX_SFQMTH")
        sSQL += vbCrLf + ",m.code" + AppendColName("FX_WBBZ")
        sSQL += vbCrLf + " FROM AL_SUBJECT s"
        sSQL += vbCrLf + " Left Join l_unit u on s.unitid = u.unitid"
        ' Because the join requires moneyid <> 0, subjects whose moneyid is 0 get a NULL FX_WBBZ
        ' even if AL_money has a row with that id.
        sSQL += vbCrLf + " Left Join AL_money m on s.moneyid = m.moneyid and m.moneyid <> 0 "
        sSQL += vbCrLf + " left join al_subtype b on s.subtypeid=b.subtypeid "



        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends opening balances as of the start of BegPeriod, per account code and per auxiliary
    ''' combination. In the account set's first year (Year equals AcctInfo_UseYear), it also
    ''' left-joins cumulative debit and credit totals from vouchers with CREDID -1 dated from
    ''' January through BegPeriod. In any other year those six columns are 0.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim sSQL As String = ""

        If CurrentRowItem.Year = CurrentRowItem.AcctInfo_UseYear Then

            sSQL += vbCrLf + "select  "
            sSQL += vbCrLf + " AA.code " + AppendColName("AcctCode")
            sSQL += vbCrLf + ",AA.projCode1" + AppendColName("ProjCode1")
            sSQL += vbCrLf + ",AA.projCode2" + AppendColName("ProjCode2")
            sSQL += vbCrLf + ",AA.projCode3" + AppendColName("ProjCode3")
            sSQL += vbCrLf + ",AA.projCode4" + AppendColName("ProjCode4")
            sSQL += vbCrLf + ",AA.projCode5" + AppendColName("ProjCode5")
            sSQL += vbCrLf + ",AA.begbal" + AppendColName("BegBal")
            sSQL += vbCrLf + ",AA.begqty" + AppendColName("BegQty")
            sSQL += vbCrLf + ",AA.wbcode" + AppendColName("FX_CurNO")
            sSQL += vbCrLf + ",AA.wbname" + AppendColName("FX_CurName")
            sSQL += vbCrLf + ",AA.wbbegbal" + AppendColName("FX_BAmount_s")
            sSQL += vbCrLf + ",BB.LJJF" + AppendColName("FX_LJ_JF")
            sSQL += vbCrLf + ",BB.LJDF" + AppendColName("FX_LJ_DF")
            sSQL += vbCrLf + ",BB.LJJFWB" + AppendColName("FX_LJ_JF_WB")
            sSQL += vbCrLf + ",BB.LJDFWB" + AppendColName("FX_LJ_DF_WB")
            sSQL += vbCrLf + ",BB.LJJFSL" + AppendColName("FX_LJ_JF_SL")
            sSQL += vbCrLf + ",BB.LJDFSL" + AppendColName("FX_LJ_DF_SL")

            sSQL += vbCrLf + " from "
            ' The AA block unions three groupings. The first covers parent subjects (isdetail=0),
            ' summing every line whose subject code starts with the parent's. The second covers
            ' every subject over its own lines. The third covers every subject per combination of
            ' auxiliary codes, limited to lines that carry at least one code.
            sSQL += vbCrLf + "(select p.subCode as code"
            Dim i As Integer
            ' The loop emits five cast('' as varchar(40)) columns aliased projCode1 to projCode5,
            ' so the non-auxiliary rows share column types with the cast codes of the third
            ' branch.
            For i = 1 To 5
                sSQL += vbCrLf + "," + SD_Cast("''")
                Select Case i
                    Case 1
                        sSQL += vbCrLf + "as projCode1"
                    Case 2
                        sSQL += vbCrLf + "as projCode2"
                    Case 3
                        sSQL += vbCrLf + "as projCode3"
                    Case 4
                        sSQL += vbCrLf + "as projCode4"
                    Case 5
                        sSQL += vbCrLf + "as projCode5"
                End Select
            Next

            ' The balance is signed by the subject's direction. With isdebit 0, debit 100 and
            ' credit 300 give -1 × (100 − 300) = 200.
            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.debit-B.credit))as begbal"
            ' TODEBIT*2-1 makes a debit-side line's quantity positive and a credit-side line's
            ' quantity negative before the direction sign is applied.
            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0)) as begqty"

            sSQL += vbCrLf + ",max (mo.code)as wbcode"
            sSQL += vbCrLf + ",max (mo.name)as wbname"
            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.rawdebit-B.rawcredit))as wbbegbal"

            sSQL += vbCrLf + " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "
            ' The comma adds AL_SUBJECT p as a cross join, and the LIKE condition in WHERE narrows
            ' it to each parent and its descendants. The same condition also turns the left join
            ' on S into an effective inner join, because a NULL code never matches.
            sSQL += vbCrLf + " ,AL_SUBJECT p "

            ' Year and month are zero-padded into a fixed-width string, so the < comparison
            ' follows calendar order. Year 2010 with BegPeriod 3 gives '201003', which takes every
            ' voucher up to February 2010.
            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "'"

            ' The >= -2 test admits ids -2 and -1 as well as every higher id.
            sSQL += vbCrLf + "and M.CREDID >= -2 and ( p.isdetail=0 "
            sSQL += vbCrLf + ")"
            ' Vouchers with binderid 3 are excluded here and in every other branch of this query.
            sSQL += vbCrLf + "and M.binderid<>3  and s.subCode like p.subCode + '%'"

            sSQL += vbCrLf + " Group By p.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + " select S.subCode"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"

            sSQL += vbCrLf + ",max (mo.code)"
            sSQL += vbCrLf + ",max (mo.name)"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"
            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "'"

            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + " select S.subCode"
            sSQL += vbCrLf + "," + SD_Cast("t.code")

            sSQL += vbCrLf + "," + SD_Cast("b.DEPARTMENTID")
            sSQL += vbCrLf + "," + SD_Cast("e.code")
            sSQL += vbCrLf + "," + SD_Cast("g.code")

            sSQL += vbCrLf + "," + SD_Cast("b.PROJECTID")
            sSQL += vbCrLf + ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"

            sSQL += vbCrLf + ",max (mo.code)"
            sSQL += vbCrLf + ",max (mo.name)"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"

            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " Left join L_TRADER T on B.TRADERID=T.TRADERID"
            sSQL += vbCrLf + " Left join L_EMPLOY E on B.EMPID = E.EMPID"
            sSQL += vbCrLf + " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "'"

            ' A line enters this branch only if at least one of the five auxiliary codes, cast to
            ' string, is non-empty.
            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID >= -2 and (isnull(cast(t.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(b.DEPARTMENTID as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(e.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(g.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(b.PROJECTID as varchar(40)),'')<>'' )"

            ' Grouping by all five codes gives one row per distinct combination. An unset slot
            ' stays NULL here rather than an empty string.
            sSQL += vbCrLf + " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
            sSQL += vbCrLf + " ) AA"

            sSQL += vbCrLf + "left join "

            ' BB holds cumulative movements split into debit and credit totals. It uses the same
            ' three groupings as AA, with hs1 to hs5 in place of the slot columns.
            sSQL += vbCrLf + "(select p.subCode as Code"

            sSQL += vbCrLf + ",Sum(B.debit) as LJJF"
            sSQL += vbCrLf + ",Sum(B.credit) as LJDF"
            sSQL += vbCrLf + ",Sum(B.rawdebit) as LJJFWB"
            sSQL += vbCrLf + ",Sum(B.rawcredit) as LJDFWB"

            ' Quantity goes to LJJFSL for debit-side lines and to LJDFSL for credit-side lines,
            ' decided by the same TODEBIT*2-1 sign used for balances.
            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"
            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL"

            sSQL += vbCrLf + ",'' as hs1"
            sSQL += vbCrLf + ",'' as hs2"
            sSQL += vbCrLf + ",'' as hs3"
            sSQL += vbCrLf + ",'' as hs4"
            sSQL += vbCrLf + ",'' as hs5"

            sSQL += vbCrLf + " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "
            sSQL += vbCrLf + " ,AL_SUBJECT p "

            ' BETWEEN is inclusive, so Year 2010 with BegPeriod 3 covers '201001' through
            ' '201003'.
            sSQL += vbCrLf + " Where (m.credyearmonth between'" + Format(CurrentRowItem.Year, "0000") + Format(1, "00") + "'"

            sSQL += vbCrLf + "and '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "')"

            ' Only CREDID -1 vouchers count toward the cumulative totals, whereas AA takes every
            ' id from -2 upward.
            sSQL += vbCrLf + "and M.CREDID = -1 and ( p.isdetail=0 "
            sSQL += vbCrLf + ")"
            sSQL += vbCrLf + "and M.binderid<>3  and s.subCode like p.subCode + '%'"

            sSQL += vbCrLf + " Group By p.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + "select S.subCode as Code"

            sSQL += vbCrLf + ",Sum(B.debit) as LJJF"
            sSQL += vbCrLf + ",Sum(B.credit) as LJDF"
            sSQL += vbCrLf + ",Sum(B.rawdebit) as LJJFWB"
            sSQL += vbCrLf + ",Sum(B.rawcredit) as LJDFWB"

            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"
            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"

            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where (m.credyearmonth between'" + Format(CurrentRowItem.Year, "0000") + Format(1, "00") + "'"

            sSQL += vbCrLf + "and '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "')"

            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID =-1 Group By s.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + "select S.subCode as Code"

            sSQL += vbCrLf + ",Sum(B.debit) as LJJF"
            sSQL += vbCrLf + ",Sum(B.credit) as LJDF"
            sSQL += vbCrLf + ",Sum(B.rawdebit) as LJJFWB"
            sSQL += vbCrLf + ",Sum(B.rawcredit) as LJDFWB"

            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"
            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL"

            sSQL += vbCrLf + "," + SD_Cast("t.code") + "as hs1"
            sSQL += vbCrLf + "," + SD_Cast("b.DEPARTMENTID") + "as hs2"
            sSQL += vbCrLf + "," + SD_Cast("e.code") + "as hs3"
            sSQL += vbCrLf + "," + SD_Cast("g.code") + "as hs4"

            sSQL += vbCrLf + "," + SD_Cast("b.PROJECTID") + "as hs5"

            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " Left join L_TRADER T on B.TRADERID=T.TRADERID"
            sSQL += vbCrLf + " Left join L_EMPLOY E on B.EMPID = E.EMPID"
            sSQL += vbCrLf + " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where  M.CREDID = -1 and M.binderid<>3 and (m.credyearmonth between'" + Format(CurrentRowItem.Year, "0000") + Format(1, "00") + "'"

            sSQL += vbCrLf + " and '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "')"

            sSQL += vbCrLf + "and (isnull(cast(t.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(b.DEPARTMENTID as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(e.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(g.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(b.PROJECTID as varchar(40)),'')<>'' )"

            sSQL += vbCrLf + " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
            sSQL += vbCrLf + " ) BB"
            ' Rows are joined on account code and on all five slots. Mapping NULL to '1' on both
            ' sides lets an unset slot in AA match an unset slot in BB. AA rows with no
            ' counterpart keep NULL in the cumulative columns.
            sSQL += vbCrLf + "on AA.code=BB.code "
            sSQL += vbCrLf + "and (case when AA.projCode1 is NULL then '1' else AA.projCode1 end)=(case when BB.hs1 is NULL then '1' else BB.hs1 end) "
            sSQL += vbCrLf + "and (case when AA.projCode2 is NULL then '1' else AA.projCode2 end)=(case when BB.hs2 is NULL then '1' else BB.hs2 end)"
            sSQL += vbCrLf + "and (case when AA.projCode3 is NULL then '1' else AA.projCode3 end)=(case when BB.hs3 is NULL then '1' else BB.hs3 end)"
            sSQL += vbCrLf + "and (case when AA.projCode4 is NULL then '1' else AA.projCode4 end)=(case when BB.hs4 is NULL then '1' else BB.hs4 end)"
            sSQL += vbCrLf + "and (case when AA.projCode5 is NULL then '1' else AA.projCode5 end)=(case when BB.hs5 is NULL then '1' else BB.hs5 end)"
            sSQL += vbCrLf + "order by 1"
        Else

            ' In other years the same AA block is built, but the cumulative columns are the
            ' constant 0 and no BB join is made.
            sSQL += vbCrLf + "select  "
            sSQL += vbCrLf + " AA.code " + AppendColName("AcctCode")
            sSQL += vbCrLf + ",AA.projCode1" + AppendColName("ProjCode1")
            sSQL += vbCrLf + ",AA.projCode2" + AppendColName("ProjCode2")
            sSQL += vbCrLf + ",AA.projCode3" + AppendColName("ProjCode3")
            sSQL += vbCrLf + ",AA.projCode4" + AppendColName("ProjCode4")
            sSQL += vbCrLf + ",AA.projCode5" + AppendColName("ProjCode5")
            sSQL += vbCrLf + ",AA.begbal" + AppendColName("BegBal")
            sSQL += vbCrLf + ",AA.begqty" + AppendColName("BegQty")
            sSQL += vbCrLf + ",AA.wbcode" + AppendColName("FX_CurNO")
            sSQL += vbCrLf + ",AA.wbname" + AppendColName("FX_CurName")
            sSQL += vbCrLf + ",AA.wbbegbal" + AppendColName("FX_BAmount_s")
            sSQL += vbCrLf + ",0" + AppendColName("FX_LJ_JF")
            sSQL += vbCrLf + ",0" + AppendColName("FX_LJ_DF")
            sSQL += vbCrLf + ",0" + AppendColName("FX_LJ_JF_WB")
            sSQL += vbCrLf + ",0" + AppendColName("FX_LJ_DF_WB")
            sSQL += vbCrLf + ",0" + AppendColName("FX_LJ_JF_SL")
            sSQL += vbCrLf + ",0" + AppendColName("FX_LJ_DF_SL")

            sSQL += vbCrLf + " from "
            sSQL += vbCrLf + "(select p.subCode as code"
            Dim i As Integer
            For i = 1 To 5
                sSQL += vbCrLf + "," + SD_Cast("''")
                Select Case i
                    Case 1
                        sSQL += vbCrLf + "as projCode1"
                    Case 2
                        sSQL += vbCrLf + "as projCode2"
                    Case 3
                        sSQL += vbCrLf + "as projCode3"
                    Case 4
                        sSQL += vbCrLf + "as projCode4"
                    Case 5
                        sSQL += vbCrLf + "as projCode5"
                End Select
            Next

            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.debit-B.credit))as begbal"
            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0)) as begqty"

            sSQL += vbCrLf + ",max (mo.code)as wbcode"
            sSQL += vbCrLf + ",max (mo.name)as wbname"
            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.rawdebit-B.rawcredit))as wbbegbal"

            sSQL += vbCrLf + " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "
            sSQL += vbCrLf + " ,AL_SUBJECT p "

            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "'"

            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID >= -2 and ( p.isdetail=0 "
            sSQL += vbCrLf + ")"
            sSQL += vbCrLf + " and s.subCode like p.subCode + '%'"

            sSQL += vbCrLf + " Group By p.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + " select S.subCode"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",''"
            sSQL += vbCrLf + ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"

            sSQL += vbCrLf + ",max (mo.code)"
            sSQL += vbCrLf + ",max (mo.name)"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"
            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "'"

            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + " select S.subCode"
            sSQL += vbCrLf + "," + SD_Cast("t.code")
            sSQL += vbCrLf + "," + SD_Cast("b.DEPARTMENTID")
            sSQL += vbCrLf + "," + SD_Cast("e.code")
            sSQL += vbCrLf + "," + SD_Cast("g.code")
            sSQL += vbCrLf + "," + SD_Cast("b.PROJECTID")
            sSQL += vbCrLf + ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"

            sSQL += vbCrLf + ",max (mo.code)"
            sSQL += vbCrLf + ",max (mo.name)"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.rawdebit-B.rawcredit))"

            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " Left join L_TRADER T on B.TRADERID=T.TRADERID"
            sSQL += vbCrLf + " Left join L_EMPLOY E on B.EMPID = E.EMPID"
            sSQL += vbCrLf + " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(CurrentRowItem.BegPeriod, "00") + "'"

            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID >= -2 and (isnull(cast(t.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(b.DEPARTMENTID as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(e.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(g.code as varchar(40)),'')<>''"
            sSQL += vbCrLf + "or isnull(cast(b.PROJECTID as varchar(40)),'')<>'' )"

            sSQL += vbCrLf + " Group By s.subCode,t.code,b.DEPARTMENTID,e.code,g.code,b.PROJECTID"
            sSQL += vbCrLf + " ) AA"
            sSQL += vbCrLf + " order by 1"

        End If

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Sends one result per period from BegPeriod to EndPeriod. Each result holds the balance
    ''' before that month plus that month's debit and credit totals, in amount and quantity, for
    ''' parent and own subjects, without auxiliary splits. For example, BegPeriod 3 and EndPeriod 5
    ''' give three queries with IntPeriod 3, 4 and 5.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""


        Dim i As Integer
        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = " select "
            sSQL += vbCrLf + " code" + AppendColName("Code")
            ' The period number is written into the SQL as a literal, so each result carries its
            ' own IntPeriod.
            sSQL += vbCrLf + "," + CStr(i) + AppendColName("IntPeriod")
            sSQL += vbCrLf + ",sum( begbal) " + AppendColName("BegBal")
            sSQL += vbCrLf + ",sum( begqty) " + AppendColName("BegQty")
            sSQL += vbCrLf + ",sum(ljjf )" + AppendColName("DebitBal")
            sSQL += vbCrLf + ",sum(ljdf )" + AppendColName("CreditBal")

            sSQL += vbCrLf + ",sum(slljjf)" + AppendColName("DebitQty")
            sSQL += vbCrLf + ",sum(slljdf) " + AppendColName("CreditQty")

            sSQL += vbCrLf + "from"

            ' The inner union has four branches: opening balance rolled up to parents, opening
            ' balance per subject, the month's movement rolled up to parents, and the month's
            ' movement per subject. Each branch leaves the other pair of columns at 0.
            sSQL += vbCrLf + "(select p.subCode as code"
            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.debit-B.credit))as begbal"
            sSQL += vbCrLf + ",Sum((p.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0)) as begqty"

            sSQL += vbCrLf + ",0 as ljjf"
            sSQL += vbCrLf + ",0 as ljdf"
            sSQL += vbCrLf + ",0 as slljjf"
            sSQL += vbCrLf + ",0 as slljdf"


            sSQL += vbCrLf + " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "
            sSQL += vbCrLf + " ,AL_SUBJECT p "


            ' For period 4 of 2010, the opening part takes every voucher before '201004'.
            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(i, "00") + "'"

            sSQL += vbCrLf + "and M.CREDID >= -2 and ( p.isdetail=0 )"
            sSQL += vbCrLf + "and M.binderid<>3 and s.subCode like p.subCode + '%'"

            sSQL += vbCrLf + " Group By p.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + " select S.subCode"
            sSQL += vbCrLf + ",Sum((S.isdebit*2-1)*(B.debit-B.credit))"
            sSQL += vbCrLf + ",Sum((s.isdebit*2-1)*(B.TODEBIT*2 -1) * ISNULL(B.QUANTITY,0))"

            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where m.credyearmonth < '" + Format(CurrentRowItem.Year, "0000") _
            + Format(i, "00") + "'"

            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + "select p.subCode as code"

            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + ",Sum(B.debit)"
            sSQL += vbCrLf + ",Sum(B.credit)"


            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) "
            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)"

            sSQL += vbCrLf + " From (AA_CRED M inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " Left join AL_SUBJECT S on B.SubjectID=S.SubjectID) "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "
            sSQL += vbCrLf + " ,AL_SUBJECT p "

            ' The movement parts use equality, so they take only the vouchers of month i.
            sSQL += vbCrLf + " Where m.credyearmonth = '" + Format(CurrentRowItem.Year, "0000") + Format(i, "00") + "'"

            sSQL += vbCrLf + "and M.CREDID >= -2 and ( p.isdetail=0 )"
            sSQL += vbCrLf + "and M.binderid<>3 and s.subCode like p.subCode + '%'"

            sSQL += vbCrLf + " Group By p.subCode"

            sSQL += vbCrLf + vbCrLf + " union all" + vbCrLf

            sSQL += vbCrLf + " select S.subCode"
            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + ",0"
            sSQL += vbCrLf + ",Sum(B.debit)"
            sSQL += vbCrLf + ",Sum(B.credit)"

            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=1 then  ISNULL(B.QUANTITY,0) else 0 end) as LJJFSL"
            sSQL += vbCrLf + ",Sum(case when (B.TODEBIT*2 -1)=-1 then  ISNULL(B.QUANTITY,0) else 0 end)  as LJDFSL"

            sSQL += vbCrLf + " From AA_CRED M "
            sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
            sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID "
            sSQL += vbCrLf + " left join AL_money mo on S.moneyid = mo.moneyid "

            sSQL += vbCrLf + " Where m.credyearmonth = '" + Format(CurrentRowItem.Year, "0000") + Format(i, "00") + "'"

            sSQL += vbCrLf + "and M.binderid<>3 and M.CREDID >= -2 Group By s.subCode"

            sSQL += vbCrLf + ")AA"
            ' The outer GROUP BY adds the four parts together, so each code yields one row for the
            ' period.
            sSQL += vbCrLf + " Group By AA.code order by 1"
            ' TranData gets False for the first period and True for every later one. The loop
            ' stops at the first failure, and this method does nothing to withdraw results already
            ' sent for earlier periods.
            If Not CurrentTransfer.TranData(sSQL, i > CurrentRowItem.BegPeriod) Then Return False

        Next i
        ' Returns True only when TranData succeeded for every period.
        Return True
    End Function

    ''' <summary>
    ''' Sends every voucher line dated from the start of BegPeriod to the end of EndPeriod, with its
    ''' voucher header, subject, auxiliary codes, operator, currency and unit. The date range
    ''' filters on BILLDATE, not CREDYEARMONTH, with bounds from the inherited GetBegDate and
    ''' GetEndDate.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean

        Dim sSQL As String = ""

        sSQL = "SELECT m.credid" + AppendColName("Flag")
        sSQL += vbCrLf + ",m.BILLDATE" + AppendColName("MakeDate")
        ' The period is the last two characters of CREDYEARMONTH, so '201004' gives '04'.
        sSQL += vbCrLf + ",right(m.CREDYEARMONTH,2)" + AppendColName("IntPeriod")
        sSQL += vbCrLf + ",L.NAME" + AppendColName("VchGroup")
        sSQL += vbCrLf + ",M.CREDNO" + AppendColName("GroupNum")
        sSQL += vbCrLf + ",M.ORIGINBILLNO" + AppendColName("AttachmentCount")
        sSQL += vbCrLf + ",S.SUBCODE" + AppendColName("AcctCode")
        sSQL += vbCrLf + "," + SD_Cast("t.code") + AppendColName("ProjCode1")
        ' Slots 2 and 5 carry the raw DEPARTMENTID and PROJECTID cast to varchar, matching the
        ' codes TransferProject emits for those types.
        sSQL += vbCrLf + "," + SD_Cast("b.DEPARTMENTID") + AppendColName("ProjCode2")
        sSQL += vbCrLf + "," + SD_Cast("e.code") + AppendColName("ProjCode3")
        sSQL += vbCrLf + "," + SD_Cast("g.code") + AppendColName("ProjCode4")
        sSQL += vbCrLf + "," + SD_Cast("b.PROJECTID") + AppendColName("ProjCode5")
        sSQL += vbCrLf + ",B.BRIEF" + AppendColName("Summary")

        sSQL += vbCrLf + ",B.debit" + AppendColName("DebitBal")
        sSQL += vbCrLf + ",B.credit" + AppendColName("CreditBal")
        ' With TODEBIT 1 and quantity 5, the line gives DebitQty 5 and CreditQty 0; with TODEBIT 0
        ' the two figures swap.
        sSQL += vbCrLf + ",B.TODEBIT * B.QUANTITY" + AppendColName("DebitQty")
        sSQL += vbCrLf + ",(1 - B.TODEBIT) * B.QUANTITY" + AppendColName("CreditQty")
        sSQL += vbCrLf + ",o.OPNAME" + AppendColName("MakeUser")

        ' A line whose summary is exactly the period profit-and-loss closing text gets state 1;
        ' every other line gets 0.
        sSQL += vbCrLf + ",case when B.brief ='结转本期损益' then 1 else 0 end " + AppendColName("FX_VchState")

        sSQL += vbCrLf + ",mo.code" + AppendColName("FX_CurNO")
        sSQL += vbCrLf + ",mo.name" + AppendColName("FX_CurName")
        sSQL += vbCrLf + ",B.excgrate" + AppendColName("FX_Rate")
        sSQL += vbCrLf + ",u.name" + AppendColName("FX_UnitID")
        sSQL += vbCrLf + ",ISNULL(B.price,0)" + AppendColName("FX_Price")
        ' The foreign amount is rawcredit when rawdebit is 0, and rawdebit otherwise.
        sSQL += vbCrLf + ",(case when B.rawdebit = 0 then  b.rawcredit else b.rawdebit end) " + AppendColName("FX_Amount_s")

        sSQL += vbCrLf + " From AA_CRED M  "
        sSQL += vbCrLf + " inner Join AA_CREDITEM B on M.CREDID = B.CREDID"
        sSQL += vbCrLf + " inner join AL_SUBJECT S on B.SubjectID=S.SubjectID"

        sSQL += vbCrLf + " Left Join AL_CREDTYPE L on M.CREDTYPEID = L.CREDTYPEID"
        sSQL += vbCrLf + " Left join L_TRADER T on B.TRADERID=T.TRADERID"
        sSQL += vbCrLf + " Left join L_EMPLOY E on B.EMPID = E.EMPID"
        sSQL += vbCrLf + " Left join L_GOODS  G on B.GOODSID = G.GOODSID"
        sSQL += vbCrLf + " Left join M_OPERATOR o on M.WRITERID=O.OPID"
        sSQL += vbCrLf + " Left Join AL_money mo on s.moneyid = mo.moneyid"
        sSQL += vbCrLf + " Left Join l_unit u on s.unitid = u.unitid"
        sSQL += vbCrLf + " Where  M.binderid<>3 and (m.BILLDATE between '" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) + "'"
        sSQL += vbCrLf + " and '" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "')"

        ' Ordering by voucher id and item number keeps each voucher's lines together and in entry
        ' order.
        sSQL += vbCrLf + " order by M.CREDID,B.itemno"

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Inventory categories are read flat from l_GoodsType, with no parent or level information.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT code" + AppendColName("ICCode")
        sSQL += vbCrLf + ",name " + AppendColName("ICName")
        sSQL += vbCrLf + " From l_GoodsType "
        sSQL += vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT id" + AppendColName("ICTypeCode")
        sSQL += vbCrLf + ",name " + AppendColName("ICTypeName")
        sSQL += vbCrLf + " From am_kind "
        sSQL += vbCrLf + " where kind =104 "
        sSQL += vbCrLf + " Order by 1"

        sSQL = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Chooses the item query by the MainVer system parameter. Version 3 takes the unit name and
    ''' the sale and purchase prices from the l_goodsunit row with unittype 0. Other values take the
    ''' unit from l_unit and the prices from l_goods itself. Both use an inner join, so goods
    ''' without the matching unit row are left out.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""

        ' A missing MainVer reads as 0 and takes the l_goods layout.
        If Val(SD_Option("MainVer")) = 3 Then
            sSQL = "SELECT code" + AppendColName("ICItemCode")
            sSQL += vbCrLf + ",name" + AppendColName("ICItemName")
            sSQL += vbCrLf + ",(select code from l_goodstype where gdtypeid = o.gdtypeid)" + AppendColName("ICCateCode")
            ' The subquery yields NULL unless the goods kind is an am_kind entry of kind 104.
            sSQL += vbCrLf + ",(select id from am_kind where kind=104 and id = o.kind )" + AppendColName("ICTypeCode")
            sSQL += vbCrLf + ",specs" + AppendColName("ICItemModel")
            sSQL += vbCrLf + ",u.unitname" + AppendColName("ICItemUnit")
            sSQL += vbCrLf + ",0" + AppendColName("PlanPrice")
            sSQL += vbCrLf + ",u.sprice" + AppendColName("SalePrice")
            sSQL += vbCrLf + ",u.pprice" + AppendColName("BuyPrice")
            ' costtype 1, 2, 3 and 4 map to 3, 6, 2 and 4; any other value, NULL included, maps to
            ' 2.
            sSQL += vbCrLf + ",case when costtype=1 then 3"
            sSQL += vbCrLf + " when costtype=2 then 6"
            sSQL += vbCrLf + " when costtype=3 then 2"
            sSQL += vbCrLf + " when costtype=4 then 4"
            sSQL += vbCrLf + " else 2 end" + AppendColName("PriceFlag")
            sSQL += vbCrLf + " FROM l_goods o"
            sSQL += vbCrLf + " inner join l_goodsunit u on u.goodsid=o.goodsid and u.unittype=0 "
        Else
            sSQL = "SELECT code" + AppendColName("ICItemCode")
            sSQL += vbCrLf + ",o.name" + AppendColName("ICItemName")
            sSQL += vbCrLf + ",(select code from l_goodstype where gdtypeid = o.gdtypeid)" + AppendColName("ICCateCode")
            sSQL += vbCrLf + ",(select id from am_kind where kind=104 and id = o.kind )" + AppendColName("ICTypeCode")
            sSQL += vbCrLf + ",specs" + AppendColName("ICItemModel")
            sSQL += vbCrLf + ",u.name" + AppendColName("ICItemUnit")
            sSQL += vbCrLf + ",0" + AppendColName("PlanPrice")
            sSQL += vbCrLf + ",o.sprice" + AppendColName("SalePrice")
            sSQL += vbCrLf + ",o.pprice" + AppendColName("BuyPrice")
            sSQL += vbCrLf + ",case when costtype=1 then 3"
            sSQL += vbCrLf + " when costtype=2 then 6"
            sSQL += vbCrLf + " when costtype=3 then 2"
            sSQL += vbCrLf + " when costtype=4 then 4"
            sSQL += vbCrLf + " else 2 end" + AppendColName("PriceFlag")
            sSQL += vbCrLf + " FROM l_goods o"
            sSQL += vbCrLf + " inner join l_unit u on u.unitid=o.unitid "
        End If
        ' The shared ORDER BY is appended after whichever branch ran.
        sSQL += vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' The store id itself serves as the stock code.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT STOREID" + AppendColName("ICStockCode")
        sSQL += vbCrLf + ",name " + AppendColName("ICStockName")
        sSQL += vbCrLf + "FROM l_STORE  " + " Order by 1 "
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Produces one row per distinct (billtype, ioflag) pair in aa_billflow, so a bill type seen
    ''' with two flags appears twice under the same code.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""

        sSQL = "Select billtype" + AppendColName("ICBussCode")
        ' A bill type missing from l_billtype still gets a name built from its number; for
        ' example, billtype 12 becomes 单据类型(12).
        sSQL += vbCrLf + ",isnull((select name from l_billtype where id=b.billtype), '单据类型('+ convert(varchar(10),billtype)+')')" + AppendColName("ICBussName")
        ' ioflag 1 maps to 0, -1 maps to 1, and anything else, NULL included, maps to 2.
        sSQL += vbCrLf + ",case when ioflag=1 then 0 when ioflag=-1 then 1 else 2 end" + AppendColName("ICBussTypeFlag")

        sSQL += vbCrLf + " from aa_billflow b"
        sSQL += vbCrLf + " group by billtype,ioflag"
        sSQL += vbCrLf + " Order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends inventory balances per month and goods for CurrentRowItem.Year, between BegPeriod and
    ''' EndPeriod. All aa_storebalance rows that share a month and goods id are summed together. The
    ''' cumulative and difference columns are fixed at 0.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT posmonth" + AppendColName("ICBalPeriod")
        ' The goods code comes from a scalar subquery and is NULL when the goods id has no l_goods
        ' row.
        sSQL += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")
        sSQL += vbCrLf + ",SUM(bQty)" + AppendColName("ICBegQty")
        sSQL += vbCrLf + ",SUM(bamount)" + AppendColName("ICBegBal")
        sSQL += vbCrLf + ",0" + AppendColName("ICSumRecQty")
        sSQL += vbCrLf + ",0" + AppendColName("ICSumRecBal")
        sSQL += vbCrLf + ",0" + AppendColName("ICSumSendQty")
        sSQL += vbCrLf + ",0" + AppendColName("ICSumSendBal")
        sSQL += vbCrLf + ",SUM(inqty)" + AppendColName("ICRecQty")
        sSQL += vbCrLf + ",SUM(inamount)" + AppendColName("ICRecBal")
        sSQL += vbCrLf + ",SUM(outqty)" + AppendColName("ICSendQty")
        sSQL += vbCrLf + ",SUM(outamount) " + AppendColName("ICSendBal")
        sSQL += vbCrLf + ",SUM(eqty)" + AppendColName("ICEndQty")
        sSQL += vbCrLf + ",SUM(eamount)" + AppendColName("ICEndBal")
        sSQL += vbCrLf + ",0" + AppendColName("ICBegDiff")
        sSQL += vbCrLf + ",0" + AppendColName("ICSumRecDiff")
        sSQL += vbCrLf + ",0" + AppendColName("ICSumSendDiff")
        sSQL += vbCrLf + ",0" + AppendColName("ICRecDiff")
        sSQL += vbCrLf + ",0" + AppendColName("ICSendDiff")
        sSQL += vbCrLf + ",0 " + AppendColName("ICEndDiff")
        'aa_storebalance
        sSQL += vbCrLf + " FROM aa_storebalance b"
        sSQL += vbCrLf + " WHERE posyear = " & CurrentRowItem.Year
        ' Year and months are compared as numbers here, unlike the string year-month used by the
        ' ledger queries.
        sSQL += vbCrLf + " and posmonth Between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL += vbCrLf + " GROUP BY posmonth,goodsid "
        sSQL += vbCrLf + " ORDER BY 1,2 "
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends every aa_billflow line in the date range, using the bill type as the type code and the
    ''' store id as the stock code. List id, send stock, customer, summary and maker are sent empty
    ''' or NULL.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT null" + AppendColName("ICListID")
        sSQL += vbCrLf + ",billtype" + AppendColName("ICTypeCode")
        sSQL += vbCrLf + ",billcode" + AppendColName("ICListNo")
        sSQL += vbCrLf + ",billdate" + AppendColName("ICListDate")
        sSQL += vbCrLf + ",b.storeid" + AppendColName("ICStockCode")
        sSQL += vbCrLf + ",''" + AppendColName("ICSendStockCode")
        sSQL += vbCrLf + ",''" + AppendColName("ICCustomName")
        sSQL += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")
        sSQL += vbCrLf + ",price" + AppendColName("ICPrice")
        sSQL += vbCrLf + ",quantity" + AppendColName("ICQty")
        sSQL += vbCrLf + ",amount" + AppendColName("ICAmount")
        sSQL += vbCrLf + ",0" + AppendColName("ICPlanPrice")
        sSQL += vbCrLf + ",0" + AppendColName("ICPlanAmount")
        sSQL += vbCrLf + ",''" + AppendColName("ICSummary")
        sSQL += vbCrLf + ",''" + AppendColName("ICMaker")
        'aa_billflow
        sSQL += vbCrLf + " FROM aa_billflow b"
        ' The bounds come from GetBegDate and GetEndDate and are converted to datetime in SQL, so
        ' their text must be in a form that SQL Server's convert accepts.
        sSQL += vbCrLf + " where billdate between convert(datetime,'" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) + "') and convert(datetime,'" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "')"
        sSQL += vbCrLf + " Order by billdate,billtype,billid,itemno"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends purchase bill lines in the date range, joined to their headers. Currency is fixed to
    ''' RMB at rate 1, and every line is marked as tax-inclusive.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT m.billid" + AppendColName("ICBuyID")
        sSQL += vbCrLf + ",m.billdate" + AppendColName("ICBuyDate")
        ' The category joins the am_kind name of kind 6 with the kind 14 name in parentheses.
        ' Under SQL Server defaults, + with NULL yields NULL, so a missing entry on either side
        ' leaves the whole category NULL.
        sSQL += vbCrLf + ",(select name from am_kind where kind=6 and id= m.billkind) "
        sSQL += vbCrLf + " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " + AppendColName("ICBuyCate")
        sSQL += vbCrLf + ",m.billcode" + AppendColName("ICListNO")
        sSQL += vbCrLf + ",m.noteno" + AppendColName("ICInvoice")
        sSQL += vbCrLf + ",(select name from l_trader where traderid= m.traderid)" + AppendColName("ICCustomer")
        sSQL += vbCrLf + ",'RMB'" + AppendColName("ICCurrency")
        sSQL += vbCrLf + ",1" + AppendColName("ICExchangeRate")
        sSQL += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")
        sSQL += vbCrLf + ",b.quantity " + AppendColName("ICQty")
        ' The unit is taken from the goods' own unit, not from the detail line.
        sSQL += vbCrLf + ",(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" + AppendColName("ICUnit")
        ' The price is raised by the tax rate, which is stored as a percentage. With a decimal
        ' rate, price 100 and rate 17 give 117, and a NULL rate leaves the price unchanged.
        sSQL += vbCrLf + ",(b.price*(1+isnull(b.taxrate,0)/100))" + AppendColName("ICPrice")
        sSQL += vbCrLf + ",b.amount" + AppendColName("ICAmount")
        sSQL += vbCrLf + ",1" + AppendColName("ICHasTax")
        sSQL += vbCrLf + ",b.taxrate/100" + AppendColName("ICTaxRate")
        sSQL += vbCrLf + ",b.taxamt" + AppendColName("ICTaxAmount")
        sSQL += vbCrLf + ",m.remark " + AppendColName("ICMemo")
        sSQL += vbCrLf + ",null" + AppendColName("ICBefListNO")
        sSQL += vbCrLf + ",(select opname from m_operator where opid=m.opid)" + AppendColName("ICMaker")
        'p_purchase,p_purchasedetail
        sSQL += vbCrLf + " FROM p_purchase m"
        sSQL += vbCrLf + " Inner join p_purchasedetail b on m.billid=b.billid"
        sSQL += vbCrLf + " where m.billdate between convert(datetime,'" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) + "') and convert(datetime,'" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "')"
        sSQL += vbCrLf + " Order by m.billdate, m.billid,b.itemno"
        '采购增值税发票
        '-个采购存货
        '+个采购销售增值税发票
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Uses the same column layout and the same category, price and tax rules as TransferIC_Buy,
    ''' reading s_sale and s_saledetail instead.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT m.billid" + AppendColName("ICSaleID")
        sSQL += vbCrLf + ",m.billdate" + AppendColName("ICSaleDate")
        sSQL += vbCrLf + ",(select name from am_kind where kind=6 and id= m.billkind) "
        sSQL += vbCrLf + " + (select '(' + name + ')' from am_kind where kind=14 and id= m.notetype) " + AppendColName("ICSaleCate")
        sSQL += vbCrLf + ",m.billcode" + AppendColName("ICListNO")
        sSQL += vbCrLf + ",m.noteno" + AppendColName("ICInvoice")
        sSQL += vbCrLf + ",(select name from l_trader where traderid= m.traderid)" + AppendColName("ICCustomer")
        sSQL += vbCrLf + ",'RMB'" + AppendColName("ICCurrency")
        sSQL += vbCrLf + ",1" + AppendColName("ICExchangeRate")
        sSQL += vbCrLf + ",(select code from l_goods where goodsid=b.goodsid)" + AppendColName("ICItemCode")
        sSQL += vbCrLf + ",b.quantity " + AppendColName("ICQty")
        sSQL += vbCrLf + ",(select name from l_unit where unitid=(select unitid from l_goods where goodsid=b.goodsid))" + AppendColName("ICUnit")
        sSQL += vbCrLf + ",(b.price*(1+isnull(b.taxrate,0)/100))" + AppendColName("ICPrice")
        sSQL += vbCrLf + ",b.amount" + AppendColName("ICAmount")
        sSQL += vbCrLf + ",1" + AppendColName("ICHasTax")
        sSQL += vbCrLf + ",b.taxrate/100" + AppendColName("ICTaxRate")
        sSQL += vbCrLf + ",b.taxamt" + AppendColName("ICTaxAmount")
        sSQL += vbCrLf + ",m.remark " + AppendColName("ICMemo")
        sSQL += vbCrLf + ",null" + AppendColName("ICBefListNO")
        sSQL += vbCrLf + ",(select opname from m_operator where opid=m.opid)" + AppendColName("ICMaker")
        sSQL += vbCrLf + " FROM s_sale m"
        sSQL += vbCrLf + " Inner join s_saledetail b on m.billid=b.billid"
        sSQL += vbCrLf + " where m.billdate between convert(datetime,'" + GetBegDate(CurrentRowItem.Year, CurrentRowItem.BegPeriod, 0) + "') and convert(datetime,'" + GetEndDate(CurrentRowItem.Year, CurrentRowItem.EndPeriod, 0) + "')"
        sSQL += vbCrLf + " Order by m.billdate, m.billid,b.itemno"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Asset categories are sent flat, with lcode as the code.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        sSQL = "select lcode" + AppendColName("FACode")
        sSQL += vbCrLf + ",name" + AppendColName("FAName")
        sSQL += vbCrLf + ",''" + AppendColName("FAParent")
        sSQL += vbCrLf + ",1" + AppendColName("FALevel")
        sSQL += vbCrLf + ",1" + AppendColName("FAIsDetail")
        sSQL += vbCrLf + " from al_fatype "
        sSQL += vbCrLf + " order by 1"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends every asset card. Accumulated depreciation is the bmdpramt of the card's aa_msfasset
    ''' row for CurrentRowItem.Year and EndPeriod, and is NULL when that month has no row.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""

        sSQL = "select b.lcode" + AppendColName("FACate")
        sSQL += vbCrLf + ",a.cardcode" + AppendColName("FACardNO")
        sSQL += vbCrLf + ",a.assetcode" + AppendColName("FACode")
        sSQL += vbCrLf + ",a.name" + AppendColName("FAName")
        sSQL += vbCrLf + ",a.specific" + AppendColName("FAModel")
        sSQL += vbCrLf + ",a.unit" + AppendColName("FAUnit")
        sSQL += vbCrLf + ",a.quantity" + AppendColName("FAQty")
        sSQL += vbCrLf + ",a.useddate" + AppendColName("FADate")
        ' Cards with no matching depreciation method get a fixed placeholder name instead of NULL.
        sSQL += vbCrLf + ",IsNull(c.name,'未知的折旧方法')" + AppendColName("FADeprMethod")
        sSQL += vbCrLf + ",a.planusemonth" + AppendColName("FAYear")
        sSQL += vbCrLf + ",a.rawamt" + AppendColName("FAOrgValue")

        ' As a scalar subquery, this requires at most one aa_msfasset row per asset, year and
        ' month; more rows make SQL Server raise an error.
        sSQL += vbCrLf + ",(select  e.bmdpramt from aa_msfasset e"
        sSQL += vbCrLf + " where a.fixedassetid=e.fixedassetid"
        sSQL += vbCrLf + " and e.nyear =" & CurrentRowItem.Year & " "
        sSQL += vbCrLf + " and e.nmonth=" & CurrentRowItem.EndPeriod & ")" & AppendColName("FASumDepr")

        ' The stored percentage is divided by 100 before it is sent.
        sSQL += vbCrLf + ",a.remainrate/100 " + AppendColName("FARate")

        sSQL += vbCrLf + " from af_fixedasset a "
        ' The left joins keep cards whose category or method row is missing.
        sSQL += vbCrLf + " left join al_fatype b on a.fatypeid=b.fatypeid"
        sSQL += vbCrLf + " left join al_fadeprmethod c on a.deprmethodid=c.deprmethodid"
        sSQL += vbCrLf + " order by 1,2"
        Return CurrentTransfer.TranData(sSQL)
    End Function

    ''' <summary>
    ''' Sends the monthly depreciation rows for CurrentRowItem.Year from BegPeriod to EndPeriod,
    ''' each with its asset's card number. The date and voucher columns are sent empty.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""

        sSQL = "select a.nmonth" + AppendColName("FAPeriod")
        sSQL += vbCrLf + ",''" + AppendColName("FADate")
        sSQL += vbCrLf + ",b.cardcode" + AppendColName("FACardNo")
        sSQL += vbCrLf + ",a.bmsrcamt" + AppendColName("FABegOrgValue")
        sSQL += vbCrLf + ",a.deprrate" + AppendColName("FACurRate")
        sSQL += vbCrLf + ",a.tmincdpramt" + AppendColName("FACurDepr")
        sSQL += vbCrLf + ",''" + AppendColName("FAGroup")
        sSQL += vbCrLf + ",''" + AppendColName("FAGroupNum")
        'aa_msfasset a
        sSQL += vbCrLf + " from aa_msfasset a"
        ' The left join keeps depreciation rows whose asset row is missing, giving them a NULL
        ' card number.
        sSQL += vbCrLf + " left join af_fixedasset b on a.fixedassetid=b.fixedassetid"
        sSQL += vbCrLf + " Where a.nyear = " & CurrentRowItem.Year
        sSQL += vbCrLf + " and a.nmonth between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL += vbCrLf + " order by 1,2"
        Return CurrentTransfer.TranData(sSQL)
    End Function
End Class
