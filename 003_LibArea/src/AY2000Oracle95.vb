' Reads general-ledger and fixed-asset data from an Oracle-hosted accounting database and hands
' it, as SQL text, to the base class's transfer service. Initial sets the database type and
' registers the checks; InstallResults and AutoGet locate the server from the registry;
' GetAccounts lists the account sets, and each one stores its schema name in ExpPara("dbname").
' fn_TbName prefixes every table with that schema, so every query method needs CurrentRowItem set
' first. Each Transfer method builds a SELECT whose aliases come from AppendColName and passes it
' to CurrentTransfer.TranData. TransferProjectType sets iMaxProjectCount, and TransferBalance
' reads it, so TransferProjectType must run first.
Imports System.Collections.Generic
Imports Core
Imports Core.Enums
Imports Objects
''' <summary>
''' 安易2000Oracle
''' </summary>
''' <remarks></remarks>
Public Class AY2000Oracle95
    Inherits Std.LibFinCollect
    '最多设置项目核算长度数
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Registers the checks the base class runs for this source. Each Std.Checker pairs a numeric
    ''' check code with a table name, and the general-ledger and fixed-asset checks go into separate
    ''' lists in the order they are added. One voucher check is given an empty table name.
    ''' </summary>
    Protected Overrides Sub Initial()
        ' Selects Oracle as the provider type, so SQL helpers such as GetSQLLength produce Oracle
        ' syntax.
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle
        '总帐
        '科目 (先检查科目是否有重复,GL_Kmxx.Kmdm468不重复
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "GL_Kmxx"))
        '--------------------------------------------------------------------
        '科目检查(多条件)
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GL_Kmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GL_kmye"))
        '--------------------------------------------------------------------
        '科目余额,科目+期初+累计
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "GL_Kmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "GL_kmye"))
        '--------------------------------------------------------------------
        '凭证
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, ""))
        '--------------------------------------------------------------------
        '部门
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "PubBmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "GL_Xmzl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "PubZyxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "PubKszl"))
        '-------------------------------------------------------------------
        '个人
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "PubBmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "GL_Xmzl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "PubZyxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "PubKszl"))
        '-------------------------------------------------------------------
        '上下级检
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_Pzml"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_Pznr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "GL_Kmxx"))
        '-------------------------------------------------------------------
        '固定资产
        '固定资产
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "FA_kp"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(404, "FA_Zjff"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(401, "FA_Gdlb"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "FA_Zjfp"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Std.Checker(406, "FA_kp"))
    End Sub

    ''' <summary>
    ''' Fills the connection's Server, and sometimes its User, only when the search result carries a
    ''' non-empty Parameter. b is set to False on every path, so the method always returns False.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim b As Boolean = False
        Dim sFilePath As String
        If CurrentSearchResult.Parameter <> "" Then
            ' When the registry holds a ServerName, it is used as the server and the registry
            ' UserName as the user. Otherwise the search Parameter becomes the server.
            sFilePath = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
            If sFilePath <> "" Then
                '从注册表取得连接参数
                Me.CurrentMainConfig.ConnectParamter.Server = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
                '用户名
                Me.CurrentMainConfig.ConnectParamter.User = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
            Else
                sFilePath = Me.CurrentSearchResult.Parameter
            End If
            ' On the registry path, this writes the same ServerName value that was assigned a few
            ' lines above.
            Me.CurrentMainConfig.ConnectParamter.Server = sFilePath
            b = False
        Else
        End If
        Return b
    End Function

    ''' <summary>
    ''' Returns an empty list when the registry has no ServerName. Otherwise it returns one entry,
    ''' with a fixed display key and the server name as its value.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim results As New List(Of Std.SearchParameter)
        Dim sKey As String, sFilePath As String = ""
        sFilePath = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
        If sFilePath <> "" Then
            sKey = "安易2000ERP"
            results.Add(New Std.SearchParameter(sKey, sFilePath))
        End If
        Return results
    End Function

    ''' <summary>
    ''' Builds one FinRowItem per account set. Each item has a Code, a Name, CompanyName and dbname
    ''' in ExpPara, and its own connection switched to that dbname. Later methods rely on
    ''' ExpPara("dbname") through fn_TbName and on ExpPara("CompanyName") through GetCompanyName.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim oResultDataTable As DataTable
        Dim iCount As Integer
        Dim accounts As New List(Of Std.FinRowItem)
        ' Switches the main connection to the anyisys database before it is queried, so the
        ' definition table can be read.
        Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SetCurrentDataBase, "anyisys")
        Dim oItem As Std.FinRowItem
        Dim sSql As String
        Dim iLoop As Integer
        ' With LoadFromDefine, accounts are read from anyisys.AnyiGL. If that table gives nothing,
        ' the databases are listed from master instead. Every other load mode lists the databases
        ' directly from the current connection.
        If Me.AccountLoadCate = Std.StdEnum.LoadCate.LoadFromDefine Then
            '从定义库取
            sSql = "SELECT zth"
            ' Column 1 joins the set number and name with '|'. The loops below read only columns
            ' 0, 2 and 3, so this column is never used.
            sSql &= ",rtrim(zth||'|'||ztmc)"
            sSql &= ",rtrim(ztmc) "
            sSql &= ",rtrim(dbname)"
            sSql &= " FROM  anyisys.AnyiGL"
            sSql &= " ORDER BY 1"
            Me.CurrentMainConfig.MainConn.CommandText = sSql
            oResultDataTable = Me.CurrentMainConfig.MainConn.GetDataTable
            ' CheckEmpty decides whether the definition table gave any rows. When it did not, the
            ' connection is moved to master and GetDataBases is asked for the databases that
            ' contain GL_ZTCS.
            If Core.Common.CheckEmpty(oResultDataTable) Then
                '不存在定义表，从配置表中取
                Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SetCurrentDataBase, "master")
                oResultDataTable = Core.SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")
                If Core.Common.CheckEmpty(oResultDataTable) Then
                    ' An empty result gives iCount = 0, so the loop does not run and an empty list
                    ' is returned.
                    iCount = 0
                Else
                    iCount = oResultDataTable.Rows.Count
                End If
                For iLoop = 0 To iCount - 1
                    oItem = New Std.FinRowItem
                    ' In this path Name, CompanyName and dbname all come from column 2 of the
                    ' GetDataBases result, so each of the three holds the same text.
                    oItem.Code = Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(0), Core.Enums.iDataFormat.Str, Nothing, -1)
                    oItem.Name = Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1)
                    oItem.ExpPara.Add("CompanyName", Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1))
                    oItem.ExpPara.Add("dbname", Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1))
                    ' Each account set gets its own provider, derived from the main connection
                    ' with its current database set to the item's dbname.
                    oItem.ItemConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SetCurrentDataBase, oItem.ExpPara("dbname"))
                    accounts.Add(oItem)
                Next
            Else
                iCount = oResultDataTable.Rows.Count
                For iLoop = 0 To iCount - 1
                    oItem = New Std.FinRowItem
                    oItem.Code = Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(0), Core.Enums.iDataFormat.Str, Nothing, -1)
                    oItem.Name = Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1)
                    oItem.ExpPara.Add("CompanyName", Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1))
                    ' Only the definition-table path takes dbname from its own column (dbname,
                    ' column 3). Code is zth and Name is the trimmed ztmc.
                    oItem.ExpPara.Add("dbname", Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(3), Core.Enums.iDataFormat.Str, Nothing, -1))
                    oItem.ItemConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SetCurrentDataBase, oItem.ExpPara("dbname"))
                    accounts.Add(oItem)
                Next
            End If
        Else
            ' This path reads the current connection directly, without the switch to master.
            oResultDataTable = Core.SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")
            If Core.Common.CheckEmpty(oResultDataTable) Then
                iCount = 0
            Else
                iCount = oResultDataTable.Rows.Count
            End If
            For iLoop = 0 To iCount - 1
                oItem = New Std.FinRowItem
                oItem.Code = Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(0), Core.Enums.iDataFormat.Str, Nothing, -1)
                oItem.Name = Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1)
                oItem.ExpPara.Add("CompanyName", Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1))
                oItem.ExpPara.Add("dbname", Core.Common.FormatValue(oResultDataTable.Rows(iLoop).Item(2), Core.Enums.iDataFormat.Str, Nothing, -1))
                oItem.ItemConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.SetCurrentDataBase, oItem.ExpPara("dbname"))
                accounts.Add(oItem)
            Next
        End If
        Return accounts
    End Function

    ''' <summary>
    ''' Builds a table reference qualified by the current account set's schema. Under On Error
    ''' Resume Next, an error while reading the name, such as a missing dbname key or no
    ''' CurrentRowItem, does not throw. Execution carries on, so the alias can still be appended.
    ''' </summary>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        ' Prefixes the table with the current row item's database name and a dot. An alias may
        ' be passed inside sTable, because only spaces are trimmed. For example, dbname 'ZT01'
        ' and "GL_Kmxx k" give "ZT01.GL_Kmxx k".
        fn_TbName = CStr(Me.CurrentRowItem.ExpPara.Item("dbname")) & "." & Trim(sTable)
        If sAliasName <> "" Then
            fn_TbName &= " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Returns the CompanyName that GetAccounts stored in the current item's ExpPara.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return CStr(CurrentRowItem.ExpPara("CompanyName"))
    End Function

    ''' <summary>
    ''' Finds the range of years that have vouchers. It reads the company code from GL_ZTCS, then
    ''' takes the minimum and maximum first four characters of kjqj from GL_Pzml. Every year from
    ''' the minimum to the maximum is listed, including years that have no vouchers.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim years As New List(Of Integer)
        Dim sSql As String
        sSql = "select ztbh from " & fn_TbName("GL_ZTCS")
        Dim sCompanyCode As String
        Me.CurrentMainConfig.MainConn.CommandText = sSql
        ' GetValue returns one scalar, the ztbh of the first row. An empty code leaves out the
        ' company filter.
        sCompanyCode = CStr(Core.Common.FormatValue(Me.CurrentMainConfig.MainConn.GetValue, Core.Enums.iDataFormat.Str, Nothing, -1))
        sSql = "select distinct min(substr(kjqj,1,4)),max(substr(kjqj,1,4)) "
        sSql &= vbCrLf & " from " & fn_TbName("GL_Pzml")
        ' zt <> 0 skips vouchers in status 0. length(kjqj) > 4 keeps only periods that have a
        ' month part after the year.
        sSql &= vbCrLf & " where zt <> 0 and length(kjqj) > 4"
        If sCompanyCode <> "" Then
            ' Rows with an empty or '_' gsdm are always kept, and rows for the set's own company
            ' code are kept as well. Single quotes in the code are doubled so the literal stays
            ' valid.
            sSql &= vbCrLf & " and (gsdm='' or gsdm='_' or gsdm='" & Replace(sCompanyCode, "'", "''") & "')"
        End If
        sSql &= vbCrLf & " order by 1"
        Me.CurrentMainConfig.MainConn.CommandText = sSql
        Dim oResultDataTable As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable
        ' MIN/MAX with no matching rows still returns one row of NULLs. The IsDBNull test catches
        ' that case, and an empty list is returned.
        If IsNothing(oResultDataTable) OrElse oResultDataTable.Rows.Count = 0 OrElse IsDBNull(oResultDataTable.Rows(0).Item(0)) Then
        Else
            Dim iBegPeriod As Integer, iEndPeriod As Integer
            iBegPeriod = CType(Core.Common.FormatValue(oResultDataTable.Rows(0).Item(0), Core.Enums.iDataFormat.Int, Nothing, -1), Integer)
            iEndPeriod = CType(Core.Common.FormatValue(oResultDataTable.Rows(0).Item(1), Core.Enums.iDataFormat.Int, Nothing, -1), Integer)
            Dim iLoop As Integer
            ' For example, a minimum of Y and a maximum of Y+2 add Y, Y+1 and Y+2.
            For iLoop = iBegPeriod To iEndPeriod
                years.Add(iLoop)
            Next
        End If
        Return years
    End Function

    '获取期间
    Protected Overrides Function GetPeriods() As List(Of Integer)
        ' Lists the distinct months, which are characters 5 and 6 of kjqj, that have vouchers with
        ' a non-zero status in the current item's Year. The same company filter as GetYears is
        ' used.
        Dim iYear As Integer
        Dim periods As New List(Of Integer)
        iYear = Me.CurrentRowItem.Year
        Dim sSql As String
        sSql = "select ztbh from " & fn_TbName("GL_ZTCS")
        Dim sCompanyCode As String
        Me.CurrentMainConfig.MainConn.CommandText = sSql
        sCompanyCode = CStr(Core.Common.FormatValue(Me.CurrentMainConfig.MainConn.GetValue, Core.Enums.iDataFormat.Str, Nothing, -1))
        sSql = "select distinct substr(kjqj,5,2) "
        sSql &= " from " & fn_TbName("GL_Pzml")
        sSql &= " where zt <> 0"
        If sCompanyCode <> "" Then
            sSql &= " and (gsdm='' or gsdm='_' or gsdm='" & Replace(sCompanyCode, "'", "''") & "')"
        End If
        ' The year is compared as the four-character prefix of kjqj, so kjqj must be stored as
        ' YYYYMM text.
        sSql &= " and substr(kjqj,1,4)='" & CStr(iYear) & "'"
        sSql &= " order by 1"
        Me.CurrentMainConfig.MainConn.CommandText = sSql
        Dim oResultDataTable As Object = Me.CurrentMainConfig.MainConn.GetDataTable
        If IsNothing(oResultDataTable) OrElse oResultDataTable.Rows.Count = 0 Then
        Else
            Dim iLoop As Integer
            For iLoop = 0 To oResultDataTable.Rows.Count - 1
                ' The value is a two-character string such as '03'. It is converted to the Integer
                ' 3 when it is added to the list, which relies on implicit late-bound conversion.
                periods.Add(oResultDataTable.Rows(iLoop).Item(0))
            Next
        End If
        Return periods
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' Asks the base class for the definition data and sends it to the transfer service.
        Return CurrentTransfer.TranData(Me.GetDefineData(Objects.Define.CodeCate.Normal, "", Objects.Define.CodeCate.None, ""))
    End Function

    '会计期间
    Protected Overrides Function TransferPeriod() As Boolean
        Dim sSql As String = ""
        ' The period list comes from the base class's GetPeriodSQL, built for monthly periods.
        Return CurrentTransfer.TranData(Me.GetPeriodSQL(Core.Enums.ePeriodType.Month, 0))
    End Function

    '项目
    Protected Overrides Function TransferProject() As Boolean
        ' Combines four code tables into one project list. Type '0' is departments (PubBmxx), '1'
        ' is projects (GL_Xmzl), '2' is persons (PubZyxx) and '3' is partner units (PubKszl).
        ' Every entry is a top-level detail item with no parent.
        Dim sSql As String = ""
        '部门
        sSql &= vbCrLf & " SELECT '0'" & Me.AppendColName("ProjTypeCode")
        sSql &= vbCrLf & ",BMDM" & Me.AppendColName("ProjCode")
        sSql &= vbCrLf & ",BMMC" & Me.AppendColName("ProjName")
        sSql &= vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        sSql &= vbCrLf & ",1" & Me.AppendColName("ProjLevel")
        sSql &= vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
        sSql &= vbCrLf & " FROM " & fn_TbName("PubBmxx")

        sSql &= vbCrLf & " where (gsdm='' or gsdm='_')"
        '项目
        sSql &= vbCrLf & " union all"
        ' The leading type code is text, so "order by 1,2" sorts by type and then by code within
        ' each type.
        sSql &= vbCrLf & " SELECT '1'"
        sSql &= vbCrLf & ",xmdm"
        sSql &= vbCrLf & ",xmmc"
        sSql &= vbCrLf & ",''"
        sSql &= vbCrLf & ",1"
        sSql &= vbCrLf & ",1"
        sSql &= vbCrLf & " FROM " & fn_TbName("GL_Xmzl")
        sSql = sSql & vbCrLf & " where (gsdm='' or gsdm='_')"
        '个人
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT '2'"
        sSql = sSql & vbCrLf & ",zydm"
        sSql = sSql & vbCrLf & ",zyxm"
        sSql = sSql & vbCrLf & ",''"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & " FROM " & fn_TbName("PubZyxx")
        sSql = sSql & vbCrLf & " where (gsdm='' or gsdm='_')"


        '往来单位
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT '3'"
        sSql = sSql & vbCrLf & ",dwdm"
        sSql = sSql & vbCrLf & ",dwmc"
        sSql = sSql & vbCrLf & ",''"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & ",1"
        sSql = sSql & vbCrLf & " FROM " & fn_TbName("PubKszl")
        sSql = sSql & vbCrLf & " where (gsdm='' or gsdm='_')"


        ' Sorting by type code and then code keeps each project type's rows together in the
        ' output.
        sSql = sSql & vbCrLf & " order by 1,2"
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""
        ' Four project types are defined here ('0' to '3'). TransferBalance uses this value to
        ' decide how many ProjCode columns to emit. If it ran before this method, the field would
        ' still be 0 and no ProjCode3 or ProjCode4 columns would be added.
        iMaxProjectCount = 4
        ' DISTINCT with constant columns gives one row per type when its table has at least one
        ' row with an empty or '_' gsdm. A type whose table has no such row is left out.
        sSql = "SELECT distinct '0'" & Me.AppendColName("ProjTypeCode")
        sSql &= vbCrLf & ",'部门核算'" & Me.AppendColName("ProjTypeName")
        sSql &= vbCrLf & " FROM " & fn_TbName("PubBmxx")

        sSql = sSql & vbCrLf & " where (gsdm='' or gsdm='_')"
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT distinct '1'"
        sSql = sSql & vbCrLf & ",'项目核算'"
        sSql = sSql & vbCrLf & " FROM " & fn_TbName("gl_xmzl")
        sSql = sSql & vbCrLf & " where (gsdm='' or gsdm='_')"
        sSql = sSql & vbCrLf & " union all"
        sSql = sSql & vbCrLf & " SELECT distinct '2'"
        sSql = sSql & vbCrLf & ",'个人核算'"
        sSql = sSql & vbCrLf & " FROM " & fn_TbName("PubZYXX")
        sSql = sSql & vbCrLf & " where (gsdm='' or gsdm='_')"
        sSql = sSql & vbCrLf & " union all"
        '往来单位
        sSql = sSql & vbCrLf & " SELECT distinct '3'"
        sSql = sSql & vbCrLf & ",'往来单位'"
        sSql = sSql & vbCrLf & " FROM " & fn_TbName("PubKszl")
        sSql = sSql & vbCrLf & " where (gsdm='' or gsdm='_')"


        sSql = sSql & vbCrLf & " ORDER BY 1"

        Return CurrentTransfer.TranData(sSql)
    End Function

    '科目
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSql As String = ""
        ' Reads the chart of accounts from GL_Kmxx for the shared company codes ('' or '_'),
        ' ordered by account code.
        sSql = "SELECT kmdm" & Me.AppendColName("AcctCode")
        sSql &= vbCrLf & ",kmmc" & Me.AppendColName("AcctName")
        sSql &= vbCrLf & ",kmxz" & Me.AppendColName("AcctCate")
        ' AcctDC is 1 for a debit-side account (yefx 'J') and -1 for any other value.
        sSql &= vbCrLf & ",case when yefx= 'J' then 1 else -1 end" & Me.AppendColName("AcctDC") '借贷方向
        ' AcctProjCount is the length of fzhs, so each character of fzhs counts as one auxiliary
        ' dimension.
        sSql &= vbCrLf & "," & Core.SQLOperator.GetSQLLength(Core.DataProvider.DbCate.Oracle, "fzhs") & Me.AppendColName("AcctProjCount")
        ' Each of the four columns holds the type code when fzhs contains that digit, and NULL
        ' otherwise. For example, fzhs '02' gives a count of 2 and the values '0', NULL, '2',
        ' NULL.
        sSql &= vbCrLf & ",case when fzhs like '%0%' then '0' else NULL end "
        sSql &= vbCrLf & ",case when fzhs like '%1%' then '1' else NULL end "
        sSql &= vbCrLf & ",case when fzhs like '%2%' then '2' else NULL end "
        sSql &= vbCrLf & ",case when fzhs like '%3%' then '3' else NULL end "
        sSql = sSql & vbCrLf & " FROM " & fn_TbName("GL_Kmxx")
        sSql &= vbCrLf & " where (gsdm='' or gsdm='_')"
        sSql &= vbCrLf & " Order By kmdm"
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferBalance() As Boolean
        Dim sSql As String = ""
        ' Builds the opening balances at the start of BegPeriod. Account-level and auxiliary-level
        ' rows are summed separately, grouped by account code and the two auxiliary codes fzdm1
        ' and fzdm2.
        sSql = "select fAcctCode" & Me.AppendColName("AcctCode")
        sSql &= vbCrLf & ",fzdm1"
        sSql &= vbCrLf & ",fzdm2"
        Dim iLoop As Integer
        ' Adds a blank ProjCode column for each slot from 3 up to iMaxProjectCount. With the value
        ' 4 set by TransferProjectType, this gives ProjCode3 and ProjCode4.
        For iLoop = 3 To iMaxProjectCount
            sSql &= vbCrLf & " ,''"
            Select Case iLoop
                Case 1
                    sSql = sSql & vbCrLf & "" & Me.AppendColName("ProjCode1")
                Case 2
                    sSql = sSql & vbCrLf & "" & Me.AppendColName("ProjCode2")
                Case 3
                    sSql = sSql & vbCrLf & "" & Me.AppendColName("ProjCode3")
                Case 4
                    sSql = sSql & vbCrLf & "" & Me.AppendColName("ProjCode4")
                Case 5
                    sSql = sSql & vbCrLf & "" & Me.AppendColName("ProjCode5")
                Case 6
                    sSql = sSql & vbCrLf & "" & Me.AppendColName("ProjCode6")
            End Select
        Next
        ' Every inner branch gives an amount or a quantity, and the other is 0. The sums combine
        ' an account's amount row and quantity row into one output row.
        sSql = sSql & vbCrLf & ",sum(fAmt)" & Me.AppendColName("BegBal")
        sSql = sSql & vbCrLf & ",sum(fQty)" & Me.AppendColName("BegQty")
        sSql &= vbCrLf & " from (" & vbCrLf
        sSql &= vbCrLf & " SELECT k.kmdm fAcctCode"
        sSql &= vbCrLf & " ,'' fzdm1"
        sSql &= vbCrLf & " ,'' fzdm2"
        sSql &= vbCrLf & ",(y.kmncj - y.kmncd "
        ' The opening amount is the year-opening debit minus credit plus each earlier month's
        ' debit minus credit. For BegPeriod 3 this is kmncj - kmncd + kmjf1 - kmdf1 + kmjf2 -
        ' kmdf2. For BegPeriod 1 the loop adds nothing.
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sSql &= vbCrLf & " + y.kmjf" & CStr(i) & " - y.kmdf" & CStr(i)
        Next
        ' The net debit figure is negated when yefx is not 'J', so balances on the credit side
        ' come out positive.
        sSql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        sSql &= vbCrLf & ",0 fQty"
        sSql &= vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
        sSql &= vbCrLf & "," & fn_TbName("GL_kmye y")
        ' Balance rows of type 'B' feed the amount. Rows of type 'S' in the next branch feed the
        ' quantity, using the same monthly formula.
        sSql &= vbCrLf & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CStr(CurrentRowItem.Year) & "'"
        sSql &= vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
        sSql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        sSql &= vbCrLf & " SELECT k.kmdm"
        sSql &= vbCrLf & " ,'' fzdm1"
        sSql &= vbCrLf & " ,'' fzdm2"
        ' The columns are matched by position: this 0 fills fAmt, and the following expression
        ' fills fQty.
        sSql &= vbCrLf & ",0"
        sSql &= vbCrLf & ",(s.kmncj - s.kmncd "
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sSql &= vbCrLf & " + s.kmjf" & CStr(i) & " - s.kmdf" & CStr(i)
        Next
        sSql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end)"

        sSql &= vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
        sSql &= vbCrLf & "," & fn_TbName("GL_kmye s")
        sSql &= vbCrLf & " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" & CStr(CurrentRowItem.Year) & "'"
        sSql &= vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
        '从这可以看出，科目和辅助核算分开计算。否则不可能相加
        sSql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        sSql &= vbCrLf & " SELECT k.kmdm "
        sSql &= vbCrLf & " ,w.fzdm1"
        sSql &= vbCrLf & " ,w.fzdm2"
        sSql &= vbCrLf & ",(w.ncj - w.ncd "
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sSql &= vbCrLf & " + w.yj" & CStr(i) & " - w.yd" & CStr(i)
        Next
        sSql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end)"
        sSql &= vbCrLf & ",0"
        sSql &= vbCrLf & " FROM " & fn_TbName("GL_kmxx k")
        sSql &= vbCrLf & "," & fn_TbName("GL_fzye w")
        sSql &= vbCrLf & " where w.gsdm=k.gsdm"
        sSql &= vbCrLf & " and w.KMDM=k.KMDM and w.kjnd='" & CStr(CurrentRowItem.Year) & "'"
        ' The auxiliary balance type is the first two characters of the account's fzhs followed by
        ' 'B' for amounts, or 'S' for quantities in the branch below.
        sSql &= vbCrLf & " and w.yeblx= substr(k.fzhs,1,2) ||'B'"
        sSql &= vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
        sSql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        sSql &= vbCrLf & " SELECT k.kmdm "
        sSql &= vbCrLf & " ,s.fzdm1"
        sSql &= vbCrLf & " ,s.fzdm2"
        sSql &= vbCrLf & ",0"
        sSql &= vbCrLf & ",(s.ncj - s.ncd "
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sSql &= vbCrLf & " + s.yj" & CStr(i) & " - s.yd" & CStr(i)
        Next
        sSql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end)"
        sSql &= vbCrLf & " FROM " & fn_TbName("GL_kmxx k")
        sSql &= vbCrLf & "," & fn_TbName("GL_fzye s")
        sSql &= vbCrLf & " where s.gsdm=k.gsdm"
        sSql &= vbCrLf & " and s.KMDM=k.KMDM and s.kjnd='" & CStr(CurrentRowItem.Year) & "'"
        sSql &= vbCrLf & " and s.yeblx=substr(k.fzhs,1,2) ||'S'"
        sSql &= vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
        sSql &= vbCrLf & vbCrLf & " ) a"
        ' Account-level rows have '' for both auxiliary codes, so grouping keeps them apart from
        ' the per-dimension rows of the same account.
        sSql &= vbCrLf & " group by fAcctCode,fzdm1,fzdm2"
        sSql &= vbCrLf & " order by 1,2,3"
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSql As String = ""
        Dim iBegPer As Integer, iEndPer As Integer
        ' Sends one query per period from BegPeriod to EndPeriod. Each query gives, for every
        ' account, the opening balance of that period and that period's debit and credit, for both
        ' amount and quantity.
        iBegPer = Me.CurrentRowItem.BegPeriod
        iEndPer = Me.CurrentRowItem.EndPeriod
        For iLoop As Integer = iBegPer To iEndPer
            sSql = "select kmdm" & Me.AppendColName("Code")
            sSql = sSql & vbCrLf & "," & CStr(iLoop) & Me.AppendColName("IntPeriod")
            sSql = sSql & vbCrLf & ",sum(fAmt)" & Me.AppendColName("BegBal")
            sSql = sSql & vbCrLf & ",sum(fQty)" & Me.AppendColName("BegQty")
            sSql = sSql & vbCrLf & ",sum(jf)" & Me.AppendColName("DebitBal")
            sSql = sSql & vbCrLf & ",sum(df)" & Me.AppendColName("CreditBal")
            sSql = sSql & vbCrLf & ",sum(jfsl)" & Me.AppendColName("DebitQty")
            sSql = sSql & vbCrLf & ",sum(dfsl)" & Me.AppendColName("CreditQty")
            sSql &= vbCrLf & " from ("
            sSql &= vbCrLf & vbCrLf
            sSql &= vbCrLf & " SELECT k.kmdm"
            ' The opening balance of period iLoop sums the months before it. For iLoop 4, months 1
            ' to 3 are added to the year-opening figure, and jf and df are kmjf4 and kmdf4.
            sSql &= vbCrLf & ",sum(y.kmncj - y.kmncd "
            For i As Integer = 1 To iLoop - 1
                sSql &= vbCrLf & " + y.kmjf" & CStr(i) & " - y.kmdf" & CStr(i)
            Next
            sSql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSql &= vbCrLf & ",0 fQty"
            sSql &= vbCrLf & ",y.kmjf" & CStr(iLoop) & " as jf"
            sSql &= vbCrLf & ",y.kmdf" & CStr(iLoop) & " as df"
            sSql &= vbCrLf & ",0 as jfsl"
            sSql &= vbCrLf & ",0 as dfsl"
            sSql &= vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
            sSql &= vbCrLf & "," & fn_TbName("GL_kmye y")
            sSql &= vbCrLf & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CStr(CurrentRowItem.Year) & "'"
            sSql &= vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
            '限制合计级的辅助金额
            sSql &= vbCrLf & " and y.kmdm like rtrim(k.kmdm) || '%'"
            ' The month's debit and credit columns are in the GROUP BY because they appear in the
            ' select list outside the aggregate.
            sSql &= vbCrLf & " group by k.kmdm,k.yefx"
            sSql &= vbCrLf & " , y.kmjf" & CStr(iLoop) & " , y.kmdf" & CStr(iLoop)
            sSql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
            sSql &= vbCrLf & " SELECT k.kmdm"
            ' In this branch the quantity ('S') figures go to fQty, jfsl and dfsl, and the amount
            ' columns are 0. The outer query then adds them to the amount branch for each account.
            sSql &= vbCrLf & ",0 fAmt"
            sSql &= vbCrLf & ",sum(y.kmncj - y.kmncd "
            For i As Integer = 1 To iLoop - 1
                sSql &= vbCrLf & " + y.kmjf" & CStr(i) & " - y.kmdf" & CStr(i)
            Next
            sSql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSql &= vbCrLf & ",0 as jf"
            sSql &= vbCrLf & ",0 as df"
            sSql &= vbCrLf & ",y.kmjf" & CStr(iLoop) & " as jfsl"
            sSql &= vbCrLf & ",y.kmdf" & CStr(iLoop) & " as dfsl"
            sSql &= vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
            sSql &= vbCrLf & "," & fn_TbName("GL_kmye y")
            sSql &= vbCrLf & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" & CStr(CurrentRowItem.Year) & "'"
            sSql &= vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
            '限制合计级的辅助金额
            sSql &= vbCrLf & " and y.kmdm like rtrim(k.kmdm) || '%'"
            sSql &= vbCrLf & " group by k.kmdm,k.yefx"
            sSql &= vbCrLf & " , y.kmjf" & CStr(iLoop) & " , y.kmdf" & CStr(iLoop)
            sSql &= vbCrLf & ") a"
            sSql &= vbCrLf & " group by kmdm "
            sSql &= vbCrLf & " order by 1,2"

            ' The first period is sent with the one-argument TranData. Each later period passes
            ' True as the second argument. Any False return stops the loop and returns False.
            If iLoop = Me.CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(sSql) Then Return False
            Else
                If Not CurrentTransfer.TranData(sSql, True) Then Return False
            End If
        Next
        Return True
    End Function

    '凭证数据
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSql As String = ""
        ' Reads voucher lines by joining the header (GL_Pzml), the lines (GL_Pznr) and the account
        ' (GL_Kmxx) for the shared company codes, within the chosen period range.
        sSql = "SELECT NULL" & Me.AppendColName("Flag")
        sSql &= vbCrLf & "," & fn_ToDate("m.pzrq") & Me.AppendColName("MakeDate")
        sSql &= vbCrLf & ",substr(m.kjqj,5,2)" & Me.AppendColName("IntPeriod")
        ' pzh is split by position: its first four characters, trimmed, give the voucher group,
        ' and the rest give the number within the group.
        sSql &= vbCrLf & ",trim(substr(m.pzh,1,4))" & Me.AppendColName("VchGroup")
        sSql &= vbCrLf & ",trim(substr(m.pzh,5))" & Me.AppendColName("GroupNum")
        sSql &= vbCrLf & ",m.fjzs" & Me.AppendColName("AttachmentCount")
        sSql &= vbCrLf & ",b.kmdm" & Me.AppendColName("AcctCode")

        ' b.wldm goes to ProjCode4 when the account's fzhs contains '3' and to ProjCode3 when
        ' it contains '2'. If fzhs contains both, the same code fills both slots. If it
        ' contains neither, both are ''.
        sSql &= vbCrLf & ",b.bmdm" & Me.AppendColName("ProjCode1")
        sSql &= vbCrLf & ",b.xmdm" & Me.AppendColName("ProjCode2")
        sSql &= vbCrLf & ",case when k.fzhs like '%2%' then b.wldm else '' end" & Me.AppendColName("ProjCode3")
        sSql &= vbCrLf & ",case when k.fzhs like '%3%' then b.wldm else '' end" & Me.AppendColName("ProjCode4")

        sSql &= vbCrLf & ",b.zy" & Me.AppendColName("Summary")
        ' The debit/credit flag selects the side. An amount or quantity goes to the debit columns
        ' when jdbz is '借' and to the credit columns when it is '贷'. A line with any other flag
        ' gets 0 on both sides.
        sSql &= vbCrLf & ",case when b.jdbz='借' then b.je else 0 end" & Me.AppendColName("DebitBal")
        sSql &= vbCrLf & ",case when b.jdbz='贷' then b.je else 0 end" & Me.AppendColName("CreditBal")
        sSql &= vbCrLf & ",case when b.jdbz='借' then b.sl else 0 end" & Me.AppendColName("DebitQty")
        sSql &= vbCrLf & ",case when b.jdbz='贷' then b.sl else 0 end" & Me.AppendColName("CreditQty")
        sSql &= vbCrLf & ",m.sr" & Me.AppendColName("MakeUser") '制单人
        sSql &= vbCrLf & " From " & fn_TbName("GL_Pzml m")
        sSql &= vbCrLf & "," & fn_TbName("GL_Pznr b")
        sSql &= vbCrLf & "," & fn_TbName("GL_Kmxx k")
        sSql &= vbCrLf & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        sSql &= vbCrLf & " and k.gsdm=m.gsdm and k.kmdm=b.kmdm "
        sSql &= vbCrLf & " and (m.gsdm='' or m.gsdm='_') "
        ' The range compares fixed-width YYYYMM text. Format pads Year to four digits and the
        ' periods to two, so period 5 becomes '05', and the text order then matches the calendar
        ' order.
        sSql &= vbCrLf & " and (m.kjqj between '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.EndPeriod, "00") & "') "
        ' Lines with both a zero amount and a zero quantity are dropped. Vouchers in status 0 are
        ' left out, as in GetYears and GetPeriods.
        sSql &= vbCrLf & " and (b.je <> 0 or b.sl <> 0)"
        sSql &= vbCrLf & " and m.zt <> 0 "
        sSql &= vbCrLf & " order by m.pzrq,m.pzh,b.flh"
        Return CurrentTransfer.TranData(sSql)
    End Function


    Private Function fn_ToDate(ByVal sField As String) As String
        ' Turns an eight-character YYYYMMDD text field into a 'YYYY-MM-DD' string expression in
        ' SQL. It uses substrings at positions 1, 5 and 7 and does no date conversion.
        Return "substr(" & sField & ",1,4) || '-' || substr(" & sField & ",5,2) || '-' || substr(" & sField & ",7,2)"
    End Function

    '商品分类
    Protected Overrides Function TransferICCate() As Boolean
        ' Passes an empty query string to TranData. What that returns is decided by the transfer
        ' service.
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    '表名称商品档案
    Protected Overrides Function TransferICType() As Boolean
        ' Like the other inventory transfers, this sends an empty query.
        Dim sSql As String = ""
        sSql = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function


    Protected Overrides Function TransferICStock() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    ''' <summary>
    ''' The wage transfer also sends an empty query.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sSql As String = ""
        Return CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSql As String = ""
        ' Reads asset categories as a flat list. Every category is a level-1 detail item with no
        ' parent.
        sSql = "select lbdm" & Me.AppendColName("FACode")
        sSql &= vbCrLf & ",lbmc" & Me.AppendColName("FAName")
        sSql &= vbCrLf & ",''" & Me.AppendColName("FAParent")
        sSql &= vbCrLf & ",1" & Me.AppendColName("FALevel")
        sSql &= vbCrLf & ",1" & Me.AppendColName("FAIsDetail")
        sSql = sSql & vbCrLf & " from " & fn_TbName("FA_Gdlb")
        ' Only rows whose gsdm is empty are read here, and not '_' as in the ledger queries. The
        ' fixed-asset card and depreciation queries filter the same way.
        sSql &= vbCrLf & " where gsdm=''"

        sSql = sSql & vbCrLf & " order by 1"

        Return Me.CurrentTransfer.TranData(sSql)

    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSql As String = ""
        ' Reads asset cards joined to their depreciation method so that the method's name, not its
        ' code, is sent. A card whose method code has no match in FA_Zjff is dropped by the inner
        ' join.
        sSql = "select c.lbdm" & Me.AppendColName("FACate")
        sSql &= vbCrLf & ",c.kpbh" & Me.AppendColName("FACardNO")
        sSql &= vbCrLf & ",c.gddm" & Me.AppendColName("FACode")
        sSql &= vbCrLf & ",c.gdmc" & Me.AppendColName("FAName")
        sSql &= vbCrLf & ",c.gdgg" & Me.AppendColName("FAModel")
        sSql &= vbCrLf & ",''" & Me.AppendColName("FAUnit")
        sSql &= vbCrLf & ",c.gdsl" & Me.AppendColName("FAQty")
        sSql &= vbCrLf & "," & fn_ToDate("c.ksrq") & Me.AppendColName("FADate")
        sSql &= vbCrLf & ",z.zjffmc " & Me.AppendColName("FADeprMethod")
        ' yjnx is multiplied by 12, so FAYear is sent as a number of months.
        sSql &= vbCrLf & ",c.yjnx*12" & Me.AppendColName("FAYear")
        sSql &= vbCrLf & ",c.yz" & Me.AppendColName("FAOrgValue")
        sSql &= vbCrLf & ",c.ljzj" & Me.AppendColName("FASumDepr")
        sSql &= vbCrLf & ",c.jczl" & Me.AppendColName("FARate")

        sSql = sSql & vbCrLf & " from " & fn_TbName("FA_kp c")
        sSql = sSql & vbCrLf & "," & fn_TbName("FA_Zjff z")

        sSql = sSql & vbCrLf & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        sSql &= vbCrLf & " and c.gsdm='' "

        sSql = sSql & vbCrLf & " order by 1,2"


        Return Me.CurrentTransfer.TranData(sSql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean

        '目前只取12期
        Dim iEndPer As Integer = Me.CurrentRowItem.EndPeriod
        Dim sSql As String = ""

        sSql = ""
        ' Depreciation columns exist only for months 01 to 12, so EndPeriod is limited to 12.
        If iEndPer > 12 Then
            iEndPer = 12
        End If
        ' Adds one UNION ALL branch per period. If BegPeriod is greater than the limited end
        ' period, no branch is added and the query holds only the ORDER BY clause.
        For iLoop As Integer = Me.CurrentRowItem.BegPeriod To iEndPer
            If sSql <> "" Then
                sSql = sSql & vbCrLf & vbCrLf & " union all"
            End If
            sSql = sSql & vbCrLf & " select " & CStr(iLoop) & Me.AppendColName("FAPeriod")
            ' FADate is the end date (jsrq) of the matching period in PubKjqj for the current
            ' year, formatted as YYYY-MM-DD.
            sSql = sSql & vbCrLf & ",(select " & fn_ToDate("jsrq")
            sSql = sSql & vbCrLf & " from " & fn_TbName("PubKjqj")
            sSql = sSql & vbCrLf & " where kjnd ='" & CStr(CurrentRowItem.Year) & "'"
            sSql = sSql & vbCrLf & " and kjqjxh =" & CStr(iLoop)
            sSql = sSql & vbCrLf & ")" & Me.AppendColName("FADate")
            sSql = sSql & vbCrLf & ",k.kpbh" & Me.AppendColName("FACardNo")
            sSql = sSql & vbCrLf & ",k.yz" & Me.AppendColName("FABegOrgValue")
            ' Column names are built from the period with two digits. Period 7 reads ZJL07 for the
            ' rate and ZJ07 for the amount.
            sSql = sSql & vbCrLf & ",z.ZJL" & Format(iLoop, "00") & Me.AppendColName("FACurRate")
            sSql = sSql & vbCrLf & ",z.ZJ" & Format(iLoop, "00") & Me.AppendColName("FACurDepr")
            sSql = sSql & vbCrLf & ",''" & Me.AppendColName("FAGroup")
            sSql = sSql & vbCrLf & ",''" & Me.AppendColName("FAGroupNum")

            sSql = sSql & vbCrLf & " from " & fn_TbName("FA_Zjfp z")
            sSql = sSql & vbCrLf & "," & fn_TbName("FA_kp k")

            sSql = sSql & vbCrLf & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            sSql = sSql & vbCrLf & " and z.gsdm='' "

            ' Cards with no depreciation in that month are left out of that period's branch.
            sSql = sSql & vbCrLf & " and z.zj" & Format(iLoop, "00") & " <> 0 "
        Next
        ' The rows are sorted by period and then by card number.
        sSql = sSql & vbCrLf & vbCrLf & " order by 1,3"
        Return Me.CurrentTransfer.TranData(sSql)
    End Function
End Class
