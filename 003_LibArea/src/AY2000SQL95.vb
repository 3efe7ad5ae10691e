' Adapts a general-ledger and fixed-asset database reached over ODBC to the Std.LibFinCollect
' extraction framework. InstallResults and AutoGet locate the server from the current user's
' registry. GetAccounts turns a set-of-books table or a database list into FinRowItem entries,
' each with its own connection, and GetYears and GetPeriods read voucher periods for the chosen
' item. The ledger and asset Transfer methods each build a SELECT whose columns are named through
' AppendColName and hand it to CurrentTransfer.TranData. TransferProjectType sets
' iMaxProjectCount, which TransferBalance reads, so the type transfer has to run before the
' balance transfer.
Imports Core
Imports Objects


Public Class AY2000SQL95
    Inherits Std.LibFinCollect

    ''' <summary>
    ''' Number of auxiliary code slots that TransferBalance emits. It is 0 until TransferProjectType
    ''' sets it to 4, and only slots 3 and up are added as blank columns.
    ''' </summary>
    Private iMaxProjectCount As Int32


    ''' <summary>
    ''' Selects ODBC as the provider and registers the ledger and fixed-asset checks as pairs of a
    ''' numeric code and a table name. One ledger check has an empty table name, and several codes
    ''' are registered once for each table they cover.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Odbc
        '总账
        With Me.CurrentMainConfig.CheckService
            .GLChecker.Add(New Std.Checker(104, "GL_Kmxx"))
            .GLChecker.Add(New Std.Checker(105, "GL_Kmxx"))
            .GLChecker.Add(New Std.Checker(105, "GL_kmye"))
            .GLChecker.Add(New Std.Checker(105, "GL_fzye"))
            .GLChecker.Add(New Std.Checker(110, "GL_Kmxx"))
            .GLChecker.Add(New Std.Checker(110, "GL_kmye"))
            .GLChecker.Add(New Std.Checker(101, ""))
            .GLChecker.Add(New Std.Checker(108, "PubBmxx"))
            .GLChecker.Add(New Std.Checker(108, "GL_Xmzl"))
            .GLChecker.Add(New Std.Checker(108, "PubZyxx"))
            .GLChecker.Add(New Std.Checker(108, "PubKszl"))
            .GLChecker.Add(New Std.Checker(109, "PubBmxx"))
            .GLChecker.Add(New Std.Checker(109, "GL_Xmzl"))
            .GLChecker.Add(New Std.Checker(109, "PubZyxx"))
            .GLChecker.Add(New Std.Checker(109, "PubKszl"))
            .GLChecker.Add(New Std.Checker(106, "GL_Pzml"))
            .GLChecker.Add(New Std.Checker(106, "GL_Pznr"))
            .GLChecker.Add(New Std.Checker(106, "GL_Kmxx"))
            .FAChecker.Add(New Std.Checker(404, "FA_kp"))
            .FAChecker.Add(New Std.Checker(404, "FA_Zjff"))
            .FAChecker.Add(New Std.Checker(401, "FA_Gdlb"))
            .FAChecker.Add(New Std.Checker(406, "FA_Zjfp"))
            .FAChecker.Add(New Std.Checker(406, "FA_kp"))
        End With

    End Sub

    ''' <summary>
    ''' The result is the initial False on every path, so the method's effect is on ConnectParamter.
    ''' When the search result has a non-empty Parameter, a ServerName found in the registry wins
    ''' and the user name comes from the registry too. Otherwise Parameter itself is used as the
    ''' server.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim bHasDB As Boolean = False

        Dim sDBName As String
        If Me.CurrentSearchResult.Parameter <> "" Then
            sDBName = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName"))
            If sDBName <> "" Then
                '帐套信息没有保存在SQLSERVER库,只临时保存在注册表和MainConfig
                Me.CurrentMainConfig.ConnectParamter.Server = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName"))
                Me.CurrentMainConfig.ConnectParamter.User = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName"))
            Else
                sDBName = Me.CurrentSearchResult.Parameter
            End If
            ' Runs on both branches, so Server ends up as the registry server name or as the
            ' search parameter.
            Me.CurrentMainConfig.ConnectParamter.Server = sDBName
        End If
        Return bHasDB
    End Function

    ''' <summary>
    ''' Returns at most one entry. It pairs a fixed display name with the registry ServerName, and
    ''' returns an empty list when that value is empty.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)

        Dim mSearchResults As New List(Of Std.SearchParameter)
        Dim mItemPara As Std.SearchParameter
        Dim mDBName As String
        Dim sDBName As String = ""
        sDBName = CStr(RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName"))
        If sDBName <> "" Then
            mDBName = "安易2000ERP"
            mItemPara = New Std.SearchParameter(mDBName, sDBName)
            mSearchResults.Add(mItemPara)
        End If
        Return mSearchResults
    End Function

    ''' <summary>
    ''' Builds one FinRowItem per set of books, with Code from column 0 and Name and CompanyName
    ''' from column 2. Each item gets its own connection, derived from MainConn and pointed at the
    ''' item's "dbname" entry. MainConn is reassigned here, and later methods such as GetYears run
    ''' their queries on it.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim mAccountTable As DataTable
        Dim mFinRowItems As New List(Of Std.FinRowItem)

        ' Assigning the return variable up front means the function result is already the list
        ' that the loops fill.
        GetAccounts = mFinRowItems

        Dim i As Int32
        Dim mFinItem As Std.FinRowItem
        Dim sSQL As String

        ' Runs on every path, so both the set-of-books query and the database-list branch below
        ' start from a connection on "anyisys".
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Others, "anyisys")

        Dim iCount As Int32

        ' FromSet first reads the set-of-books table. When that table yields nothing, it falls
        ' back to listing databases that contain GL_ZTCS, reached through "master". Any other load
        ' category goes straight to that database list.
        If MyBase.AccountLoadCate = Std.StdEnum.LoadCate.FromSet Then

            sSQL = "SELECT zth"
            ' Column 1 combines code and name as "code|name". The loops below read only columns 0,
            ' 2 and 3.
            sSQL += ",rtrim(zth+'|'+ztmc)"
            sSQL += ",rtrim(ztmc) "
            sSQL += ",rtrim(dbname)"
            sSQL = sSQL + " FROM  " + Me.fn_TbName("AnyiGL")
            sSQL += " ORDER BY 1"
            Me.CurrentMainConfig.MainConn.CommandText = sSQL
            mAccountTable = Me.CurrentMainConfig.MainConn.GetDataTable

            ' Common.CheckEmpty decides the fallback. An empty or missing result switches MainConn
            ' to "master" before the database list is requested.
            If Common.CheckEmpty(mAccountTable) Then
                '安易账套下安易总账,
                Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Others, "master")
                mAccountTable = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")
                ' An empty database list gives iCount 0, so the loop adds nothing and GetAccounts
                ' returns an empty list.
                If Common.CheckEmpty(mAccountTable) Then
                    iCount = 0
                Else
                    iCount = mAccountTable.Rows.Count
                End If


                For i = 0 To iCount - 1
                    mFinItem = New Std.FinRowItem
                    mFinItem.Code = CStr(Common.FormatValue(mAccountTable.Rows(i).Item(0), Enums.iDataFormat.CharFormat))
                    mFinItem.Name = CStr(Common.FormatValue(mAccountTable.Rows(i).Item(2), Enums.iDataFormat.CharFormat))
                    mFinItem.ExpPara.Add("CompanyName", Common.FormatValue(mAccountTable.Rows(i).Item(2)))
                    mFinItem.ExpPara.Add("dbname", Common.FormatValue(mAccountTable.Rows(i).Item(2)))

                    mFinItem.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Others, CStr(mFinItem.ExpPara("dbname")))

                    mFinRowItems.Add(mFinItem)
                Next
            Else
                '外部的安易总帐
                iCount = mAccountTable.Rows.Count
                For i = 0 To iCount - 1
                    mFinItem = New Std.FinRowItem
                    mFinItem.Code = CStr(Common.FormatValue(mAccountTable.Rows(i).Item(0), Enums.iDataFormat.CharFormat))
                    mFinItem.Name = CStr(Common.FormatValue(mAccountTable.Rows(i).Item(2), Enums.iDataFormat.CharFormat))
                    mFinItem.ExpPara.Add("CompanyName", Common.FormatValue(mAccountTable.Rows(i).Item(2)))
                    ' In this branch the connection target comes from column 3 of the set-of-books
                    ' row.
                    mFinItem.ExpPara.Add("dbname", Common.FormatValue(mAccountTable.Rows(i).Item(3)))

                    mFinItem.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Others, CStr(mFinItem.ExpPara("dbname")))

                    mFinRowItems.Add(mFinItem)
                Next

            End If
        Else
            ' MainConn still points at "anyisys" here from the earlier reassignment, and the same
            ' row mapping as the fallback branch is used.
            mAccountTable = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")
            If Common.CheckEmpty(mAccountTable) Then
                iCount = 0
            Else
                iCount = mAccountTable.Rows.Count
            End If


            For i = 0 To iCount - 1
                mFinItem = New Std.FinRowItem
                mFinItem.Code = CStr(Common.FormatValue(mAccountTable.Rows(i).Item(0), Enums.iDataFormat.CharFormat))
                mFinItem.Name = CStr(Common.FormatValue(mAccountTable.Rows(i).Item(2), Enums.iDataFormat.CharFormat))

                mFinItem.ExpPara.Add("CompanyName", Common.FormatValue(mAccountTable.Rows(i).Item(2)))
                mFinItem.ExpPara.Add("dbname", Common.FormatValue(mAccountTable.Rows(i).Item(2)))

                mFinItem.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Others, CStr(mFinItem.ExpPara("dbname")))

                mFinRowItems.Add(mFinItem)
            Next

        End If

        Return mFinRowItems
    End Function

    ''' <summary>
    ''' Trims the table name and appends the alias after one space. For example, ("GL_Kmxx", "k")
    ''' gives "GL_Kmxx k". Callers that pass "GL_Kmxx k" as a single argument get it back unchanged
    ''' apart from trimming.
    ''' </summary>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        fn_TbName = Trim(sTable)
        If sAliasName <> "" Then fn_TbName = fn_TbName + " " + sAliasName

    End Function


    ''' <summary>
    ''' Reads the CompanyName that GetAccounts stored in ExpPara, so it relies on CurrentRowItem
    ''' being one of those items.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String

        Return CStr(CurrentRowItem.ExpPara("CompanyName"))
    End Function


    ''' <summary>
    ''' Returns every year between the smallest and largest four-digit prefix of kjqj among vouchers
    ''' with zt &lt;&gt; 0. For example, prefixes 2000 and 2002 give 2000, 2001 and 2002. It returns
    ''' Nothing when no voucher row qualifies.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim iMinYear As Int32
        Dim iMaxYear As Int32
        Dim BoxItem As Integer
        Dim mDT As DataTable
        Dim mYears As New List(Of Int32)
        Dim sSQL As String

        GetYears = Nothing
        Dim sCompany As String
        ' The first ztbh value, if any, becomes a company filter. An empty result adds no filter.
        sSQL = "select ztbh from " + fn_TbName("GL_ZTCS")
        Me.CurrentMainConfig.MainConn.CommandText = sSQL

        sCompany = CStr(Common.FormatValue(CurrentMainConfig.MainConn.GetValue))

        sSQL = "select distinct min(Left(kjqj,4)),max(Left(kjqj,4)) "
        sSQL += vbCrLf + " from " + fn_TbName("GL_Pzml")
        ' The length test skips kjqj values too short to carry a period after the four-digit year.
        sSQL += vbCrLf + " where zt <> 0 and len(kjqj) > 4"
        ' Vouchers under the blank or "_" company code always match, and single quotes in the code
        ' are doubled before embedding.
        If sCompany <> "" Then sSQL += vbCrLf + " and (gsdm='' or gsdm='_' or gsdm='" + sCompany.Replace("'", "''") + "')"
        sSQL += vbCrLf + " order by 1"

        Me.CurrentMainConfig.MainConn.CommandText = sSQL

        mDT = Me.CurrentMainConfig.MainConn.GetDataTable

        ' MIN and MAX over zero rows return one row of NULLs, so the DBNull test is what catches
        ' "no vouchers".
        If IsNothing(mDT) OrElse mDT.Rows.Count = 0 OrElse IsDBNull(mDT.Rows(0).Item(0)) Then
            Exit Function
        Else
            iMinYear = CInt(Common.FormatValue(mDT.Rows(0).Item(0), Enums.iDataFormat.IntegerFormat))
            iMaxYear = CInt(Common.FormatValue(mDT.Rows(0).Item(1), Enums.iDataFormat.IntegerFormat))

            For BoxItem = iMinYear To iMaxYear
                mYears.Add(BoxItem)
            Next
        End If

        Return mYears
    End Function

    ''' <summary>
    ''' Lists the distinct periods used by vouchers in CurrentRowItem.Year, taken from the last two
    ''' characters of kjqj. For example, "200103" gives 3. It returns Nothing when no voucher
    ''' matches.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim mDT As Object
        Dim i As Int32
        Dim iPeri As Int32
        Dim mPeriods As New List(Of Int32)
        Dim sSQL As String

        GetPeriods = Nothing

        Dim sCompany As String
        sSQL = "select ztbh from " + fn_TbName("GL_ZTCS")
        Me.CurrentMainConfig.MainConn.CommandText = sSQL

        sCompany = CStr(Common.FormatValue(CurrentMainConfig.MainConn.GetValue))

        sSQL = "select distinct right(kjqj,2) "
        sSQL += " from " + fn_TbName("GL_Pzml")
        sSQL += " where zt <> 0"
        If sCompany <> "" Then sSQL += " and (gsdm='' or gsdm='_' or gsdm='" + sCompany.Replace("'", "''") + "')"
        ' Compares the four-digit year prefix as text, so CurrentRowItem.Year must already be set
        ' before periods are requested.
        sSQL += " and left(kjqj,4)='" + CStr(CurrentRowItem.Year) + "'"
        sSQL += " order by 1"

        Me.CurrentMainConfig.MainConn.CommandText = sSQL

        mDT = Me.CurrentMainConfig.MainConn.GetDataTable

        If Common.CheckEmpty(mDT) Then
            Exit Function
        Else
            For i = 0 To mDT.Rows.Count - 1
                iPeri = CInt(Common.FormatValue(mDT.Rows(i).Item(0), Enums.iDataFormat.IntegerFormat))
                mPeriods.Add(iPeri)
            Next
            Return mPeriods
        End If
    End Function


#Region "Fin"


    ''' <summary>
    ''' Passes the ledger and voucher definition data from GetDefineData straight to TranData.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean

        Return CurrentTransfer.TranData(GetDefineData(Objects.Define.CodeCate.Fin, "", Objects.Define.CodeCate.Voucher, ""))

    End Function


    Protected Overrides Function TransferPeriod() As Boolean
        Dim sSQL As String = ""
        ' Periods are described as monthly with offset 0 through the shared GetPeriodSQL helper.
        Return Me.CurrentTransfer.TranData(GetPeriodSQL(Enums.ePeriodType.Month, 0))
    End Function


    ''' <summary>
    ''' Unions four auxiliary code sources into one flat project list, tagged with type codes '0' to
    ''' '3' to match TransferProjectType. Every code is top-level (empty parent, level 1, detail 1).
    ''' Only the first SELECT names its columns, because a UNION takes its column names from the
    ''' first branch.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""

        sSQL += vbCrLf + " SELECT '0'" + AppendColName("ProjTypeCode")
        sSQL += vbCrLf + ",BMDM" + AppendColName("ProjCode")
        sSQL += vbCrLf + ",BMMC" + AppendColName("ProjName")
        sSQL += vbCrLf + ",''" + AppendColName("ProjParentCode")
        sSQL += vbCrLf + ",1" + AppendColName("ProjLevel")
        sSQL += vbCrLf + ",1" + AppendColName("ProjIsDetail")
        sSQL += vbCrLf + " FROM " + fn_TbName("PubBmxx")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " union all"
        sSQL += vbCrLf + " SELECT '1'"
        sSQL += vbCrLf + ",xmdm"
        sSQL += vbCrLf + ",xmmc"
        sSQL += vbCrLf + ",''"
        sSQL += vbCrLf + ",1"
        sSQL += vbCrLf + ",1"
        sSQL += vbCrLf + " FROM " + fn_TbName("GL_Xmzl")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " union all"
        sSQL += vbCrLf + " SELECT '2'"
        sSQL += vbCrLf + ",zydm"
        sSQL += vbCrLf + ",zyxm"
        sSQL += vbCrLf + ",''"
        sSQL += vbCrLf + ",1"
        sSQL += vbCrLf + ",1"
        sSQL += vbCrLf + " FROM " + fn_TbName("PubZyxx")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " union all"
        sSQL += vbCrLf + " SELECT '3'"
        sSQL += vbCrLf + ",dwdm"
        sSQL += vbCrLf + ",dwmc"
        sSQL += vbCrLf + ",''"
        sSQL += vbCrLf + ",1"
        sSQL += vbCrLf + ",1"
        sSQL += vbCrLf + " FROM " + fn_TbName("PubKszl")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        ' Sorting by type code and then code keeps each type's codes together.
        sSQL += vbCrLf + " order by 1,2"

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Emits one row per source table that has at least one row under the blank or "_" company.
    ''' DISTINCT on constant columns collapses each table to a single row, and a table with no such
    ''' row produces no type.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""

        ' Must be set before TransferBalance builds its column list, which loops from 3 to this
        ' value.
        iMaxProjectCount = 4


        sSQL = "SELECT distinct '0'" + AppendColName("ProjTypeCode")
        sSQL += vbCrLf + ",'部门核算'" + AppendColName("ProjTypeName")
        sSQL += vbCrLf + " FROM " + fn_TbName("PubBmxx")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " union all"
        sSQL += vbCrLf + " SELECT distinct '1'"
        sSQL += vbCrLf + ",'项目核算'"
        sSQL += vbCrLf + " FROM " + fn_TbName("gl_xmzl")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " union all"
        sSQL += vbCrLf + " SELECT distinct '2'"
        sSQL += vbCrLf + ",'个人核算'"
        sSQL += vbCrLf + " FROM " + fn_TbName("PubZYXX")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " union all"
        sSQL += vbCrLf + " SELECT distinct '3'"
        sSQL += vbCrLf + ",'往来单位'"
        sSQL += vbCrLf + " FROM " + fn_TbName("PubKszl")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " ORDER BY 1"

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Maps the chart of accounts. The direction is 1 when yefx is 'J' and -1 otherwise. The
    ''' project count is the length of the fzhs string, and each of the four type slots is filled
    ''' when fzhs contains that digit. For example, fzhs '02' gives count 2, slot 1 '0', slot 3 '2',
    ''' and NULL in slots 2 and 4.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""

        sSQL = "SELECT kmdm" + AppendColName("AcctCode")
        sSQL += vbCrLf + ",kmmc" + AppendColName("AcctName")
        sSQL += vbCrLf + ",kmxz" + AppendColName("AcctCate")
        sSQL += vbCrLf + ",case when yefx= 'J' then 1 else -1 end" + AppendColName("AcctDC")
        sSQL += vbCrLf + "," + SQLOperator.GetSQLLength(DataProvider.DbCate.Odbc, "fzhs") + AppendColName("AcctProjCount")
        sSQL += vbCrLf + ",case when fzhs like '%0%' then '0' else NULL end " + AppendColName("AcctProjTypeCode1")
        sSQL += vbCrLf + ",case when fzhs like '%1%' then '1' else NULL end " + AppendColName("AcctProjTypeCode2")
        sSQL += vbCrLf + ",case when fzhs like '%2%' then '2' else NULL end " + AppendColName("AcctProjTypeCode3")
        sSQL += vbCrLf + ",case when fzhs like '%3%' then '3' else NULL end " + AppendColName("AcctProjTypeCode4")

        sSQL += vbCrLf + " FROM " + fn_TbName("GL_Kmxx")
        sSQL += vbCrLf + " where (gsdm='' or gsdm='_')"
        sSQL += vbCrLf + " Order By kmdm"

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Computes opening balances at BegPeriod by account and by the first two auxiliary codes. It
    ''' unions account-level amounts, account-level quantities, auxiliary amounts and auxiliary
    ''' quantities, then sums them per account and code pair. Account-level rows carry '' codes, so
    ''' they group apart from auxiliary rows with real codes.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""

        sSQL = "select fAcctCode" + AppendColName("AcctCode")
        sSQL += vbCrLf + ",fzdm1" + AppendColName("ProjCode1")
        sSQL += vbCrLf + ",fzdm2" + AppendColName("ProjCode2")
        ' With iMaxProjectCount at 4 this appends blank ProjCode3 and ProjCode4 columns. A count
        ' below 3 adds none.
        For i = 3 To iMaxProjectCount
            sSQL += vbCrLf + " ,''"
            Select Case i
                Case 1
                    sSQL += vbCrLf + AppendColName("ProjCode1")
                    Exit Select
                Case 2
                    sSQL += vbCrLf + AppendColName("ProjCode2")
                    Exit Select
                Case 3
                    sSQL += vbCrLf + AppendColName("ProjCode3")
                    Exit Select
                Case 4
                    sSQL += vbCrLf + AppendColName("ProjCode4")
                    Exit Select
                Case 5
                    sSQL += vbCrLf + AppendColName("ProjCode5")
                    Exit Select
                Case 6
                    sSQL += vbCrLf + AppendColName("ProjCode6")
                    Exit Select
            End Select
        Next
        sSQL = sSQL + vbCrLf + ",sum(fAmt)" + AppendColName("BegBal")
        sSQL = sSQL + vbCrLf + ",sum(fQty)" + AppendColName("BegQty")
        sSQL = sSQL + vbCrLf + " from (" + vbCrLf

        sSQL = sSQL + vbCrLf + " SELECT k.kmdm fAcctCode"
        sSQL = sSQL + vbCrLf + " ,'' fzdm1"
        sSQL = sSQL + vbCrLf + " ,'' fzdm2"
        ' Opening debit minus credit plus each prior month's debits minus credits. For example,
        ' BegPeriod 3 gives kmncj - kmncd + kmjf1 - kmdf1 + kmjf2 - kmdf2, while BegPeriod 1
        ' leaves only the year opening. Multiplying by -1 for non-'J' accounts turns a credit
        ' balance positive.
        sSQL = sSQL + vbCrLf + ",(y.kmncj - y.kmncd "
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL + vbCrLf + " + y.kmjf" + CStr(i) + " - y.kmdf" + CStr(i)
        Next
        sSQL = sSQL + vbCrLf + " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        sSQL = sSQL + vbCrLf + ",0 fQty"
        sSQL = sSQL + vbCrLf + " FROM " + fn_TbName("GL_Kmxx k")
        sSQL = sSQL + vbCrLf + "," + fn_TbName("GL_kmye y")
        ' Balance rows with yeblx 'B' supply the amount column, and the matching 'S' rows in the
        ' next branch supply quantity.
        sSQL = sSQL + vbCrLf + " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" + CStr(CurrentRowItem.Year) + "'"
        sSQL = sSQL + vbCrLf + " and (k.gsdm='' or k.gsdm='_')"

        sSQL = sSQL + vbCrLf + vbCrLf + " Union All" + vbCrLf

        sSQL = sSQL + vbCrLf + " SELECT k.kmdm"
        sSQL = sSQL + vbCrLf + " ,'' fzdm1"
        sSQL = sSQL + vbCrLf + " ,'' fzdm2"
        ' This branch puts 0 in the amount position and the computed figure in the quantity
        ' position, because UNION ALL matches columns by position.
        sSQL = sSQL + vbCrLf + ",0"
        sSQL = sSQL + vbCrLf + ",(s.kmncj - s.kmncd "
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL + vbCrLf + " + s.kmjf" + CStr(i) + " - s.kmdf" + CStr(i)
        Next
        sSQL = sSQL + vbCrLf + " ) * (case when k.yefx='J' then 1 else -1 end)"
        sSQL = sSQL + vbCrLf + " FROM " + fn_TbName("GL_Kmxx k")
        sSQL = sSQL + vbCrLf + "," + fn_TbName("GL_kmye s")
        sSQL = sSQL + vbCrLf + " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" + CStr(CurrentRowItem.Year) + "'"
        sSQL = sSQL + vbCrLf + " and (k.gsdm='' or k.gsdm='_')"
        sSQL = sSQL + vbCrLf + vbCrLf + " Union All" + vbCrLf

        sSQL = sSQL + vbCrLf + " SELECT k.kmdm "
        sSQL = sSQL + vbCrLf + " ,w.fzdm1"
        sSQL = sSQL + vbCrLf + " ,w.fzdm2"
        sSQL = sSQL + vbCrLf + ",(w.ncj - w.ncd "
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL + vbCrLf + " + w.yj" + CStr(i) + " - w.yd" + CStr(i)
        Next
        sSQL = sSQL + vbCrLf + " ) * (case when k.yefx='J' then 1 else -1 end)"
        sSQL = sSQL + vbCrLf + ",0"
        sSQL = sSQL + vbCrLf + " FROM " + fn_TbName("GL_kmxx k")
        sSQL = sSQL + vbCrLf + "," + fn_TbName("GL_fzye w")
        sSQL = sSQL + vbCrLf + " where w.gsdm=k.gsdm"
        sSQL = sSQL + vbCrLf + " and w.KMDM=k.KMDM and w.kjnd='" + CStr(CurrentRowItem.Year) + "'"
        ' The auxiliary balance type is the first two characters of the account's fzhs plus 'B'.
        ' For example, fzhs '01' selects yeblx '01B', and the next branch selects '01S' for
        ' quantities.
        sSQL = sSQL + vbCrLf + " and w.yeblx= left(k.fzhs,2) +'B'"
        sSQL = sSQL + vbCrLf + " and (k.gsdm='' or k.gsdm='_')"
        sSQL = sSQL + vbCrLf + vbCrLf + " Union All" + vbCrLf

        sSQL = sSQL + vbCrLf + " SELECT k.kmdm "
        sSQL = sSQL + vbCrLf + " ,s.fzdm1"
        sSQL = sSQL + vbCrLf + " ,s.fzdm2"
        sSQL = sSQL + vbCrLf + ",0"
        sSQL = sSQL + vbCrLf + ",(s.ncj - s.ncd "
        For i = 1 To CurrentRowItem.BegPeriod - 1
            sSQL = sSQL + vbCrLf + " + s.yj" + CStr(i) + " - s.yd" + CStr(i)
        Next
        sSQL = sSQL + vbCrLf + " ) * (case when k.yefx='J' then 1 else -1 end)"
        sSQL = sSQL + vbCrLf + " FROM " + fn_TbName("GL_kmxx k")
        sSQL = sSQL + vbCrLf + "," + fn_TbName("GL_fzye s")
        sSQL = sSQL + vbCrLf + " where s.gsdm=k.gsdm"
        sSQL = sSQL + vbCrLf + " and s.KMDM=k.KMDM and s.kjnd='" + CStr(CurrentRowItem.Year) + "'"
        sSQL = sSQL + vbCrLf + " and s.yeblx=left(k.fzhs,2) +'S'"
        sSQL = sSQL + vbCrLf + " and (k.gsdm='' or k.gsdm='_')"


        sSQL = sSQL + vbCrLf + vbCrLf + " ) a"
        ' Grouping by account and both codes merges the amount and quantity rows for the same key
        ' into one output row.
        sSQL = sSQL + vbCrLf + " group by fAcctCode,fzdm1,fzdm2"
        sSQL = sSQL + vbCrLf + " order by 1,2,3"

        Return Me.CurrentTransfer.TranData(sSQL)

    End Function


    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each gives the balance before that
    ''' period plus that period's debits and credits in amount and quantity. For example, BegPeriod
    ''' 2 and EndPeriod 3 give period 2 an opening of nc + jf1 - df1 with movement jf2/df2, and
    ''' period 3 adds jf2 - df2 to the opening and moves jf3/df3.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""

        For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = "select kmdm" + AppendColName("Code")
            sSQL += vbCrLf + "," + CStr(i) + AppendColName("IntPeriod")
            sSQL = sSQL + vbCrLf + ",sum(fAmt)" + AppendColName("BegBal")
            sSQL = sSQL + vbCrLf + ",sum(fQty)" + AppendColName("BegQty")
            sSQL = sSQL + vbCrLf + ",sum(jf)" + AppendColName("DebitBal")
            sSQL = sSQL + vbCrLf + ",sum(df)" + AppendColName("CreditBal")
            sSQL = sSQL + vbCrLf + ",sum(jfsl)" + AppendColName("DebitQty")
            sSQL = sSQL + vbCrLf + ",sum(dfsl)" + AppendColName("CreditQty")
            sSQL = sSQL + vbCrLf + " from ("

            sSQL = sSQL + vbCrLf + vbCrLf
            sSQL = sSQL + vbCrLf + " SELECT k.kmdm"
            sSQL = sSQL + vbCrLf + ",sum(y.kmncj - y.kmncd "
            For j = 1 To i - 1
                sSQL = sSQL + vbCrLf + " + y.kmjf" + CStr(j) + " - y.kmdf" + CStr(j)
            Next
            sSQL = sSQL + vbCrLf + " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSQL = sSQL + vbCrLf + ",0 fQty"

            ' The current period's own movement comes from the kmjf and kmdf columns numbered by
            ' i.
            sSQL = sSQL + vbCrLf + ",y.kmjf" + CStr(i) + " as jf"
            sSQL = sSQL + vbCrLf + ",y.kmdf" + CStr(i) + " as df"
            sSQL = sSQL + vbCrLf + ",0 as jfsl"
            sSQL = sSQL + vbCrLf + ",0 as dfsl"

            sSQL = sSQL + vbCrLf + " FROM " + fn_TbName("GL_Kmxx k")
            sSQL = sSQL + vbCrLf + "," + fn_TbName("GL_kmye y")
            sSQL = sSQL + vbCrLf + " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" + CStr(CurrentRowItem.Year) + "'"
            sSQL = sSQL + vbCrLf + " and (k.gsdm='' or k.gsdm='_')"
            sSQL = sSQL + vbCrLf + " and y.kmdm like rtrim(k.kmdm) + '%'"
            ' k.yefx is in the grouping so the sign CASE can be applied to the summed expression,
            ' and the period columns are grouped so they can appear unaggregated.
            sSQL = sSQL + vbCrLf + " group by k.kmdm,k.yefx"
            sSQL = sSQL + vbCrLf + " , y.kmjf" + CStr(i) + " , y.kmdf" + CStr(i)
            sSQL = sSQL + vbCrLf + vbCrLf + " Union All" + vbCrLf

            sSQL = sSQL + vbCrLf + " SELECT k.kmdm"
            sSQL = sSQL + vbCrLf + ",0 fAmt"

            sSQL = sSQL + vbCrLf + ",sum(y.kmncj - y.kmncd "
            For j = 1 To i - 1
                sSQL = sSQL + vbCrLf + " + y.kmjf" + CStr(j) + " - y.kmdf" + CStr(j)
            Next
            sSQL = sSQL + vbCrLf + " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSQL = sSQL + vbCrLf + ",0 as jf"
            sSQL = sSQL + vbCrLf + ",0 as df"

            sSQL = sSQL + vbCrLf + ",y.kmjf" + CStr(i) + " as jfsl"
            sSQL = sSQL + vbCrLf + ",y.kmdf" + CStr(i) + " as dfsl"

            sSQL = sSQL + vbCrLf + " FROM " + fn_TbName("GL_Kmxx k")
            sSQL = sSQL + vbCrLf + "," + fn_TbName("GL_kmye y")
            sSQL = sSQL + vbCrLf + " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" + CStr(CurrentRowItem.Year) + "'"
            sSQL = sSQL + vbCrLf + " and (k.gsdm='' or k.gsdm='_')"
            sSQL = sSQL + vbCrLf + " and y.kmdm like rtrim(k.kmdm) + '%'"
            sSQL = sSQL + vbCrLf + " group by k.kmdm,k.yefx"
            sSQL = sSQL + vbCrLf + " , y.kmjf" + CStr(i) + " , y.kmdf" + CStr(i)

            sSQL = sSQL + vbCrLf + ") a"
            sSQL = sSQL + vbCrLf + " group by kmdm "
            sSQL = sSQL + vbCrLf + " order by 1,2"
            ' The first period uses the one-argument TranData and later periods pass True. A False
            ' from any call stops the loop, and the periods after it are not sent.
            If i = CurrentRowItem.BegPeriod Then
                If Not Me.CurrentTransfer.TranData(sSQL) Then Return False
            Else
                If Not Me.CurrentTransfer.TranData(sSQL, True) Then Return False
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Produces one row per voucher line in the chosen year and period range, joined to the account
    ''' to read its fzhs. Lines with both amount and quantity zero and vouchers with zt 0 are left
    ''' out. Rows come ordered by date, voucher number and then flh.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean

        Dim sSQL As String = ""


        sSQL = "SELECT NULL" + AppendColName("Flag")
        sSQL += vbCrLf + "," + fn_ToDate("m.pzrq") + AppendColName("MakeDate")
        sSQL += vbCrLf + ",right(m.kjqj,2)" + AppendColName("IntPeriod")
        ' The first four characters of pzh, right-trimmed, form the group and the rest,
        ' left-trimmed, the number. For example, "AB  0012" gives group "AB" and number "0012".
        sSQL += vbCrLf + ",rtrim(left(m.pzh,4))" + AppendColName("VchGroup")
        sSQL += vbCrLf + ",ltrim(right(m.pzh,Len(m.pzh)-4))" + AppendColName("GroupNum")
        sSQL += vbCrLf + ",m.fjzs" + AppendColName("AttachmentCount")

        sSQL += vbCrLf + ",b.kmdm" + AppendColName("AcctCode")
        ' wldm goes to slot 4 when the account's fzhs contains '3', and to slot 3 when it contains
        ' '2'. An account with both gets the same code in both slots.
        sSQL += vbCrLf + ",b.bmdm" + AppendColName("ProjCode1")
        sSQL += vbCrLf + ",b.xmdm" + AppendColName("ProjCode2")
        sSQL += vbCrLf + ",case when k.fzhs like '%2%' then b.wldm else '' end" + AppendColName("ProjCode3")
        sSQL += vbCrLf + ",case when k.fzhs like '%3%' then b.wldm else '' end" + AppendColName("ProjCode4")
        sSQL += vbCrLf + ",b.zy" + AppendColName("Summary")
        ' The '借' marker routes je and sl to the debit columns and '贷' routes them to the credit
        ' columns. Any other marker yields 0 on both sides.
        sSQL += vbCrLf + ",case when b.jdbz='借' then b.je else 0 end" + AppendColName("DebitBal")
        sSQL += vbCrLf + ",case when b.jdbz='贷' then b.je else 0 end" + AppendColName("CreditBal")
        sSQL += vbCrLf + ",case when b.jdbz='借' then b.sl else 0 end" + AppendColName("DebitQty")
        sSQL += vbCrLf + ",case when b.jdbz='贷' then b.sl else 0 end" + AppendColName("CreditQty")

        sSQL += vbCrLf + ",m.sr" + AppendColName("MakeUser")
        sSQL += vbCrLf + " From " + fn_TbName("GL_Pzml m")
        sSQL += vbCrLf + "," + fn_TbName("GL_Pznr b")
        sSQL += vbCrLf + "," + fn_TbName("GL_Kmxx k")
        sSQL += vbCrLf + " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        sSQL += vbCrLf + " and k.gsdm=m.gsdm and k.kmdm=b.kmdm "
        sSQL += vbCrLf + " and (m.gsdm='' or m.gsdm='_') "

        ' Fixed-width text comparison works as a range check. For example, year 2001 with periods
        ' 1 to 3 selects kjqj from '200101' to '200103' inclusive.
        sSQL += vbCrLf + " and (m.kjqj between '" + Format(CurrentRowItem.Year, "0000") + Format(CurrentRowItem.BegPeriod, "00") + "' and '" + Format(CurrentRowItem.Year, "0000") + Format(CurrentRowItem.EndPeriod, "00") + "') "
        sSQL += vbCrLf + " and (b.je <> 0 or b.sl <> 0)"
        sSQL += vbCrLf + " and m.zt <> 0 "
        sSQL += vbCrLf + " order by m.pzrq,m.pzh,b.flh"

        Return CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Builds a SQL expression that rewrites an eight-character date string with dashes. For
    ''' example, '20010315' becomes '2001-03-15'.
    ''' </summary>
    Private Function fn_ToDate(ByVal sField As String) As String
        Return "left(" + sField + ",4) +'-' + substring(" + sField + ",5,2) + '-' + substring(" + sField + ",7,2)"
    End Function


    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""
        sSQL = ""
        Return (CurrentTransfer.TranData(sSQL))
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""
        Return (CurrentTransfer.TranData(sSQL))
    End Function


    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""
        Return (CurrentTransfer.TranData(sSQL))
    End Function


    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""
        Return (CurrentTransfer.TranData(sSQL))

    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""
        Return (CurrentTransfer.TranData(sSQL))
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""
        Return (CurrentTransfer.TranData(sSQL))

    End Function
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""

        Return (CurrentTransfer.TranData(sSQL))
    End Function


    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""

        Return CurrentTransfer.TranData(sSQL)

    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim mSQL As String

        mSQL = ""

        Return Me.CurrentTransfer.TranData(mSQL)
    End Function


    ''' <summary>
    ''' Maps asset categories as a flat, single-level list. Only rows whose company code is exactly
    ''' empty are read, not "_".
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""

        sSQL = "select lbdm" + AppendColName("FACode")
        sSQL += vbCrLf + ",lbmc" + AppendColName("FAName")
        sSQL += vbCrLf + ",''" + AppendColName("FAParent")
        sSQL += vbCrLf + ",1" + AppendColName("FALevel")
        sSQL += vbCrLf + ",1" + AppendColName("FAIsDetail")

        sSQL += vbCrLf + " from " + fn_TbName("FA_Gdlb")
        sSQL += vbCrLf + " where gsdm=''"



        sSQL += vbCrLf + " order by 1"

        Return Me.CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""

        ' Card rows inner-join the depreciation method table on method code and company, so a card
        ' without a matching method is not returned.
        sSQL = "select c.lbdm" + AppendColName("FACate")
        sSQL += vbCrLf + ",c.kpbh" + AppendColName("FACardNO")
        sSQL += vbCrLf + ",c.gddm" + AppendColName("FACode")
        sSQL += vbCrLf + ",c.gdmc" + AppendColName("FAName")
        sSQL += vbCrLf + ",c.gdgg" + AppendColName("FAModel")
        sSQL += vbCrLf + ",''" + AppendColName("FAUnit")
        sSQL += vbCrLf + ",c.gdsl" + AppendColName("FAQty")
        sSQL += vbCrLf + "," + fn_ToDate("c.ksrq") + AppendColName("FADate")
        sSQL += vbCrLf + ",z.zjffmc " + AppendColName("FADeprMethod")
        ' The value is yjnx multiplied by 12. For example, 5 gives 60.
        sSQL += vbCrLf + ",c.yjnx*12" + AppendColName("FAYear")
        sSQL += vbCrLf + ",c.yz" + AppendColName("FAOrgValue")
        sSQL += vbCrLf + ",c.ljzj" + AppendColName("FASumDepr")
        sSQL += vbCrLf + ",c.jczl" + AppendColName("FARate")


        sSQL += vbCrLf + " from " + fn_TbName("FA_kp c")
        sSQL += vbCrLf + "," + fn_TbName("FA_Zjff z")
        sSQL += vbCrLf + " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        sSQL += vbCrLf + " and c.gsdm='' "
        sSQL += vbCrLf + " order by 1,2"
        Return Me.CurrentTransfer.TranData(sSQL)

    End Function

    ''' <summary>
    ''' Unions one SELECT per period from BegPeriod up to EndPeriod capped at 12. Each reads that
    ''' period's rate and depreciation columns, for example ZJL03 and ZJ03 for period 3. The date is
    ''' the jsrq of the matching kjqjxh in PubKjqj for the year, and cards with zero depreciation in
    ''' a period are skipped.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim iEndPer As Int32
        iEndPer = CurrentRowItem.EndPeriod
        Dim sSQL As String = ""

        sSQL = ""

        ' Capping at 12 keeps the generated column names within ZJ01..ZJ12 and ZJL01..ZJL12.
        If iEndPer > 12 Then iEndPer = 12
        For i = CurrentRowItem.BegPeriod To iEndPer
            ' Only the second and later periods are prefixed with UNION ALL, so the text never
            ' starts with it.
            If sSQL <> "" Then
                sSQL = sSQL + vbCrLf + vbCrLf + " union all"
            End If
            sSQL = sSQL + vbCrLf + " select " + CStr(i) + AppendColName("FAPeriod")
            sSQL = sSQL + vbCrLf + ",(select " + fn_ToDate("jsrq")
            sSQL = sSQL + vbCrLf + " from " + fn_TbName("PubKjqj")
            sSQL = sSQL + vbCrLf + " where kjnd ='" + CStr(CurrentRowItem.Year) + "'"
            sSQL = sSQL + vbCrLf + " and kjqjxh =" + CStr(i)
            sSQL = sSQL + vbCrLf + ")" + AppendColName("FADate")
            sSQL = sSQL + vbCrLf + ",k.kpbh" + AppendColName("FACardNo")
            sSQL = sSQL + vbCrLf + ",k.yz" + AppendColName("FABegOrgValue")
            sSQL = sSQL + vbCrLf + ",z.ZJL" + Format(i, "00") + AppendColName("FACurRate")
            sSQL = sSQL + vbCrLf + ",z.ZJ" + Format(i, "00") + AppendColName("FACurDepr")
            sSQL = sSQL + vbCrLf + ",''" + AppendColName("FAGroup")
            sSQL = sSQL + vbCrLf + ",''" + AppendColName("FAGroupNum")

            sSQL = sSQL + vbCrLf + " from " + fn_TbName("FA_Zjfp z")
            sSQL = sSQL + vbCrLf + "," + fn_TbName("FA_kp k")
            sSQL = sSQL + vbCrLf + " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            sSQL = sSQL + vbCrLf + " and z.gsdm='' "
            sSQL = sSQL + vbCrLf + " and z.zj" + Format(i, "00") + " <> 0 "
        Next
        ' Results are ordered by period and then card number.
        sSQL = sSQL + vbCrLf + vbCrLf + " order by 1,3"
        Return Me.CurrentTransfer.TranData(sSQL)
    End Function


#End Region


End Class
