' Extracts general-ledger and fixed-asset data from an Oracle-hosted accounting database through
' the Std.LibFinCollect framework. Each Transfer method builds one SQL string and hands it to
' CurrentTransfer.TranData. Account discovery starts in GetAccounts, which stores each account's
' database name in ExpPara("mDBName"). fn_TbName reads that value from CurrentRowItem to
' schema-qualify every table, so CurrentRowItem must already be set before any query is built.
' TransferDefine sets ExpPara("iMaxProjectCount"), and TransferBalance reads it later to decide
' how many blank project-code columns to pad. CurrentMainConfig.MainConn is shared and re-pointed
' at different databases as queries run.
Imports Core
Imports Std

Public Class UFR9_Orcl95 : Inherits Std.LibFinCollect
    Protected Overrides Sub Initial()
        ' The database type set here is what later gets passed to SQLOperator.GetSQLLength. The
        ' hand-written SQL in this class also uses Oracle forms such as || and substr.
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle
        ' Each checker pairs a numeric code with a table name, or with an empty string. They are
        ' grouped into GL, IC, FA and wage lists. A code may appear several times with different
        ' tables, as 105 and 108 do here.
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
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubBmxx"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "gl_xmzl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubZYXX"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubKszl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pzml"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pznr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Kmxx"))

        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
        CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_kp"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_Zjff"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "FA_Gdlb"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "PubKjqj"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_Zjfp"))
        CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_kp"))
        CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
    End Sub



    ''' <summary>
    ''' Only tries auto-detection when no search parameter was supplied. It returns True only if the
    ''' current user's registry key holds a non-empty ServerName. In that case the server and user
    ''' name are copied into the connection parameters; otherwise the result stays False.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim re As Boolean
        Dim dataSource As String
        If CurrentSearchResult.Parameter = "" Then
            dataSource = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")

            If dataSource <> "" Then
                CurrentMainConfig.ConnectParamter.Server = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
                CurrentMainConfig.ConnectParamter.User = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
                re = True
            Else
                dataSource = CurrentSearchResult.Parameter
            End If
        End If
        Return re
    End Function

    ''' <summary>
    ''' Always returns a list and never Nothing. The list has one entry, labelled with the fixed
    ''' display string and carrying the registry server name, when that name is non-empty; otherwise
    ''' it is empty.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim re As List(Of SearchParameter) = Nothing
        Dim res As New List(Of SearchParameter)
        Dim DatasourceName As String = Core.RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")

        If DatasourceName <> "" Then
            Dim s As String = "安易2000ERP"
            res.Add(New SearchParameter(s, DatasourceName))
        End If
        re = res
        Return re
    End Function
    ''' <summary>
    ''' Prefixes a table with the current account's database name and appends an optional alias. For
    ''' example, mDBName "ZT1" with sTable "GL_Kmxx k" gives "ZT1.GL_Kmxx k". Callers also pass the
    ''' alias inside sTable, which is why only leading and trailing spaces are trimmed.
    ''' </summary>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        Dim str As String
        str = CurrentRowItem.ExpPara("mDBName") & "." & Trim(sTable)
        If sAliasName <> "" Then
            str = str & " " & sAliasName
        End If
        Return str
    End Function

    ''' <summary>
    ''' Returns "" at once for an empty database name. Otherwise it re-points the shared MainConn at
    ''' that database as a side effect, then reads ZTMC from its GL_ZTCS table through GetSQLValues.
    ''' </summary>
    Private Function xGetCompanyName(ByVal sDBName As String) As String
        Dim re As String
        re = ""
        Dim sSQL As String
        '读方案信息
        If sDBName = "" Then
            Return re
        End If
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Common.FormatValue(sDBName))

        sSQL = "select ZTMC from " & sDBName & ".GL_ZTCS"
        re = GetSQLValues(sSQL)
        Return re
    End Function
    Private Function GetSQLValues(ByVal sSQL As String) As String
        Dim re As String
        re = ""
        ' Uses whatever the shared connection currently points at. DBNull and values that format
        ' to an empty string both come back as "".
        CurrentMainConfig.MainConn.CommandText = sSQL
        '读方案信息
        Dim sValue As String
        If CurrentMainConfig.MainConn.GetValue() Is DBNull.Value Then
            Return re
        End If
        sValue = Common.FormatValue(CurrentMainConfig.MainConn.GetValue.ToString)
        If sValue <> "" Then
            re = sValue
        End If
        Return re
    End Function

    ''' <summary>
    ''' Builds one FinRowItem per accounting set. Each item gets a code, a name, the database name
    ''' under "mDBName", a display string under "CompanyName", and a connection bound to that
    ''' database.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim res As List(Of FinRowItem) = Nothing
        Dim cSQL As String = ""
        Dim reLst As New List(Of FinRowItem)
        ' The account list is read from the anyisys schema, so the shared connection is switched
        ' there before the query runs.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Common.FormatValue("anyisys"))
        Dim d As DataTable
        Dim r As FinRowItem
        If Me.AccountLoadCate = StdEnum.LoadCate.ByAccount Then
            cSQL = "SELECT zth"
            ' Column 1 joins zth and ztmc with '|'. GetCompanyName later depends on that
            ' separator.
            cSQL += ControlChars.NewLine & ",rtrim(zth||'|'||ztmc)"
            cSQL += ControlChars.NewLine & ",rtrim(ztmc) "
            cSQL += ControlChars.NewLine & ",rtrim(dbname)"
            cSQL += ControlChars.NewLine & " FROM  anyisys.AnyiGL"
            cSQL += ControlChars.NewLine & " ORDER BY 1"
            CurrentMainConfig.MainConn.CommandText = cSQL
            d = CurrentMainConfig.MainConn.GetDataTable()
            ' An empty result, whether from missing rows or from lack of rights, falls back to
            ' listing databases from master that contain GL_ZTCS.
            If Common.CheckEmpty(d) Then
                '无权限
                CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Common.FormatValue("master"))
                d = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")
            End If
        Else
            d = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")
        End If

        For iRow As Integer = 0 To d.Rows.Count - 1
            r = New FinRowItem
            r.Code = Common.FormatValue(d.Rows(iRow).Item(0))
            r.Name = Common.FormatValue(d.Rows(iRow).Item(2))

            ' Column positions differ by source. The AnyiGL query puts the database name in column
            ' 3, while the database listing uses column 2 as the database name.
            If Me.AccountLoadCate = StdEnum.LoadCate.ByAccount Then
                r.ExpPara.Add("mDBName", d.Rows(iRow).Item(3))
                r.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Common.FormatValue(d.Rows(iRow).Item(3)))
            Else
                r.ExpPara.Add("mDBName", d.Rows(iRow).Item(2))
                r.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Common.FormatValue(d.Rows(iRow).Item(2)))
            End If
            ' When the set's own GL_ZTCS name is non-empty, it is appended after another '|'. With
            ' ByAccount rows this gives "zth|ztmc|ZTMC"; otherwise only column 1 is kept.
            ' xGetCompanyName also moves MainConn to this account's database, so after the loop
            ' MainConn points at the last account's database.
            r.ExpPara.Add("CompanyName", IIf(xGetCompanyName(r.ExpPara("mDBName")) <> "", d.Rows(iRow).Item(1) & "|" & xGetCompanyName(r.ExpPara("mDBName")), d.Rows(iRow).Item(1)))
            r.ExpPara.Add("m_PK_Corp ", 0)
            r.ExpPara.Add("iMaxProjectCount ", 0)
            r.ExpPara.Add("vProj", 0)
            ' ItemConn is rebuilt from the stored mDBName, so the connection that ends up on the
            ' item always matches ExpPara("mDBName").
            r.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, Common.FormatValue(r.ExpPara("mDBName")))
            reLst.Add(r)
        Next
        res = reLst
        Return res
    End Function

    ''' <summary>
    ''' Takes the second '|'-separated segment when a '|' is present, else the whole string,
    ''' trimmed. For example, "01|Alpha|Beta" gives "Alpha".
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Dim re As String = ""
        Dim mName As String
        mName = CurrentRowItem.ExpPara("CompanyName")
        re = If(InStr(mName, "|") <> 0, Trim(Split(mName, "|")(1)), Trim(mName))
        Return re
    End Function

    ''' <summary>
    ''' Reads the lowest and highest kjnd from PubKjqj and returns every year between them
    ''' inclusive. For example, min 2018 and max 2020 give 2018, 2019, 2020. It returns Nothing when
    ''' the query yields no rows.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim re As List(Of Integer) = Nothing
        Dim cSQL As String = "Select distinct min(kjnd),max(kjnd) "
        cSQL += ControlChars.NewLine & " from " & fn_TbName("PubKjqj")
        cSQL += ControlChars.NewLine & " order by 1"
        CurrentMainConfig.MainConn.CommandText = cSQL
        Dim d As DataTable = CurrentMainConfig.MainConn.GetDataTable()
        If Common.CheckEmpty(d) Then Return re
        Dim byear As Integer
        byear = CInt(Common.FormatValue(d.Rows(0).Item(0), Enums.iDataFormat.Int))
        Dim eyear As Integer
        eyear = CInt(Common.FormatValue(d.Rows(0).Item(1), Enums.iDataFormat.Int))

        Dim reLst As New List(Of Integer)

        For iyear As Integer = byear To eyear
            reLst.Add(iyear)
        Next

        re = reLst
        Return re
    End Function
    ''' <summary>
    ''' Lists kjqjxh values for CurrentRowItem.BegYear in ascending order. It returns Nothing when
    ''' that year has no rows.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim re As List(Of Integer) = Nothing
        Dim sSQL As String = "select kjqjxh"
        sSQL += ControlChars.NewLine & " from " & fn_TbName("PubKjqj")
        sSQL += ControlChars.NewLine & " where kjnd=" & CurrentRowItem.BegYear
        sSQL += ControlChars.NewLine & " order by 1"
        CurrentMainConfig.MainConn.CommandText = sSQL
        Dim d
        d = CurrentMainConfig.MainConn.GetDataTable()
        If Common.CheckEmpty(d) Then Return re
        Dim reLst As New List(Of Integer)
        For iRow As Integer = 0 To d.Rows.Count - 1
            reLst.Add(d.Rows(iRow).Item(0))
        Next
        re = reLst
        Return re
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' TransferBalance pads project-code columns from 3 up to this value. With 4, it adds two
        ' blank columns after ProjCode1 and ProjCode2.
        CurrentRowItem.ExpPara("iMaxProjectCount") = 4

        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim re As Boolean = False
        re = CurrentTransfer.TranData(GetPeriodSQL)
        Return re
    End Function

    ''' <summary>
    ''' Merges four code tables into one project list. Each source is tagged with a type code '0' to
    ''' '3' that matches TransferProjectType. All rows are flat: level 1, detail, with no parent.
    ''' Aliases appear only on the first SELECT because a UNION takes its column names from its
    ''' first branch. UNION also drops exact duplicate rows.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim re As Boolean
        Dim cSQL As String = ""
        cSQL = ""

        cSQL += ControlChars.NewLine & " SELECT '0'" + AppendColName("ProjTypeCode")
        cSQL += ControlChars.NewLine & ",BMDM" + AppendColName("ProjCode")
        cSQL += ControlChars.NewLine & ",BMMC" + AppendColName("ProjName")
        cSQL += ControlChars.NewLine & ",''" + AppendColName("ProjParentCode")
        cSQL += ControlChars.NewLine & ",1" + AppendColName("ProjLevel")
        cSQL += ControlChars.NewLine & ",1" + AppendColName("ProjIsDetail")
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("PubBmxx")
        ' Every GL query in this class limits gsdm to '', '_' or 'SY1'.
        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " union "

        cSQL += ControlChars.NewLine & " SELECT '1'"
        cSQL += ControlChars.NewLine & ",xmdm"
        cSQL += ControlChars.NewLine & ",xmmc"
        cSQL += ControlChars.NewLine & ",''"
        cSQL += ControlChars.NewLine & ",1"
        cSQL += ControlChars.NewLine & ",1"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_Xmzl")
        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " union "

        cSQL += ControlChars.NewLine & " SELECT '2'"
        cSQL += ControlChars.NewLine & ",zydm"
        cSQL += ControlChars.NewLine & ",zyxm"
        cSQL += ControlChars.NewLine & ",''"
        cSQL += ControlChars.NewLine & ",1"
        cSQL += ControlChars.NewLine & ",1"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("PubZyxx")
        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " union "

        cSQL += ControlChars.NewLine & " SELECT '3'"
        cSQL += ControlChars.NewLine & ",dwdm"
        cSQL += ControlChars.NewLine & ",dwmc"
        cSQL += ControlChars.NewLine & ",''"
        cSQL += ControlChars.NewLine & ",1"
        cSQL += ControlChars.NewLine & ",1"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("PubKszl")
        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " order by 1,2"

        re = CurrentTransfer.TranData(cSQL)
        Return re
    End Function

    ''' <summary>
    ''' Emits one row per type code '0' to '3', but only for source tables that have at least one
    ''' row matching the gsdm filter. TransferAccount's AcctProjTypeCode columns refer to these
    ''' codes.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim re As Boolean

        Dim cSQL As String = ""
        cSQL = "SELECT distinct '0'" + AppendColName("ProjTypeCode")
        cSQL += ControlChars.NewLine & ",'部门核算'" + AppendColName("ProjTypeName")
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("PubBmxx")
        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " union "

        cSQL += ControlChars.NewLine & " SELECT distinct '1'"
        cSQL += ControlChars.NewLine & ",'项目核算'"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("gl_xmzl")

        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " union "

        cSQL += ControlChars.NewLine & " SELECT distinct '2'"
        cSQL += ControlChars.NewLine & ",'个人核算'"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("PubZYXX")

        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " union "

        cSQL += ControlChars.NewLine & " SELECT distinct '3'"
        cSQL += ControlChars.NewLine & ",'往来单位'"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("PubKszl")
        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " ORDER BY 1"

        re = CurrentTransfer.TranData(cSQL)
        Return re
    End Function

    ''' <summary>
    ''' Reads the chart of accounts. AcctDC is 1 when yefx is 'J' and -1 otherwise. AcctProjCount is
    ''' the length of fzhs. Each AcctProjTypeCode column holds a digit from fzhs when present, else
    ''' NULL. For example, fzhs '02' gives count 2, TypeCode1 '0', TypeCode3 '2', and NULL for the
    ''' other two.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim re As Boolean
        Dim cSQL As String = ""

        cSQL = "SELECT kmdm" + AppendColName("AcctCode")
        cSQL += ControlChars.NewLine & ",kmmc" + AppendColName("AcctName")
        cSQL += ControlChars.NewLine & ",kmxz" + AppendColName("AcctCate")
        cSQL += ControlChars.NewLine & ",case when yefx= 'J' then 1 else -1 end" + AppendColName("AcctDC")
        cSQL += ControlChars.NewLine & "," & SQLOperator.GetSQLLength(CurrentMainConfig.DataBaseType, "fzhs") + AppendColName("AcctProjCount")
        cSQL += ControlChars.NewLine & ",case when fzhs like '%0%' then '0' else NULL end " + AppendColName("AcctProjTypeCode1")
        cSQL += ControlChars.NewLine & ",case when fzhs like '%1%' then '1' else NULL end " + AppendColName("AcctProjTypeCode2")
        cSQL += ControlChars.NewLine & ",case when fzhs like '%2%' then '2' else NULL end " + AppendColName("AcctProjTypeCode3")
        cSQL += ControlChars.NewLine & ",case when fzhs like '%3%' then '3' else NULL end " + AppendColName("AcctProjTypeCode4")

        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_Kmxx")
        cSQL += ControlChars.NewLine & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        cSQL += ControlChars.NewLine & " Order By kmdm"

        re = CurrentTransfer.TranData(cSQL)

        Return re
    End Function

    ''' <summary>
    ''' Opening balances at BegPeriod are built as four UNION ALL branches. Two come from GL_kmye at
    ''' account level with blank project codes, and two come from GL_fzye with fzdm1 and fzdm2. The
    ''' 'B' rows feed fAmt and the 'S' rows feed fQty. The outer query sums both per account and
    ''' code pair, so account-level and project-level rows stay separate groups.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim re As Boolean

        Dim cSQL As String = ""
        cSQL = "select fAcctCode" + AppendColName("AcctCode")
        cSQL += ControlChars.NewLine & ",fzdm1" + AppendColName("ProjCode1")
        cSQL += ControlChars.NewLine & ",fzdm2" + AppendColName("ProjCode2")
        ' Pads blank columns so the result has as many project-code slots as TransferDefine
        ' allowed. It adds nothing when iMaxProjectCount is below 3.
        For iProj As Object = 3 To CurrentRowItem.ExpPara("iMaxProjectCount")
            cSQL += ControlChars.NewLine & " ,''"
        Next

        cSQL += ControlChars.NewLine & ",sum(fAmt)" + AppendColName("BegBal")
        cSQL += ControlChars.NewLine & ",sum(fQty)" + AppendColName("BegQty")

        cSQL += ControlChars.NewLine & " from (" & ControlChars.NewLine
        '科目余额表：
        cSQL += ControlChars.NewLine & " SELECT k.kmdm fAcctCode"
        cSQL += ControlChars.NewLine & " ,'' fzdm1"
        cSQL += ControlChars.NewLine & " ,'' fzdm2"

        ' The year-opening difference plus each earlier period's movement gives the balance at the
        ' start of BegPeriod. For example, BegPeriod 3 expands to kmncj - kmncd + kmjf1 - kmdf1 +
        ' kmjf2 - kmdf2, and BegPeriod 1 leaves only the opening pair. The sign is then flipped
        ' for accounts whose yefx is not 'J'.
        cSQL += ControlChars.NewLine & ",(y.kmncj - y.kmncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            cSQL += ControlChars.NewLine & " + y.kmjf" & i & " - y.kmdf" & i
        Next
        cSQL += ControlChars.NewLine & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        cSQL += ControlChars.NewLine & ",0 fQty"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_Kmxx k")
        cSQL += ControlChars.NewLine & "," & fn_TbName("GL_kmye y")
        cSQL += ControlChars.NewLine & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurrentRowItem.Year & "'"
        cSQL += ControlChars.NewLine & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"

        cSQL += ControlChars.NewLine & ControlChars.NewLine & " Union All" & ControlChars.NewLine
        '数量金额
        cSQL += ControlChars.NewLine & " SELECT k.kmdm"
        cSQL += ControlChars.NewLine & " ,'' fzdm1"
        cSQL += ControlChars.NewLine & " ,'' fzdm2"
        ' Placeholder 0 in the fAmt position, because UNION ALL branches match by column position
        ' and not by name.
        cSQL += ControlChars.NewLine & ",0"
        cSQL += ControlChars.NewLine & ",(s.kmncj - s.kmncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            cSQL += ControlChars.NewLine & " + s.kmjf" & i & " - s.kmdf" & i
        Next
        cSQL += ControlChars.NewLine & " ) * (case when k.yefx='J' then 1 else -1 end)"

        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_Kmxx k")
        cSQL += ControlChars.NewLine & "," & fn_TbName("GL_kmye s")
        cSQL += ControlChars.NewLine & " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" & CurrentRowItem.Year & "'"
        cSQL += ControlChars.NewLine & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"


        cSQL += ControlChars.NewLine & ControlChars.NewLine & " Union All" & ControlChars.NewLine
        '个人辅助账余额表
        cSQL += ControlChars.NewLine & " SELECT k.kmdm "
        cSQL += ControlChars.NewLine & " ,w.fzdm1"
        cSQL += ControlChars.NewLine & " ,w.fzdm2"

        cSQL += ControlChars.NewLine & ",(w.ncj - w.ncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            cSQL += ControlChars.NewLine & " + w.yj" & i & " - w.yd" & i
        Next
        cSQL += ControlChars.NewLine & " ) * (case when k.yefx='J' then 1 else -1 end)"
        cSQL += ControlChars.NewLine & ",0"
        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_kmxx k")
        cSQL += ControlChars.NewLine & "," & fn_TbName("GL_fzye w")
        cSQL += ControlChars.NewLine & " where w.gsdm=k.gsdm"
        cSQL += ControlChars.NewLine & " and w.KMDM=k.KMDM and w.kjnd='" & CurrentRowItem.Year & "'"
        ' The balance type expected in GL_fzye is the first two characters of the account's fzhs
        ' followed by 'B'. For example, fzhs '02' matches yeblx '02B'. The branch after this uses
        ' 'S' in the same way.
        cSQL += ControlChars.NewLine & " and w.yeblx= substr(k.fzhs,1,2) ||'B'"
        cSQL += ControlChars.NewLine & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"

        cSQL += ControlChars.NewLine & ControlChars.NewLine & " Union All" & ControlChars.NewLine
        '个人辅助账余额表：
        cSQL += ControlChars.NewLine & " SELECT k.kmdm "
        cSQL += ControlChars.NewLine & " ,s.fzdm1"
        cSQL += ControlChars.NewLine & " ,s.fzdm2"
        cSQL += ControlChars.NewLine & ",0"
        cSQL += ControlChars.NewLine & ",(s.ncj - s.ncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            cSQL += ControlChars.NewLine & " + s.yj" & i & " - s.yd" & i
        Next
        cSQL += ControlChars.NewLine & " ) * (case when k.yefx='J' then 1 else -1 end)"

        cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_kmxx k")
        cSQL += ControlChars.NewLine & "," & fn_TbName("GL_fzye s")
        cSQL += ControlChars.NewLine & " where s.gsdm=k.gsdm"
        cSQL += ControlChars.NewLine & " and s.KMDM=k.KMDM and s.kjnd='" & CurrentRowItem.Year & "'"
        cSQL += ControlChars.NewLine & " and s.yeblx=substr(k.fzhs,1,2) ||'S'"
        cSQL += ControlChars.NewLine & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
        cSQL += ControlChars.NewLine & ControlChars.NewLine & " ) a"

        cSQL += ControlChars.NewLine & " group by fAcctCode,fzdm1,fzdm2"
        cSQL += ControlChars.NewLine & " order by 1,2,3"

        re = CurrentTransfer.TranData(cSQL)
        Return re
    End Function
    ''' <summary>
    ''' Runs one query per period from BegPeriod to EndPeriod. Each query gives per-account opening
    ''' amount and quantity at that period plus that period's debit and credit. Amounts come from
    ''' 'B' rows and quantities from 'S' rows.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim re As Boolean = False
        Dim cSQL As String = ""
        For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            cSQL = "select kmdm" + AppendColName("Code")
            cSQL += ControlChars.NewLine & "," & iPeriod & AppendColName("IntPeriod")
            cSQL += ControlChars.NewLine & ",sum(fAmt)" + AppendColName("BegBal")
            cSQL += ControlChars.NewLine & ",sum(fQty)" + AppendColName("BegQty")
            cSQL += ControlChars.NewLine & ",sum(jf)" + AppendColName("DebitBal")
            cSQL += ControlChars.NewLine & ",sum(df)" + AppendColName("CreditBal")
            cSQL += ControlChars.NewLine & ",sum(jfsl)" + AppendColName("DebitQty")
            cSQL += ControlChars.NewLine & ",sum(dfsl)" + AppendColName("CreditQty")
            cSQL += ControlChars.NewLine & " from ("
            cSQL += ControlChars.NewLine & ControlChars.NewLine

            '科目余额表
            cSQL += ControlChars.NewLine & " SELECT k.kmdm"
            cSQL += ControlChars.NewLine & ",sum(y.kmncj - y.kmncd "
            ' Same running opening as TransferBalance, rebuilt for each period. For example,
            ' iPeriod 2 adds kmjf1 - kmdf1, and kmjf2 / kmdf2 become that period's movement.
            For i As Integer = 1 To iPeriod - 1
                cSQL += ControlChars.NewLine & " + y.kmjf" & i & " - y.kmdf" & i
            Next
            cSQL += ControlChars.NewLine & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            cSQL += ControlChars.NewLine & ",0 fQty"
            cSQL += ControlChars.NewLine & ",sum(y.kmjf" & iPeriod & ") as jf"
            cSQL += ControlChars.NewLine & ",sum(y.kmdf" & iPeriod & ") as df"
            cSQL += ControlChars.NewLine & ",0 as jfsl"
            cSQL += ControlChars.NewLine & ",0 as dfsl"
            cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_Kmxx k")
            cSQL += ControlChars.NewLine & "," & fn_TbName("GL_kmye y")
            cSQL += ControlChars.NewLine & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurrentRowItem.Year & "'"
            cSQL += ControlChars.NewLine & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
            cSQL += ControlChars.NewLine & " and y.kmdm like rtrim(k.kmdm) || '%'"
            cSQL += ControlChars.NewLine & " group by k.kmdm,k.yefx"

            cSQL += ControlChars.NewLine & ControlChars.NewLine & " Union All" & ControlChars.NewLine

            '数量金额
            cSQL += ControlChars.NewLine & " SELECT k.kmdm"
            cSQL += ControlChars.NewLine & ",0 fAmt"
            cSQL += ControlChars.NewLine & ",sum(y.kmncj - y.kmncd "
            For i As Integer = 1 To iPeriod - 1
                cSQL += ControlChars.NewLine & " + y.kmjf" & i & " - y.kmdf" & i
            Next
            cSQL += ControlChars.NewLine & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            cSQL += ControlChars.NewLine & ",0 as jf"
            cSQL += ControlChars.NewLine & ",0 as df"
            cSQL += ControlChars.NewLine & ",sum(y.kmjf" & iPeriod & ") as jfsl"
            cSQL += ControlChars.NewLine & ",sum(y.kmdf" & iPeriod & ") as dfsl"

            cSQL += ControlChars.NewLine & " FROM " & fn_TbName("GL_Kmxx k")
            cSQL += ControlChars.NewLine & "," & fn_TbName("GL_kmye y")
            cSQL += ControlChars.NewLine & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" & CurrentRowItem.Year & "'"
            cSQL += ControlChars.NewLine & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
            cSQL += ControlChars.NewLine & " and y.kmdm like rtrim(k.kmdm) || '%'"
            cSQL += ControlChars.NewLine & " group by k.kmdm,k.yefx"

            cSQL += ControlChars.NewLine & ") a"
            cSQL += ControlChars.NewLine & " group by kmdm "
            cSQL += ControlChars.NewLine & " order by 1,2"

            ' The first period is sent without the extra flag, and later periods pass True. VB's
            ' And evaluates both sides, so every period is still sent after a failure, and the
            ' result is True only if all calls succeeded.
            If iPeriod = CurrentRowItem.BegPeriod Then
                '覆盖
                re = CurrentTransfer.TranData(cSQL)
            Else
                re = CurrentTransfer.TranData(cSQL, True) And re
            End If
        Next
        Return re
    End Function

    ''' <summary>
    ''' Builds SQL that inserts hyphens into an 8-character text value: characters 1-4, 5-6 and 7-8.
    ''' For example, 'ABCDEFGH' gives 'ABCD-EF-GH'.
    ''' </summary>
    Private Function fn_ToDate(ByVal sField As String) As String
        Return "substr(" & sField & ",1,4) || '-' || substr(" & sField & ",5,2) || '-' || substr(" & sField & ",7,2)"
    End Function
    ''' <summary>
    ''' One row per voucher line, joining header, lines and the account table. Headers with zt = 0
    ''' are excluded, and so are lines whose je and sl are both 0. Output is ordered by pzrq, pzh
    ''' and flh.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim re As Boolean
        Dim cSQL As String = ""
        cSQL = "SELECT NULL" + AppendColName("Flag")
        cSQL += ControlChars.NewLine & "," & fn_ToDate("m.pzrq") + AppendColName("MakeDate")
        ' Characters 5-6 of kjqj are taken as the period number, matching the yyyy plus two-digit
        ' period form used in the filter below.
        cSQL += ControlChars.NewLine & ",substr(m.kjqj,5,2)" + AppendColName("IntPeriod")
        ' pzh is split at a fixed width: the first four characters, trimmed, form VchGroup, and
        ' the remainder forms GroupNum.
        cSQL += ControlChars.NewLine & ",trim(substr(m.pzh,1,4))" + AppendColName("VchGroup")
        cSQL += ControlChars.NewLine & ",trim(substr(m.pzh,5))" + AppendColName("GroupNum")

        cSQL += ControlChars.NewLine & ",m.fjzs" + AppendColName("AttachmentCount")
        cSQL += ControlChars.NewLine & ",b.kmdm" + AppendColName("AcctCode")
        ' These three columns carry no alias, so the transfer must take them by position. wldm is
        ' only kept when fzhs contains the digit tested; otherwise the column is ''.
        cSQL += ControlChars.NewLine & ",case when k.fzhs like '%3%' then b.wldm else '' end"
        cSQL += ControlChars.NewLine & ",b.bmdm"
        cSQL += ControlChars.NewLine & ",case when k.fzhs like '%2%' then b.wldm else '' end"
        cSQL += ControlChars.NewLine & ",b.xmdm" + AppendColName("ProjCode1")
        '辅助核算
        cSQL += ControlChars.NewLine & ",b.zy" + AppendColName("Summary")
        ' b.jdbz selects the side: one literal routes je and sl into the debit columns, the other
        ' into the credit columns, and any other value gives 0 on both.
        cSQL += ControlChars.NewLine & ",case when b.jdbz='借' then b.je else 0 end" + AppendColName("DebitBal")
        cSQL += ControlChars.NewLine & ",case when b.jdbz='贷' then b.je else 0 end" + AppendColName("CreditBal")
        cSQL += ControlChars.NewLine & ",case when b.jdbz='借' then b.sl else 0 end" + AppendColName("DebitQty")
        cSQL += ControlChars.NewLine & ",case when b.jdbz='贷' then b.sl else 0 end" + AppendColName("CreditQty")
        cSQL += ControlChars.NewLine & ",m.sr" + AppendColName("MakeUser")

        cSQL += ControlChars.NewLine & " From " & fn_TbName("GL_Pzml m")
        cSQL += ControlChars.NewLine & "," & fn_TbName("GL_Pznr b")
        cSQL += ControlChars.NewLine & "," & fn_TbName("GL_Kmxx k")
        cSQL += ControlChars.NewLine & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        cSQL += ControlChars.NewLine & " and k.gsdm=m.gsdm and k.kmdm=b.kmdm "
        cSQL += ControlChars.NewLine & " and (m.gsdm='' or m.gsdm='_' or m.gsdm='SY1') "
        ' Period bounds are compared as text built from four-digit year plus two-digit period. For
        ' example, Year 2010 with periods 1 to 3 gives between '201001' and '201003'.
        cSQL += ControlChars.NewLine & " and (m.kjqj between '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.EndPeriod, "00") & "') "
        cSQL += ControlChars.NewLine & " and (b.je <> 0 or b.sl <> 0)"
        cSQL += ControlChars.NewLine & " and m.zt <> 0 "
        cSQL += ControlChars.NewLine & " order by m.pzrq,m.pzh,b.flh"
        re = CurrentTransfer.TranData(cSQL)
        Return re
    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sql As String
        sql = ""
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)

    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)

    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sql As String
        sql = ""
        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Flat category list: every category is level 1 and detail with no parent. Only rows with gsdm
    ''' exactly '' are read here.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sql As String
        sql = "select lbdm" + AppendColName("FACode")
        sql += ControlChars.NewLine & ",lbmc" + AppendColName("FAName")
        sql += ControlChars.NewLine & ",''" + AppendColName("FAParent")
        sql += ControlChars.NewLine & ",1" + AppendColName("FALevel")
        sql += ControlChars.NewLine & ",1" + AppendColName("FAIsDetail")
        sql += ControlChars.NewLine & " from " & fn_TbName("FA_Gdlb")
        sql += ControlChars.NewLine & " where gsdm=''"
        sql += ControlChars.NewLine & " order by 1"

        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Inner join to FA_Zjff on the depreciation-method code and gsdm, so a card is returned only
    ''' when its method row exists. FAYear is yjnx multiplied by 12.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim cSQL As String = ""
        cSQL = "select c.lbdm" + AppendColName("FACate")
        cSQL += ControlChars.NewLine & ",c.kpbh" + AppendColName("FACardNO")
        cSQL += ControlChars.NewLine & ",c.gddm" + AppendColName("FACode")
        cSQL += ControlChars.NewLine & ",c.gdmc" + AppendColName("FAName")
        cSQL += ControlChars.NewLine & ",c.gdgg" + AppendColName("FAModel")
        cSQL += ControlChars.NewLine & ",''" + AppendColName("FAUnit")
        cSQL += ControlChars.NewLine & ",c.gdsl" + AppendColName("FAQty")
        cSQL += ControlChars.NewLine & "," & fn_ToDate("c.ksrq") + AppendColName("FADate")
        cSQL += ControlChars.NewLine & ",z.zjffmc " + AppendColName("FADeprMethod")
        cSQL += ControlChars.NewLine & ",c.yjnx*12" + AppendColName("FAYear")
        cSQL += ControlChars.NewLine & ",c.yz" + AppendColName("FAOrgValue")
        cSQL += ControlChars.NewLine & ",c.ljzj" + AppendColName("FASumDepr")
        cSQL += ControlChars.NewLine & ",c.jczl" + AppendColName("FARate")

        cSQL += ControlChars.NewLine & " from " & fn_TbName("FA_kp c")
        cSQL += ControlChars.NewLine & "," & fn_TbName("FA_Zjff z")
        cSQL += ControlChars.NewLine & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        cSQL += ControlChars.NewLine & " and c.gsdm='' "
        cSQL += ControlChars.NewLine & " order by 1,2"
        Return CurrentTransfer.TranData(cSQL)
    End Function

    ''' <summary>
    ''' Emits one UNION ALL block per period from BegPeriod up to EndPeriod, capped at 12. Each
    ''' block reads that period's pair of columns from FA_Zjfp, for example ZJL03 and ZJ03 for
    ''' period 3. Only cards with non-zero depreciation in the period are included.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim cSQL As String = ""
        Dim iEnd As Integer
        iEnd = 0
        cSQL = ""

        If CurrentRowItem.EndPeriod > 12 Then
            iEnd = 12
        Else
            iEnd = CurrentRowItem.EndPeriod
        End If
        For iPeriod As Integer = CurrentRowItem.BegPeriod To iEnd
            ' The separator is added before every block except the first, so the query never
            ' starts with UNION ALL.
            If Not cSQL = "" Then
                cSQL += ControlChars.NewLine & ControlChars.NewLine & " union all"
            End If
            cSQL += ControlChars.NewLine & " select " & iPeriod & AppendColName("FAPeriod")
            ' FADate is the jsrq of the matching kjnd and kjqjxh row in PubKjqj, reformatted by
            ' fn_ToDate.
            cSQL += ControlChars.NewLine & ",(select " & fn_ToDate("jsrq")
            cSQL += ControlChars.NewLine & " from " & fn_TbName("PubKjqj")
            cSQL += ControlChars.NewLine & " where kjnd ='" & CurrentRowItem.Year & "'"
            cSQL += ControlChars.NewLine & " and kjqjxh =" & iPeriod
            cSQL += ControlChars.NewLine & ")" + AppendColName("FADate")
            cSQL += ControlChars.NewLine & ",k.kpbh" + AppendColName("FACardNo")
            cSQL += ControlChars.NewLine & ",k.yz" + AppendColName("FABegOrgValue")
            cSQL += ControlChars.NewLine & ",z.ZJL" & Format(iPeriod, "00") + AppendColName("FACurRate")
            cSQL += ControlChars.NewLine & ",z.ZJ" & Format(iPeriod, "00") + AppendColName("FACurDepr")
            cSQL += ControlChars.NewLine & ",''" + AppendColName("FAGroup")
            cSQL += ControlChars.NewLine & ",''" + AppendColName("FAGroupNum")
            cSQL += ControlChars.NewLine & " from " & fn_TbName("FA_Zjfp z")
            cSQL += ControlChars.NewLine & "," & fn_TbName("FA_kp k")
            cSQL += ControlChars.NewLine & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            cSQL += ControlChars.NewLine & " and z.gsdm='' "
            cSQL += ControlChars.NewLine & " and z.zj" & Format(iPeriod, "00") & " <> 0 "

        Next
        ' A single ORDER BY at the end sorts the whole union by period and then card number.
        cSQL += ControlChars.NewLine & ControlChars.NewLine & " order by 1,3"
        Return CurrentTransfer.TranData(cSQL)
    End Function
End Class
