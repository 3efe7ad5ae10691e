' Reads general-ledger and fixed-asset data from a SQL Server accounting database and hands each
' data set to CurrentTransfer.TranData as a T-SQL query string. The server name comes from a
' current-user registry value. GetAccounts lists the account sets and gives each FinRowItem its
' own connection, and GetYears and GetPeriods work out the years and periods from the voucher
' period text kjqj. The Transfer methods share state across calls: TransferDefine stores the
' company code in m_PK_Corp for the company filters of later queries, and TransferProjectType
' fills vProj and iMaxProjectCount, which TransferAccount needs for its auxiliary-type columns.
' Each of these must therefore run before the queries that read its values. Years, periods and the
' company code are concatenated straight into the SQL text.
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Std
Imports Objects

Public Class AY2000SQL97
    Inherits LibFinCollect
    ''' <summary>
    ''' Company code from the account set's GL_ZTCS table, with single quotes already doubled. It is
    ''' set only by TransferDefine and concatenated into most later filters. Until TransferDefine
    ''' runs it is Nothing, which VB's &amp; operator turns into an empty string, so the filters
    ''' then compare gsdm with ''.
    ''' </summary>
    Public m_PK_Corp As String
    ''' <summary>
    ''' Auxiliary type codes in the row order that the first query of TransferProjectType returned
    ''' them. TransferAccount reads entries 0 to iMaxProjectCount - 1 and builds one matching column
    ''' per type.
    ''' </summary>
    Dim vProj As Object
    ''' <summary>
    ''' Number of entries in vProj. It stays 0 until TransferProjectType runs, and in that case
    ''' TransferAccount adds no auxiliary-type columns at all.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Sets the database kind to SQL Server and registers the table checks. Each Checker pairs a
    ''' numeric code with a table name, with GL tables on the GL list and FA tables on the FA list.
    ''' One table may be registered under several codes (GL_Kmxx appears under 104, 105 and 110),
    ''' and code 101 carries an empty table name.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLServer
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "GL_Kmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_Kmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_kmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_fzye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_Kmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_kmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubBmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Xmzl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubZyxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubKszl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Fzxzl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubBmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "GL_Xmzl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubZyxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubKszl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "GL_Fzxlb"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pzml"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pznr"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_kp"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_Zjff"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "FA_Gdlb"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_Zjfp"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_kp"))
    End Sub

    ''' <summary>
    ''' Needs a non-empty search parameter and otherwise returns False at once. It then reads the
    ''' server name from the current-user registry value ServerName, also copying UserName into the
    ''' connection parameters when that value exists. When the registry has no server name, the
    ''' parameter text is used instead. Both paths end with flag still False, so the lasting effect
    ''' of the call is the connection settings it writes.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim flag As Boolean = False

        If CurrentSearchResult.Parameter <> "" Then
            Dim sServer As String
            sServer = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
            If sServer <> "" Then
                CurrentMainConfig.ConnectParamter.Server = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
                CurrentMainConfig.ConnectParamter.User = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
            Else
                sServer = CurrentSearchResult.Parameter
            End If
            ' sServer is either the registry server name or the search parameter, so Server ends
            ' up set here whichever branch ran.
            CurrentMainConfig.ConnectParamter.Server = sServer
            flag = False
        Else
            Return False
        End If
        Return flag
    End Function

    ''' <summary>
    ''' Offers at most one search result. When the registry holds a ServerName, the result is a
    ''' SearchParameter with a fixed display title and that server name; with no registry value the
    ''' list is empty.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim iResults = New List(Of SearchParameter)
        Dim aParam As SearchParameter

        Dim sDBName As String = ""
        ' Despite the variable name, this holds the server name from the registry, not a database
        ' name.
        sDBName = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")

        If sDBName <> "" Then
            Dim title As String = "安易2000ERP"
            aParam = New SearchParameter(title, sDBName)
            iResults.Add(aParam)
        End If

        Return iResults
    End Function

    ''' <summary>
    ''' Builds one FinRowItem per account set, each with an ItemConn bound to that set's own
    ''' database; later queries use it through CurrentRowItem. In CopyReal mode the list comes from
    ''' the AnyiGL table in the anyisys database, and if that is empty it falls back to
    ''' SQLOperator.GetDataBases on master with GL_ZTCS as argument. Example: an AnyiGL row with zth
    ''' '001', ztmc 'Main' and dbname 'GL001' gives Code '001', Name 'Main' and an ItemConn to
    ''' GL001.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim iResults As New List(Of FinRowItem)
        Dim ds As DataTable
        Dim row As FinRowItem
        Dim count As Integer

        ' The shared main connection is replaced in place, so later users of MainConn see anyisys,
        ' or master if the CopyReal fallback below runs.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ServerNameChanged, "anyisys")
        If AccountLoadCate = StdEnum.LoadCate.CopyReal Then
            Dim sSQL As String = "SELECT zth"
            ' Rows are read back by position: 0 for the code, 2 for the name and 3 for the
            ' database name. The order of the select list must therefore stay as it is.
            sSQL = sSQL & ",rtrim(zth+'|'+ztmc)"
            sSQL = sSQL & ",rtrim(ztmc) "
            sSQL = sSQL & ",rtrim(dbname)"
            sSQL = sSQL & " FROM  " & fn_TbName("AnyiGL")
            ' ORDER BY 1 sorts the account sets by their code zth.
            sSQL = sSQL & " ORDER BY 1"
            CurrentMainConfig.MainConn.CommandText = sSQL
            ds = CurrentMainConfig.MainConn.GetDataTable

            ' An empty account-set table triggers the fallback: the connection moves to master and
            ' the database list itself becomes the account-set list.
            If CheckEmpty(ds) Then
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ServerNameChanged, "master")
                ds = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")
                If CheckEmpty(ds) Then
                    ' With no databases found, count stays 0, the loop body never runs and an
                    ' empty list is returned.
                    count = 0
                Else
                    count = ds.Rows.Count
                End If
                For i = 0 To count - 1
                    row = New FinRowItem

                    row.Code = FormatValue(ds.Rows(i).Item(0), iDataFormat.TEXT_Format)
                    row.Name = FormatValue(ds.Rows(i).Item(2), iDataFormat.TEXT_Format)
                    ' In this fallback, both CompanyName and dbname come from column 2 of the
                    ' GetDataBases result, so each item's ItemConn opens the database named in
                    ' that column.
                    row.ExpPara.Add("CompanyName", FormatValue(ds.Rows(i).Item(2), iDataFormat.TEXT_Format))
                    row.ExpPara.Add("dbname", FormatValue(ds.Rows(i).Item(2), iDataFormat.TEXT_Format))
                    row.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ServerNameChanged, row.ExpPara("dbname"))
                    iResults.Add(row)
                Next
            Else
                count = ds.Rows.Count
                For i = 0 To count - 1
                    row = New FinRowItem

                    row.Code = FormatValue(ds.Rows(i).Item(0), iDataFormat.TEXT_Format)
                    row.Name = FormatValue(ds.Rows(i).Item(2), iDataFormat.TEXT_Format)
                    row.ExpPara.Add("CompanyName", FormatValue(ds.Rows(i).Item(2), iDataFormat.TEXT_Format))
                    ' Here the database name comes from column 3 (dbname), while the display name
                    ' comes from column 2 (ztmc).
                    row.ExpPara.Add("dbname", FormatValue(ds.Rows(i).Item(3), iDataFormat.TEXT_Format))
                    ' ExpPara("dbname") is read back right after being added, so the key spelled
                    ' here must match the one on the line above.
                    row.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ServerNameChanged, row.ExpPara("dbname"))
                    iResults.Add(row)
                Next

            End If
        Else
            ' Outside CopyReal mode, GetDataBases runs on the main connection as switched above,
            ' and the AnyiGL account-set query is not used.
            ds = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")
            If CheckEmpty(ds) Then
                count = 0
            Else
                count = ds.Rows.Count
            End If
            For n = 0 To count - 1
                row = New FinRowItem

                row.Code = FormatValue(ds.Rows(n).Item(0), iDataFormat.TEXT_Format)
                row.Name = FormatValue(ds.Rows(n).Item(2), iDataFormat.TEXT_Format)
                ' This branch fills the CompanyName property instead of the CompanyName entry in
                ' ExpPara used by the CopyReal branches.
                row.CompanyName = FormatValue(ds.Rows(n).Item(2), iDataFormat.TEXT_Format)
                row.ExpPara.Add("dbname", FormatValue(ds.Rows(n).Item(2), iDataFormat.TEXT_Format))
                row.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.ServerNameChanged, row.ExpPara("dbname"))
                iResults.Add(row)
            Next
        End If

        Return iResults
    End Function

    ''' <summary>
    ''' Reads the company code (ztbh) through the current account set's own connection, trims it and
    ''' doubles each single quote so the value can sit inside a quoted SQL literal. Example: a
    ''' stored value "A'1 " becomes "A''1".
    ''' </summary>
    Private Function getPK_Corp() As String
        Dim szSQL As String

        szSQL = "select distinct ztbh from " & fn_TbName("GL_ZTCS")
        CurrentRowItem.ItemConn.CommandText = szSQL

        Return CurrentRowItem.ItemConn.GetValue.ToString.Trim.Replace("'", "''")
    End Function


    ''' <summary>
    ''' Trims the table name and, when an alias is given, appends it after a space: ("GL_Kmxx", "b")
    ''' gives "GL_Kmxx b". Callers that pass "GL_Kmxx k" as one string get it back unchanged apart
    ''' from outer spaces. On Error Resume Next means an error returns whatever value was assigned
    ''' so far.
    ''' </summary>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        fn_TbName = Trim$(sTable)
        If sAliasName <> "" Then
            fn_TbName = fn_TbName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string for every account set.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every year from the earliest to the latest year found in voucher periods, so a year
    ''' with no vouchers between them is still listed. Example: kjqj values from '201911' to
    ''' '202102' give a minimum of 2019 and a maximum of 2021, hence [2019, 2020, 2021].
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim iResults As New List(Of Integer)

        Dim ds As DataTable
        Dim sPK_Corp As String

        Dim szSQL As String

        szSQL = "select ztbh from " & fn_TbName("GL_ZTCS")

        ' This runs through MainConn, whereas getPK_Corp uses the account set's ItemConn. The
        ' value filters the voucher query below only when it is non-empty.
        CurrentMainConfig.MainConn.CommandText = szSQL
        sPK_Corp = FormatValue(CurrentMainConfig.MainConn.GetValue, iDataFormat.TEXT_Format)

        szSQL = "select distinct min(Left(kjqj,4)),max(Left(kjqj,4)) "
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("GL_Pzml")
        ' zt <> 0 drops vouchers whose zt is zero. len(kjqj) > 4 skips period values no longer
        ' than a year, so Left(kjqj,4) is taken only from a year-plus-period value.
        szSQL = szSQL & vbNewLine & " where zt <> 0 and len(kjqj) > 4"
        If sPK_Corp <> "" Then
            ' Vouchers count when their gsdm is empty, '_' or this company's code. Quotes are
            ' doubled so that a code containing ' stays inside the literal.
            szSQL = szSQL & vbNewLine & " and (gsdm='' or gsdm='_' or gsdm='" & sPK_Corp.Replace("'", "''") & "')"
        End If
        szSQL = szSQL & vbNewLine & " order by 1"

        Dim iMinPeriod As Integer
        Dim iMaxPeriod As Integer

        CurrentMainConfig.MainConn.CommandText = szSQL
        ds = CurrentMainConfig.MainConn.GetDataTable
        ' An aggregate without GROUP BY returns one row even when no voucher matches, with NULL in
        ' both columns. The IsDBNull check turns that case into an empty year list instead of
        ' converting NULL.
        If CheckEmpty(ds) OrElse IsDBNull(ds.Rows(0)(0)) Then Return iResults

        iMinPeriod = FormatValue(ds.Rows(0)(0), iDataFormat.Int_Format)
        iMaxPeriod = FormatValue(ds.Rows(0)(1), iDataFormat.Int_Format)

        For i = iMinPeriod To iMaxPeriod
            iResults.Add(i)
        Next

        Return iResults
    End Function

    ''' <summary>
    ''' Lists the period numbers used by vouchers of CurrentRowItem.Year, taken from the last two
    ''' characters of kjqj. Example: kjqj values '202103' and '202112' for 2021 give 3 and 12.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim iResults As New List(Of Integer)

        Dim ds As Object
        Dim sPK_Corp As String
        Dim iYear As Integer
        Dim i As Integer

        Dim szSQL As String

        iYear = CurrentRowItem.Year

        szSQL = "select ztbh from " & fn_TbName("GL_ZTCS")
        CurrentMainConfig.MainConn.CommandText = szSQL
        sPK_Corp = FormatValue(CurrentMainConfig.MainConn.GetValue, iDataFormat.TEXT_Format)

        szSQL = "select distinct right(kjqj,2) "
        szSQL = szSQL & " from " & fn_TbName("GL_Pzml")
        szSQL = szSQL & " where zt <> 0"
        If sPK_Corp <> "" Then
            szSQL = szSQL & " and (gsdm='' or gsdm='_' or gsdm='" & sPK_Corp.Replace("'", "''") & "')"
        End If
        ' The year is compared as text with the first four characters of kjqj, so 2021 matches
        ' '202103'.
        szSQL = szSQL & " and left(kjqj,4)='" & iYear & "'"
        ' Sorting is on the two-character text, which matches numeric order for zero-padded values
        ' such as '03' and '12'.
        szSQL = szSQL & " order by 1"
        CurrentMainConfig.MainConn.CommandText = szSQL
        ds = CurrentMainConfig.MainConn.GetDataTable
        If IsNothing(ds) OrElse ds.Rows.Count = 0 Then Return iResults

        For i = 0 To ds.Rows.Count - 1
            ' ds is typed Object, so this access is late-bound, and text such as '03' is converted
            ' to the Integer 3 when added.
            iResults.Add(ds.Rows(i).Item(0))
        Next

        Return iResults

    End Function

    ''' <summary>
    ''' This is the only place m_PK_Corp is set, so it must run before the other transfers that
    ''' embed it. The account definition itself comes from GetDefineData.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        m_PK_Corp = getPK_Corp()
        Return CurrentTransfer.TranData(GetDefineData(Define.CodeCate.Account, "", Define.CodeCate.None, ""))
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim szSQL As String = ""
        ' Sends the SQL from GetPeriodSQL for monthly periods, passing 0 as the second argument.
        Return CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Month, 0))
    End Function

    ''' <summary>
    ''' Produces one flat list of auxiliary items of every type, ordered by type code and item code.
    ''' Four fixed sources get type codes '0' to '3', with no parent, level 1 and detail flag 1.
    ''' Items in GL_Fzxzl keep their own lbdm type and get a hierarchy derived from code prefixes.
    ''' Column names appear only in the first SELECT because UNION ALL takes its names from there,
    ''' so every later part must keep the same six columns in the same order.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim szSQL As String = ""

        szSQL = ""
        szSQL = szSQL & vbNewLine & " SELECT distinct '0'" & AppendColName("ProjTypeCode")
        szSQL = szSQL & vbNewLine & ",BMDM" & AppendColName("ProjCode")
        szSQL = szSQL & vbNewLine & ",BMMC" & AppendColName("ProjName")
        szSQL = szSQL & vbNewLine & ",''" & AppendColName("ProjParentCode")
        szSQL = szSQL & vbNewLine & ",1" & AppendColName("ProjLevel")
        szSQL = szSQL & vbNewLine & ",1" & AppendColName("ProjIsDetail")
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("PubBmxx")
        ' An item qualifies when gsdm equals the year, the company code, an empty string or '_'.
        ' The same four-way filter repeats in each part.
        szSQL = szSQL & vbNewLine & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"
        ' DISTINCT applies to each SELECT separately, and UNION ALL keeps rows that repeat across
        ' parts.
        szSQL = szSQL & vbNewLine & " union all"

        szSQL = szSQL & vbNewLine & " SELECT distinct '1'"
        szSQL = szSQL & vbNewLine & ",xmdm"
        szSQL = szSQL & vbNewLine & ",xmmc"
        szSQL = szSQL & vbNewLine & ",''"
        szSQL = szSQL & vbNewLine & ",1"
        szSQL = szSQL & vbNewLine & ",1"
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("GL_Xmzl")
        szSQL = szSQL & vbNewLine & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"
        szSQL = szSQL & vbNewLine & " union all"

        szSQL = szSQL & vbNewLine & " SELECT distinct '2'"
        szSQL = szSQL & vbNewLine & ",zydm"
        szSQL = szSQL & vbNewLine & ",zyxm"
        szSQL = szSQL & vbNewLine & ",''"
        szSQL = szSQL & vbNewLine & ",1"
        szSQL = szSQL & vbNewLine & ",1"
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("PubZyxx")
        szSQL = szSQL & vbNewLine & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"
        szSQL = szSQL & vbNewLine & " union all"

        szSQL = szSQL & vbNewLine & " SELECT distinct '3'"
        szSQL = szSQL & vbNewLine & ",dwdm"
        szSQL = szSQL & vbNewLine & ",dwmc"
        szSQL = szSQL & vbNewLine & ",''"
        szSQL = szSQL & vbNewLine & ",1"
        szSQL = szSQL & vbNewLine & ",1"
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("PubKszl")
        szSQL = szSQL & vbNewLine & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"

        szSQL = szSQL & vbNewLine & " union all"
        szSQL = szSQL & vbNewLine & " SELECT distinct lbdm"
        szSQL = szSQL & vbNewLine & ",fzdm"
        szSQL = szSQL & vbNewLine & ",fzmc"
        ' Parent is the largest other code of the same type whose trimmed form is a prefix of this
        ' code. Example with codes 01, 0101 and 010101: 0101 gets parent 01, and 010101 gets 0101,
        ' the larger of 01 and 0101. Code 01 gets NULL because MAX over no qualifying row is NULL.
        szSQL = szSQL & vbNewLine & ",(select max(fzdm) "
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("GL_Fzxzl")
        szSQL = szSQL & vbNewLine & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        szSQL = szSQL & vbNewLine & " and lbdm =o.lbdm"
        szSQL = szSQL & vbNewLine & " and o.fzdm like ltrim(rtrim(fzdm)) + '%'"
        szSQL = szSQL & vbNewLine & " and fzdm <>o.fzdm)"
        ' Level counts the codes of the same type that are prefixes of this code, itself included.
        ' So 01 is level 1, 0101 is level 2 and 010101 is level 3.
        szSQL = szSQL & vbNewLine & ",(select count(*) "
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("GL_Fzxzl")
        szSQL = szSQL & vbNewLine & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        szSQL = szSQL & vbNewLine & " and lbdm =o.lbdm"
        szSQL = szSQL & vbNewLine & " and o.fzdm like ltrim(rtrim(fzdm)) + '%')"
        ' Detail flag is 1 only when no other code of the type starts with this code, since the
        ' count includes the row itself. 0101 gets 0 because 010101 starts with it, while 010101
        ' gets 1.
        szSQL = szSQL & vbNewLine & ",(select case when count(*) >1 then 0 else 1 end "
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("GL_Fzxzl")
        szSQL = szSQL & vbNewLine & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        szSQL = szSQL & vbNewLine & " and lbdm =o.lbdm"
        szSQL = szSQL & vbNewLine & " and fzdm like ltrim(rtrim(o.fzdm)) + '%')"
        ' The alias o is passed to fn_TbName as part of the table string, and the subqueries above
        ' refer to the outer row through it.
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("GL_Fzxzl o")
        szSQL = szSQL & vbNewLine & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"
        szSQL = szSQL & vbNewLine & " order by 1,2"

        Return CurrentTransfer.TranData(szSQL)
    End Function

    ''' <summary>
    ''' Runs two queries over the same five sources. The first, run through ItemConn, collects which
    ''' type codes exist: '0' to '3' whenever their fixed table has a qualifying row, plus every
    ''' enabled lbdm of GL_Fzxlb; these fill vProj for TransferAccount. The second returns the same
    ''' codes paired with names, with literal names for the fixed types, and is the result that gets
    ''' transferred.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim szSQL As String = ""
        szSQL = "SELECT distinct '0'"
        szSQL = szSQL & " FROM " & fn_TbName("PubBmxx")
        ' These filters accept gsdm equal to the year, the company code or '', but not '_' as
        ' TransferProject does.
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct '1'"
        szSQL = szSQL & " FROM " & fn_TbName("gl_xmzl")
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct '2'"
        szSQL = szSQL & " FROM " & fn_TbName("PubZYXX")
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct '3'"
        szSQL = szSQL & " FROM " & fn_TbName("PubKszl")
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct lbdm"
        szSQL = szSQL & " FROM " & fn_TbName("GL_Fzxlb")
        szSQL = szSQL & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        ' The kjnd year filter is added only when fn_Check finds a kjnd column in GL_Fzxlb, so the
        ' query also runs against tables without that column.
        If fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") Then
            szSQL = szSQL & " and kjnd ='" & CurrentRowItem.Year & "'"
        End If
        ' Only types with SFQY = 1 are kept, in this query and in the one below.
        szSQL = szSQL & " and SFQY =1"

        Dim ds As DataTable
        CurrentRowItem.ItemConn.CommandText = szSQL
        ds = CurrentRowItem.ItemConn.GetDataTable
        ' vProj is rebuilt on each call, in the row order of this query, which has no ORDER BY.
        ' TransferAccount numbers its AcctProjTypeCode columns by this order.
        vProj = New ArrayList
        If Not CheckEmpty(ds) Then
            For i = 0 To ds.Rows.Count - 1
                vProj.Add(ds.Rows(i)(0))
            Next
            ' Example: types '0' and '1' plus one GL_Fzxlb type 'A' give vProj ('0', '1', 'A') and
            ' a count of 3.
            iMaxProjectCount = ds.Rows.Count
        Else
            iMaxProjectCount = 0
        End If

        szSQL = "SELECT distinct '0'" & AppendColName("ProjTypeCode")
        szSQL = szSQL & ",'部门核算'" & AppendColName("ProjTypeName")
        szSQL = szSQL & " FROM " & fn_TbName("PubBmxx")
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct '1'"
        szSQL = szSQL & ",'项目核算'"
        szSQL = szSQL & " FROM " & fn_TbName("gl_xmzl")
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct '2'"
        szSQL = szSQL & ",'个人核算'"
        szSQL = szSQL & " FROM " & fn_TbName("PubZYXX")
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct '3'"
        szSQL = szSQL & ",'往来单位'"
        szSQL = szSQL & " FROM " & fn_TbName("PubKszl")
        szSQL = szSQL & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        szSQL = szSQL & " union all"
        szSQL = szSQL & " SELECT distinct lbdm"
        szSQL = szSQL & ",lbmc"
        szSQL = szSQL & " FROM " & fn_TbName("GL_Fzxlb")
        szSQL = szSQL & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        If fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") Then
            szSQL = szSQL & " and kjnd ='" & CurrentRowItem.Year & "'"
        End If
        szSQL = szSQL & " and SFQY =1"
        szSQL = szSQL & " ORDER BY 1"

        Return CurrentTransfer.TranData(szSQL)

    End Function
    '
    ' 判断是数据库表中是否存在相应的字段名称。
    ' parameters:sTable表名称；sField字段名称。
    ' 在安亿2000中客户可能修改过结构、表名、字段名，我们不能保证实施顾问使用统一的结构，
    ' 所以在某些细节上，我们取的数据可能是错误的。所以需要判断。
    '
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        ' Probes for the column by running "select field from table" through Execute on the
        ' account set's connection. The result is True only when Execute returns an empty string.
        ' Any error raised on the way jumps to Err_Handle, which returns the False set at the
        ' start.
        On Error GoTo Err_Handle
        fn_Check = False
        Dim szSQL As String


        szSQL = " select " & sField & " from " & sTable
        CurrentRowItem.ItemConn.CommandText = szSQL
        Return (CurrentRowItem.ItemConn.Execute = "")

Err_Handle:
        Return fn_Check
    End Function

    ''' <summary>
    ''' Builds one row per account code from GL_Kmxx; max() picks single values where the same code
    ''' has rows under several accepted gsdm values. Balance direction is 1 when yefx is 'J' and -1
    ''' otherwise. Depends on TransferProjectType having filled vProj and iMaxProjectCount; with a
    ''' count of 0 the loops add nothing and AcctProjCount is 0.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim szSQL As String
        Dim i As Integer

        szSQL = ""
        szSQL = "SELECT b.kmdm" & AppendColName("AcctCode")
        szSQL = szSQL & vbNewLine & ",max(b.kmmc)" & AppendColName("AcctName")
        szSQL = szSQL & vbNewLine & ",max(b.kmxz)" & AppendColName("AcctCate")
        szSQL = szSQL & vbNewLine & ",case when max(b.yefx)= 'J' then 1 else -1 end" & AppendColName("AcctDC")
        szSQL = szSQL & vbNewLine & ",0"
        For i = 0 To iMaxProjectCount - 1
            ' Adds 1 for each type whose code appears in fzhs between two commas. Example: vProj
            ' ('0', '1', 'A') and fzhs ',0,A,' give 0 + 1 + 0 + 1 = 2.
            szSQL = szSQL & vbNewLine & " + case when max(b.fzhs) like '%," & vProj(i).ToString.Trim.Replace("'", "''") & ",%' then 1 else 0 end "
        Next
        szSQL = szSQL & vbNewLine & AppendColName("AcctProjCount")
        For i = 0 To iMaxProjectCount - 1
            ' Adds one column per vProj entry, holding the code when fzhs contains it and NULL
            ' otherwise; with the example above the columns are '0', NULL and 'A'. Only the first
            ' six columns get names, so entries beyond six add unnamed columns.
            szSQL = szSQL & vbNewLine & ",case when max(b.fzhs) like '%," & vProj(i).ToString.Trim.Replace("'", "''") & ",%' then '" & vProj(i).ToString.Trim.Replace("'", "''") & "' else NULL end "
            Select Case i
                Case 0
                    szSQL = szSQL & vbNewLine & AppendColName("AcctProjTypeCode1")
                Case 1
                    szSQL = szSQL & vbNewLine & AppendColName("AcctProjTypeCode2")
                Case 2
                    szSQL = szSQL & vbNewLine & AppendColName("AcctProjTypeCode3")
                Case 3
                    szSQL = szSQL & vbNewLine & AppendColName("AcctProjTypeCode4")
                Case 4
                    szSQL = szSQL & vbNewLine & AppendColName("AcctProjTypeCode5")
                Case 5
                    szSQL = szSQL & vbNewLine & AppendColName("AcctProjTypeCode6")
            End Select
        Next
        ' Parent is the largest code that sorts before this code and is a prefix of it, or '' when
        ' none exists. Example: for 100101 with 10 and 1001 present, both qualify and the result
        ' is 1001.
        szSQL = szSQL & vbNewLine & ",(SELECT isnull(MAX(kmdm),'') FROM " & fn_TbName("GL_Kmxx") & "  WHERE rtrim(b.kmdm) LIKE rtrim(kmdm) + '%' and rtrim(b.kmdm)>rtrim(kmdm) and (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''))" & vbCr
        ' Level is the number of prefix codes plus one, so a top code is 1 and 100101 under 10 and
        ' 1001 is 3.
        szSQL = szSQL & vbNewLine & ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM " & fn_TbName("GL_Kmxx") & " WHERE rtrim(b.kmdm) LIKE rtrim(kmdm) + '%' and rtrim(b.kmdm)>rtrim(kmdm) and (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''))" & vbCr
        ' kmmx is passed through as the detail flag. The vbCr appended to these parts only adds
        ' whitespace to the SQL.
        szSQL = szSQL & vbNewLine & ",max(b.kmmx)" & vbCr
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("GL_Kmxx", "b")
        szSQL = szSQL & vbNewLine & " where b.gsdm ='" & CurrentRowItem.Year & "' or b.gsdm='" & m_PK_Corp & "' or b.gsdm=''"
        szSQL = szSQL & vbNewLine & " group by b.kmdm "
        szSQL = szSQL & vbNewLine & " Order By 1"

        Return CurrentTransfer.TranData(szSQL)
    End Function

    ''' <summary>
    ''' Computes each account's balance at the start of CurrentRowItem.BegPeriod: year-opening debit
    ''' minus credit, plus debit minus credit of every earlier month, times 1 when yefx is 'J' and
    ''' -1 otherwise. Account rows of yeblx 'B' supply amounts and rows of 'S' supply quantities.
    ''' GL_fzye does the same per auxiliary code pair. The outer query sums everything per account
    ''' and code pair.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim szSQL As String

        Dim i As Integer
        Dim m As Integer

        szSQL = "select fAcctCode" & AppendColName("AcctCode")
        szSQL = szSQL & vbNewLine & ",fzdm1"
        szSQL = szSQL & vbNewLine & ",fzdm2"
        ' i runs from 3 to 4, so i - 1 is 2 and then 3, and two empty columns named ProjCode3 and
        ' ProjCode4 follow fzdm1 and fzdm2. The other cases are not reached.
        For i = 3 To 4
            szSQL = szSQL & vbNewLine & " ,''"
            Select Case i - 1
                Case 0
                    szSQL = szSQL & vbNewLine & AppendColName("ProjCode1")
                Case 1
                    szSQL = szSQL & vbNewLine & AppendColName("ProjCode2")
                Case 2
                    szSQL = szSQL & vbNewLine & AppendColName("ProjCode3")
                Case 3
                    szSQL = szSQL & vbNewLine & AppendColName("ProjCode4")
                Case 4
                    szSQL = szSQL & vbNewLine & AppendColName("ProjCode5")
                Case 5
                    szSQL = szSQL & vbNewLine & AppendColName("ProjCode6")
            End Select
        Next
        szSQL = szSQL & vbNewLine & ",sum(fAmt)" & AppendColName("BegBal")
        szSQL = szSQL & vbNewLine & ",sum(fQty)" & AppendColName("BegQty")
        szSQL = szSQL & vbNewLine & " from ("
        szSQL = szSQL & vbNewLine & vbNewLine & " SELECT k.kmdm fAcctCode"
        szSQL = szSQL & vbNewLine & " ,'' fzdm1"
        szSQL = szSQL & vbNewLine & " ,'' fzdm2"
        szSQL = szSQL & vbNewLine & ",(y.kmncj - y.kmncd "
        ' Example: BegPeriod 3 appends '+ y.kmjf1 - y.kmdf1 + y.kmjf2 - y.kmdf2'. BegPeriod 1
        ' leaves only the year-opening figures.
        For m = 1 To CurrentRowItem.BegPeriod - 1
            szSQL = szSQL & vbNewLine & " + y.kmjf" & m & " - y.kmdf" & m
        Next
        szSQL = szSQL & vbNewLine & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        szSQL = szSQL & vbNewLine & ",0 fQty"
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("GL_Kmxx k")
        szSQL = szSQL & vbNewLine & "," & fn_TbName("GL_kmye y")
        szSQL = szSQL & vbNewLine & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurrentRowItem.Year & "'"
        ' Only rows with gsdm '' or '_' are read here; m_PK_Corp is not part of the balance
        ' filters.
        szSQL = szSQL & vbNewLine & " and (k.gsdm='' or k.gsdm='_')"

        szSQL = szSQL & vbNewLine & vbNewLine & " Union All" & vbNewLine
        szSQL = szSQL & vbNewLine & " SELECT k.kmdm"
        szSQL = szSQL & vbNewLine & " ,'' fzdm1"
        szSQL = szSQL & vbNewLine & " ,'' fzdm2"
        ' UNION ALL matches columns by position, so this 0 lands in fAmt and the expression below
        ' lands in fQty. Rows of type 'S' therefore contribute quantities only.
        szSQL = szSQL & vbNewLine & ",0"
        szSQL = szSQL & vbNewLine & ",(s.kmncj - s.kmncd "
        For m = 1 To CurrentRowItem.BegPeriod - 1
            szSQL = szSQL & vbNewLine & " + s.kmjf" & m & " - s.kmdf" & m
        Next
        szSQL = szSQL & vbNewLine & " ) * (case when k.yefx='J' then 1 else -1 end)"
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("GL_Kmxx k")
        szSQL = szSQL & vbNewLine & "," & fn_TbName("GL_kmye s")
        szSQL = szSQL & vbNewLine & " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" & CurrentRowItem.Year & "'"
        szSQL = szSQL & vbNewLine & " and (k.gsdm='' or k.gsdm='_')"

        szSQL = szSQL & vbNewLine & vbNewLine & " Union All" & vbNewLine
        szSQL = szSQL & vbNewLine & " SELECT k.kmdm "
        szSQL = szSQL & vbNewLine & " ,w.fzdm1"
        szSQL = szSQL & vbNewLine & " ,w.fzdm2"
        szSQL = szSQL & vbNewLine & ",(w.ncj - w.ncd "
        For m = 1 To CurrentRowItem.BegPeriod - 1
            szSQL = szSQL & vbNewLine & " + w.yj" & m & " - w.yd" & m
        Next
        szSQL = szSQL & vbNewLine & " ) * (case when k.yefx='J' then 1 else -1 end)"
        szSQL = szSQL & vbNewLine & ",0"
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("GL_kmxx k")
        szSQL = szSQL & vbNewLine & "," & fn_TbName("GL_fzye w")
        szSQL = szSQL & vbNewLine & " where w.gsdm=k.gsdm"
        szSQL = szSQL & vbNewLine & " and w.KMDM=k.KMDM and w.kjnd='" & CurrentRowItem.Year & "'"
        ' The auxiliary balance type is the first two characters of the account's fzhs plus 'B'
        ' for amounts, or plus 'S' for quantities in the part below.
        szSQL = szSQL & vbNewLine & " and w.yeblx= left(k.fzhs,2) +'B'"
        szSQL = szSQL & vbNewLine & " and (k.gsdm='' or k.gsdm='_')"

        szSQL = szSQL & vbNewLine & vbNewLine & " Union All" & vbNewLine
        szSQL = szSQL & vbNewLine & " SELECT k.kmdm "
        szSQL = szSQL & vbNewLine & " ,s.fzdm1"
        szSQL = szSQL & vbNewLine & " ,s.fzdm2"
        szSQL = szSQL & vbNewLine & ",0"
        szSQL = szSQL & vbNewLine & ",(s.ncj - s.ncd "
        For m = 1 To CurrentRowItem.BegPeriod - 1
            szSQL = szSQL & vbNewLine & " + s.yj" & m & " - s.yd" & m
        Next
        szSQL = szSQL & vbNewLine & " ) * (case when k.yefx='J' then 1 else -1 end)"
        szSQL = szSQL & vbNewLine & " FROM " & fn_TbName("GL_kmxx k")
        szSQL = szSQL & vbNewLine & "," & fn_TbName("GL_fzye s")
        szSQL = szSQL & vbNewLine & " where s.gsdm=k.gsdm"
        szSQL = szSQL & vbNewLine & " and s.KMDM=k.KMDM and s.kjnd='" & CurrentRowItem.Year & "'"
        szSQL = szSQL & vbNewLine & " and s.yeblx=left(k.fzhs,2) +'S'"
        szSQL = szSQL & vbNewLine & " and (k.gsdm='' or k.gsdm='_')"
        szSQL = szSQL & vbNewLine & vbNewLine & " ) a"
        ' Grouping by account and both auxiliary codes merges the amount row and the quantity row
        ' of the same key into one output row.
        szSQL = szSQL & vbNewLine & " group by fAcctCode,fzdm1,fzdm2"
        szSQL = szSQL & vbNewLine & " order by 1,2,3"

        Return CurrentTransfer.TranData(szSQL)
    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod, each giving every account's balance
    ''' before that period and its debit and credit within it, plus matching quantities from the 'S'
    ''' rows. The first query goes to TranData alone; later ones pass True as the extra argument.
    ''' Example: BegPeriod 2 and EndPeriod 4 send three queries, period 2 summing opening plus month
    ''' 1 and period 4 summing opening plus months 1 to 3.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sbegSQL As String = ""

        Dim i As Integer
        Dim m As Integer

        For m = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sbegSQL = "select kmdm" & AppendColName("Code")
            sbegSQL = sbegSQL & vbNewLine & "," & m & AppendColName("IntPeriod")
            sbegSQL = sbegSQL & vbNewLine & ",sum(fAmt)" & AppendColName("BegBal")
            sbegSQL = sbegSQL & vbNewLine & ",sum(fQty)" & AppendColName("BegQty")
            sbegSQL = sbegSQL & vbNewLine & ",sum(jf)" & AppendColName("DebitBal")
            sbegSQL = sbegSQL & vbNewLine & ",sum(df)" & AppendColName("CreditBal")
            sbegSQL = sbegSQL & vbNewLine & ",sum(jfsl)" & AppendColName("DebitQty")
            sbegSQL = sbegSQL & vbNewLine & ",sum(dfsl)" & AppendColName("CreditQty")

            sbegSQL = sbegSQL & vbNewLine & " from ("
            sbegSQL = sbegSQL & vbNewLine & vbNewLine
            sbegSQL = sbegSQL & vbNewLine & " SELECT k.kmdm"
            sbegSQL = sbegSQL & vbNewLine & ",sum(y.kmncj - y.kmncd "

            For i = 1 To m - 1
                sbegSQL = sbegSQL & vbNewLine & " + y.kmjf" & i & " - y.kmdf" & i
            Next
            sbegSQL = sbegSQL & vbNewLine & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sbegSQL = sbegSQL & vbNewLine & ",0 fQty"
            ' The period's own debit and credit come from the month-numbered columns, for example
            ' kmjf4 and kmdf4 when m = 4.
            sbegSQL = sbegSQL & vbNewLine & ",y.kmjf" & m & " as jf"
            sbegSQL = sbegSQL & vbNewLine & ",y.kmdf" & m & " as df"
            sbegSQL = sbegSQL & vbNewLine & ",0 as jfsl"
            sbegSQL = sbegSQL & vbNewLine & ",0 as dfsl"
            sbegSQL = sbegSQL & vbNewLine & " FROM " & fn_TbName("GL_Kmxx k")
            sbegSQL = sbegSQL & vbNewLine & "," & fn_TbName("GL_kmye y")
            sbegSQL = sbegSQL & vbNewLine & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurrentRowItem.Year & "'"
            sbegSQL = sbegSQL & vbNewLine & " and (k.gsdm='' or k.gsdm='_')"
            sbegSQL = sbegSQL & vbNewLine & " and y.kmdm like rtrim(k.kmdm) + '%'"
            ' kmjf<m> and kmdf<m> appear unaggregated in the select list, so they must also be in
            ' the GROUP BY for SQL Server to accept the query.
            sbegSQL = sbegSQL & vbNewLine & " group by k.kmdm,k.yefx"
            sbegSQL = sbegSQL & vbNewLine & " , y.kmjf" & m & " , y.kmdf" & m

            sbegSQL = sbegSQL & vbNewLine & vbNewLine & " Union All" & vbNewLine
            sbegSQL = sbegSQL & vbNewLine & " SELECT k.kmdm"
            ' As in TransferBalance, positional UNION ALL puts this part's figures into fQty, jfsl
            ' and dfsl, which keeps quantities apart from amounts.
            sbegSQL = sbegSQL & vbNewLine & ",0 fAmt"
            sbegSQL = sbegSQL & vbNewLine & ",sum(y.kmncj - y.kmncd "
            For i = 1 To m - 1
                sbegSQL = sbegSQL & vbNewLine & " + y.kmjf" & i & " - y.kmdf" & i
            Next
            sbegSQL = sbegSQL & vbNewLine & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sbegSQL = sbegSQL & vbNewLine & ",0 as jf"
            sbegSQL = sbegSQL & vbNewLine & ",0 as df"
            sbegSQL = sbegSQL & vbNewLine & ",y.kmjf" & m & " as jfsl"
            sbegSQL = sbegSQL & vbNewLine & ",y.kmdf" & m & " as dfsl"
            sbegSQL = sbegSQL & vbNewLine & " FROM " & fn_TbName("GL_Kmxx k")
            sbegSQL = sbegSQL & vbNewLine & "," & fn_TbName("GL_kmye y")
            sbegSQL = sbegSQL & vbNewLine & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" & CurrentRowItem.Year & "'"
            sbegSQL = sbegSQL & vbNewLine & " and (k.gsdm='' or k.gsdm='_')"
            sbegSQL = sbegSQL & vbNewLine & " and y.kmdm like rtrim(k.kmdm) + '%'"
            sbegSQL = sbegSQL & vbNewLine & " group by k.kmdm,k.yefx"
            sbegSQL = sbegSQL & vbNewLine & " , y.kmjf" & m & " , y.kmdf" & m

            sbegSQL = sbegSQL & vbNewLine & ") a"
            sbegSQL = sbegSQL & vbNewLine & " group by kmdm "
            sbegSQL = sbegSQL & vbNewLine & " order by 1,2"

            ' A failing period stops the loop and returns False, so later periods are not sent.
            If m = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(sbegSQL) Then Return False
            Else
                If Not CurrentTransfer.TranData(sbegSQL, True) Then Return False
            End If
        Next

        ' True is returned only when TranData succeeds for every period.
        Return True
    End Function

    ''' <summary>
    ''' Exports voucher lines joined to their headers for the selected year and period range, one
    ''' row per line, ordered by date, voucher number and line number. The voucher number pzh is
    ''' split into a group from its first four characters and a number from the rest. Lines whose
    ''' amount and quantity are both zero are dropped.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim szSQL As String = ""

        szSQL = "SELECT NULL" & AppendColName("Flag")
        szSQL = szSQL & vbNewLine & "," & fn_ToDate("m.pzrq") & AppendColName("MakeDate")
        szSQL = szSQL & vbNewLine & ",right(m.kjqj,2)" & AppendColName("IntPeriod")
        szSQL = szSQL & vbNewLine & ",rtrim(left(m.pzh,4))" & AppendColName("VchGroup")
        ' Example: pzh 'JZ  0012' gives group 'JZ' after rtrim and number '0012'.
        szSQL = szSQL & vbNewLine & ",ltrim(right(m.pzh,Len(m.pzh)-4))" & AppendColName("GroupNum")
        szSQL = szSQL & vbNewLine & ",m.fjzs" & AppendColName("AttachmentCount")
        szSQL = szSQL & vbNewLine & ",b.kmdm" & AppendColName("AcctCode")
        szSQL = szSQL & vbNewLine & ",b.bmdm" & AppendColName("ProjCode1")
        szSQL = szSQL & vbNewLine & ",b.xmdm" & AppendColName("ProjCode2")
        szSQL = szSQL & vbNewLine & ",b.zydm" & AppendColName("ProjCode3")
        szSQL = szSQL & vbNewLine & ",b.wldm" & AppendColName("ProjCode4")
        szSQL = szSQL & vbNewLine & ",b.fzdm4" & AppendColName("ProjCode5")
        szSQL = szSQL & vbNewLine & ",b.fzdm5" & AppendColName("ProjCode6")
        ' fzdm6 to fzdm10 follow without names and are passed on by position.
        szSQL = szSQL & vbNewLine & ",b.fzdm6"
        szSQL = szSQL & vbNewLine & ",b.fzdm7"
        szSQL = szSQL & vbNewLine & ",b.fzdm8"
        szSQL = szSQL & vbNewLine & ",b.fzdm9"
        szSQL = szSQL & vbNewLine & ",b.fzdm10"
        szSQL = szSQL & vbNewLine & ",b.zy" & AppendColName("Summary")
        ' jdbz decides the side. The first literal sends je and sl to the debit columns and the
        ' second sends them to the credit columns; a line with any other jdbz gets 0 on both
        ' sides.
        szSQL = szSQL & vbNewLine & ",case when b.jdbz='借' then b.je else 0 end" & AppendColName("DebitBal")
        szSQL = szSQL & vbNewLine & ",case when b.jdbz='贷' then b.je else 0 end" & AppendColName("CreditBal")
        szSQL = szSQL & vbNewLine & ",case when b.jdbz='借' then b.sl else 0 end" & AppendColName("DebitQty")
        szSQL = szSQL & vbNewLine & ",case when b.jdbz='贷' then b.sl else 0 end" & AppendColName("CreditQty")
        szSQL = szSQL & vbNewLine & ",m.sr" & AppendColName("MakeUser")
        szSQL = szSQL & vbNewLine & " From " & fn_TbName("GL_Pzml m")
        szSQL = szSQL & vbNewLine & "," & fn_TbName("GL_Pznr b")
        szSQL = szSQL & vbNewLine & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        szSQL = szSQL & vbNewLine & " and (m.gsdm='' or m.gsdm='_' or m.gsdm='" & m_PK_Corp & "')"
        ' Periods are compared as text. Year 2021 with periods 1 to 3 gives kjqj between '202101'
        ' and '202103', which orders correctly because both parts are zero-padded to a fixed
        ' width.
        szSQL = szSQL & vbNewLine & " and (m.kjqj between '" & Format$(CurrentRowItem.Year, "0000") & Format$(CurrentRowItem.BegPeriod, "00") & "' and '" & Format$(CurrentRowItem.Year, "0000") & Format$(CurrentRowItem.EndPeriod, "00") & "') "
        szSQL = szSQL & vbNewLine & " and (b.je <> 0 or b.sl <> 0)"
        szSQL = szSQL & vbNewLine & " and m.zt <> 0 "
        If fn_Check(fn_TbName("GL_Pzml"), "zt") Then
            szSQL = szSQL & vbNewLine & " and m.zt <> 0 "
        End If
        szSQL = szSQL & vbNewLine & " order by m.pzrq,m.pzh,b.flh"

        Return CurrentTransfer.TranData(szSQL)
    End Function

    ''' <summary>
    ''' Builds a SQL expression that turns an eight-character yyyymmdd text field into yyyy-mm-dd,
    ''' so '20210315' becomes '2021-03-15'. It only rearranges characters, so text in any other
    ''' layout is rearranged but not converted.
    ''' </summary>
    Private Function fn_ToDate(ByVal sField As String) As String
        fn_ToDate = "left(" & sField & ",4) +'-' + " & _
                    "substring(" & sField & ",5,2) + '-' + " & _
                    "substring(" & sField & ",7,2)"
    End Function

    ''' <summary>
    ''' Passes an empty query string to TranData, and no source table is read here. The remaining IC
    ''' transfers and TransferWage below do the same.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim szSQL As String = ""

        szSQL = ""
        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim szSQL As String = ""

        Return CurrentTransfer.TranData(szSQL)
    End Function

    ''' <summary>
    ''' Returns fixed-asset categories with a prefix-based hierarchy. Parent is the largest other
    ''' category code that is a prefix, level counts the prefixes including the code itself, and
    ''' detail is 1 when no other code starts with this one. Example: codes 01 and 0102 give 0102
    ''' parent 01, level 2, detail 1, and 01 parent NULL, level 1, detail 0. Unlike the auxiliary
    ''' items, the codes are not trimmed before the prefix test.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim szSQL As String = ""

        szSQL = "select lbdm" & AppendColName("FACode")
        szSQL = szSQL & vbNewLine & ",lbmc" & AppendColName("FAName")
        szSQL = szSQL & vbNewLine & ",(select max(lbdm) "
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("FA_Gdlb")
        szSQL = szSQL & vbNewLine & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        szSQL = szSQL & vbNewLine & " and o.lbdm like lbdm+'%'"
        szSQL = szSQL & vbNewLine & " and lbdm <>o.lbdm)" & AppendColName("FAParent")
        szSQL = szSQL & vbNewLine & ",(select count(*) "
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("FA_Gdlb")
        szSQL = szSQL & vbNewLine & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        szSQL = szSQL & vbNewLine & " and o.lbdm like lbdm+'%')" & AppendColName("FALevel")
        szSQL = szSQL & vbNewLine & ",(select case when count(*) >1 then 0 else 1 end "
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("FA_Gdlb")
        szSQL = szSQL & vbNewLine & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        szSQL = szSQL & vbNewLine & " and lbdm like o.lbdm+'%')" & AppendColName("FAIsDetail")
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("FA_Gdlb o")
        szSQL = szSQL & vbNewLine & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        szSQL = szSQL & vbNewLine & " order by 1"

        Return CurrentTransfer.TranData(szSQL)
    End Function

    ''' <summary>
    ''' Exports asset cards joined to their depreciation method, whose name is sent as FADeprMethod.
    ''' Useful life yjnx is multiplied by 12, so 5 becomes 60, and ksrq goes through fn_ToDate. The
    ''' join also requires the card and the method to share gsdm.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim szSQL As String = ""

        szSQL = "select c.lbdm" & AppendColName("FACate")
        szSQL = szSQL & vbNewLine & ",c.kpbh" & AppendColName("FACardNO")
        szSQL = szSQL & vbNewLine & ",c.gddm" & AppendColName("FACode")
        szSQL = szSQL & vbNewLine & ",c.gdmc" & AppendColName("FAName")
        szSQL = szSQL & vbNewLine & ",c.gdgg" & AppendColName("FAModel")
        szSQL = szSQL & vbNewLine & ",''" & AppendColName("FAUnit")
        szSQL = szSQL & vbNewLine & ",c.gdsl" & AppendColName("FAQty")
        szSQL = szSQL & vbNewLine & "," & fn_ToDate("c.ksrq") & AppendColName("FADate")
        szSQL = szSQL & vbNewLine & ",z.zjffmc " & AppendColName("FADeprMethod")
        szSQL = szSQL & vbNewLine & ",c.yjnx*12" & AppendColName("FAYear")
        szSQL = szSQL & vbNewLine & ",c.yz" & AppendColName("FAOrgValue")
        szSQL = szSQL & vbNewLine & ",c.ljzj" & AppendColName("FASumDepr")
        szSQL = szSQL & vbNewLine & ",c.jczl" & AppendColName("FARate")
        szSQL = szSQL & vbNewLine & " from " & fn_TbName("FA_kp c")
        szSQL = szSQL & vbNewLine & "," & fn_TbName("FA_Zjff z")
        szSQL = szSQL & vbNewLine & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        szSQL = szSQL & vbNewLine & " and (c.gsdm='' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"
        szSQL = szSQL & vbNewLine & " order by 1,2"

        Return CurrentTransfer.TranData(szSQL)
    End Function

    ''' <summary>
    ''' Sends one SELECT per period, joined with UNION ALL and ordered by period and card number.
    ''' The end period is capped at 12, and the rate and amount columns are chosen by a two-digit
    ''' period number. A card appears for a period only when its depreciation in that period is
    ''' nonzero. FADate is the jsrq of that period number in PubKjqj for the year.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim i As Integer
        Dim iEnd As Integer = CurrentRowItem.EndPeriod

        Dim szSQL As String = ""

        szSQL = ""
        If iEnd > 12 Then
            iEnd = 12
        End If
        For i = CurrentRowItem.BegPeriod To iEnd
            ' UNION ALL is placed only between parts, so nothing comes before the first SELECT.
            If szSQL <> "" Then
                szSQL = szSQL & vbNewLine & vbNewLine & " union all"
            End If
            szSQL = szSQL & vbNewLine & " select " & i & AppendColName("FAPeriod")
            szSQL = szSQL & vbNewLine & ",(select " & fn_ToDate("jsrq")
            szSQL = szSQL & vbNewLine & " from " & fn_TbName("PubKjqj")
            szSQL = szSQL & vbNewLine & " where kjnd ='" & CurrentRowItem.Year & "'"
            szSQL = szSQL & vbNewLine & " and kjqjxh =" & i
            szSQL = szSQL & vbNewLine & ")" & AppendColName("FADate")
            szSQL = szSQL & vbNewLine & ",k.kpbh" & AppendColName("FACardNo")
            szSQL = szSQL & vbNewLine & ",k.yz" & AppendColName("FABegOrgValue")
            ' Format$ pads the period to two digits, so period 7 reads ZJL07 and ZJ07. Example:
            ' BegPeriod 11 and EndPeriod 13 give two parts, for periods 11 and 12.
            szSQL = szSQL & vbNewLine & ",z.ZJL" & Format$(i, "00") & AppendColName("FACurRate")
            szSQL = szSQL & vbNewLine & ",z.ZJ" & Format$(i, "00") & AppendColName("FACurDepr")
            szSQL = szSQL & vbNewLine & ",''" & AppendColName("FAGroup")
            szSQL = szSQL & vbNewLine & ",''" & AppendColName("FAGroupNum")
            szSQL = szSQL & vbNewLine & " from " & fn_TbName("FA_Zjfp z")
            szSQL = szSQL & vbNewLine & "," & fn_TbName("FA_kp k")
            szSQL = szSQL & vbNewLine & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            szSQL = szSQL & vbNewLine & " and (z.gsdm='' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"
            szSQL = szSQL & vbNewLine & " and z.kjnd='" & CurrentRowItem.Year & "'"
            szSQL = szSQL & vbNewLine & " and z.zj" & Format$(i, "00") & " <> 0 "
        Next
        szSQL = szSQL & vbNewLine & vbNewLine & " order by 1,3"

        Return CurrentTransfer.TranData(szSQL)

    End Function
End Class
