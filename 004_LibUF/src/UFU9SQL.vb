' Reads general-ledger and fixed-asset data from SQL Server databases and reshapes it into the
' common columns that the LibFinCollect pipeline consumes. Initial registers the table checks;
' AutoGet and InstallResults take the server name from the current user's registry; GetAccounts
' scans the candidate databases and builds one FinRowItem per company and account set, carrying
' ExpPara keys and its own connection. GetYears and GetPeriods narrow the choice of year and
' period on MainConn as GetAccounts leaves it. Each Transfer method builds one SELECT string,
' names its columns through AppendColName, and passes it to CurrentTransfer.TranData.
' TransferAccount reads the vProj and iMaxProjectCount values that TransferProjectType stores, so
' it adds no project columns unless that method ran first.
Imports Core
Imports Std

Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Public Class UFU9SQL
    Inherits LibFinCollect

#Region "初始化"
    Protected Overrides Sub Initial()
        ' The database type is set before any checker is added. Checkers go into separate GL, IC,
        ' FA and Wage lists. Codes 105, 110 and 106 are each added twice, with two different table
        ' names, so one code can be tied to more than one table.
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLServer
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "GL_Kmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_Yeb"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_Kmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_Yeb"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_Kmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Fzxzl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "GL_Fzxlb"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pzml"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pznr"))

        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))


        ' Code 406 is paired with FA_Zjfp and with FA_kp, the two tables that
        ' TransferFA_Depreciation joins.
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_kp"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "FA_Gdlb"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_Zjfp"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_kp"))

        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))

    End Sub
#End Region

#Region "常用获取过程"
    Protected Overrides Function AutoGet() As Boolean
        ' Returns True only when the search result has a non-empty Parameter, and only then is the
        ' connection's server changed. An empty Parameter leaves ConnectParamter untouched and
        ' returns False.
        Dim rtn As Boolean = False
        Dim parameter As String

        If CurrentSearchResult.Parameter <> "" Then
            '从控件库中获取SQL的ServerName，若没有，则代表使用了自配型的
            parameter = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
            ' A ServerName value in the vendor's key under HKEY_CURRENT_USER takes precedence over
            ' the Parameter. Only this branch also sets User from the same key. No password is set
            ' on either path.
            If parameter <> "" Then
                Me.CurrentMainConfig.ConnectParamter.Server = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
                Me.CurrentMainConfig.ConnectParamter.User = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
                rtn = True
            Else
                ' With no registry value, the search Parameter itself is used as the server name,
                ' and User keeps whatever it held before.
                parameter = CurrentSearchResult.Parameter
                Me.CurrentMainConfig.ConnectParamter.Server = parameter
                rtn = True
            End If
        End If

        Return rtn
    End Function
#End Region

#Region "安装"
    '安装结果，将查到的所有数据库信息返回结果集至parameters
    '   如果成功，请返回结果集，失败请返回nothing
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        ' The list is created before the lookup, so a missing ServerName yields an empty list
        ' rather than Nothing, and callers see zero entries.
        Dim rtn As List(Of SearchParameter) = Nothing
        Dim parameters As New List(Of SearchParameter)

        Dim sqlParameter As String
        Dim sqlName As String
        Dim inst As String = ""

        '现在一般采用的是用户名和密码都是系统默认，所以可以连接SQL
        sqlParameter = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
        If sqlParameter <> "" Then
            sqlName = "用友U9(SQLSERVER)"
            ' At most one entry is produced. It pairs a fixed display label with the server name
            ' read from the registry.
            parameters.Add(New SearchParameter(sqlName, sqlParameter))
        End If

        rtn = parameters
        Return rtn
    End Function
#End Region

#Region "选择帐套，按帐套体系读，所以必须重载GetAccounts"
    ''' <summary>
    ''' Builds the selectable account sets in two stages: first a list of databases, then, inside
    ''' each database, the distinct company and account-set pairs from GL_Ztcs. The result is empty,
    ''' not Nothing, when no database yields rows.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim rtn As List(Of FinRowItem) = Nothing

        Dim sql As String = ""
        Dim newrow As FinRowItem
        Dim zts As New List(Of FinRowItem)
        Dim dbs As DataTable

        '打开U9横向的库

        Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.SelectCateDB, Core.Common.FormatValue("anyisys", Enums.iDataFormat.String))

        '遍历U9所有的数据库，若有GL_yeb却没有AnyiGL，则要从一个DBs中检索，若有则将所有缩写等录制到AnyiGL中再依次从AnyiGL中提取
        If Me.AccountLoadCate = Std.StdEnum.LoadCate.LoadFromExpUser Then

            '遍历账套
            sql = "SELECT zth"
            ' ztmc is selected twice so that dbname falls at column index 3. The loop below reads
            ' the database name as dbs.Rows(i)(3) both for mDBName and for each item's connection.
            sql += vbCrLf & ",ztmc"
            sql += vbCrLf & ",ztmc "
            sql += vbCrLf & ",dbname"
            sql += vbCrLf & " FROM AnyiGL "
            sql += vbCrLf & " ORDER BY 1"
            Me.CurrentMainConfig.MainConn.CommandText = sql

            ' This query runs on the anyisys database, which the connection was switched to just
            ' before the load-mode test.
            dbs = Me.CurrentMainConfig.MainConn.GetDataTable()

            ' If AnyiGL returns no rows, the connection is moved to master and the list is rebuilt
            ' from the databases that have a gl_yeb table, as found by SQLOperator.GetDataBases.
            If Common.CheckEmpty(dbs) Then
                Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.SelectCateDB, Core.Common.FormatValue("master", Enums.iDataFormat.String))
                '再从所有数据库中获取以GL_Yeb为标志的数据库
                dbs = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "gl_yeb")
            End If
        Else
            ' Other load modes skip AnyiGL and search directly for gl_yeb databases, on the
            ' connection that is still pointed at anyisys.
            dbs = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "gl_yeb")
        End If

        '开始加入账套的各项内容
        For i As Integer = 0 To dbs.Rows.Count - 1

            ' The same query runs in each database. Rows whose ztbh or hsdwdm equals the fixed
            ' all-nines value are left out. Rows come back sorted by ztbh, then by hsdwdm.
            sql = "SELECT distinct hsdwdm"
            sql += vbCrLf & ",ztmc"
            sql += vbCrLf & ",ztbh"
            sql += vbCrLf & " FROM GL_Ztcs "
            sql += vbCrLf & " where ztbh <>'99999999999999999999'"
            sql += vbCrLf & " and hsdwdm <>'99999999999999999999'"
            sql += vbCrLf & " ORDER BY 3,1"

            '若横向遍历是从AnyiGL中遍历，则用的连接已经按照ztmc（dbname）连接好了
            If Me.AccountLoadCate = Std.StdEnum.LoadCate.LoadFromExpUser Then
                ' Each pass points MainConn at a different database. After the loop, MainConn
                ' still points at the last database in dbs, and GetYears, GetPeriods and the other
                ' MainConn queries run there.
                Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.SelectCateDB, Core.Common.FormatValue(dbs.Rows(i)(3).ToString.Trim, Enums.iDataFormat.String))
            Else
                '若横向遍历是从所有库中检索的，则需要重新打开一个连接
                Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.SelectCateDB, Core.Common.FormatValue(dbs.Rows(i)(2), Enums.iDataFormat.String))

            End If

            Me.CurrentMainConfig.MainConn.CommandText = sql
            Dim acts As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable()

            For j As Integer = 0 To acts.Rows.Count - 1

                newrow = New FinRowItem
                ' Later methods read these ExpPara keys by their exact strings: m_PK_Corp
                ' (hsdwdm), CompanyName (ztmc), mDBName and vAcct.Item(0) (ztbh). vProj and
                ' iMaxProjectCount start at 0 until TransferProjectType replaces them.
                newrow.ExpPara.Add("m_PK_Corp", acts.Rows(j)(0))
                newrow.ExpPara.Add("CompanyName", acts.Rows(j)(1))
                newrow.ExpPara.Add("mDBName", dbs.Rows(i)(3))
                newrow.ExpPara.Add("vAcct.Item(0)", acts.Rows(j)(2))
                newrow.ExpPara.Add("vProj", 0)
                newrow.ExpPara.Add("iMaxProjectCount", 0)

                '为提高效率，账套添加连接
                newrow.ItemConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.SelectCateDB, Common.FormatValue(dbs.Rows(i)(3), Enums.iDataFormat.String))
                ' Each item gets its own connection, built from the database name in column 3.
                ' TransferProjectType issues its count and type queries through this ItemConn, not
                ' through MainConn.
                zts.Add(newrow)

            Next
        Next

        rtn = zts
        Return rtn
    End Function
#End Region

#Region "选择总帐帐套后，所给出的条件信息"
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns every integer from the smallest to the largest kjnd in PubKjqj for the selected
    ''' account set and company. If min is Y and max is Y+2, the list is Y, Y+1, Y+2.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim rtn As List(Of Integer) = Nothing

        ' MIN and MAX collapse the matching rows into a single row, so DISTINCT and ORDER BY do
        ' not change what is returned.
        Dim sql As String = "Select distinct min(kjnd),max(kjnd) "
        sql += vbCrLf & " from PubKjqj"
        sql += vbCrLf & " where zth ='" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " order by 1"

        Me.CurrentMainConfig.MainConn.CommandText = sql
        Dim dt As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable()

        Dim min, max As Integer

        ' No row gives Nothing. A minimum of zero or less also gives Nothing rather than a list.
        If Common.CheckEmpty(dt) Then
        Else
            min = Common.FormatValue(dt.Rows(0)(0), Enums.iDataFormat.Integer)
            max = Common.FormatValue(dt.Rows(0)(1), Enums.iDataFormat.Integer)
            If min <= 0 Then
            Else
                Dim ns As New List(Of Integer)

                For i As Integer = min To max
                    ns.Add(i)
                Next

                rtn = ns
            End If

        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Lists the kjqjxh values for BegYear in ascending order, or Nothing when there are none. This
    ''' query filters on BegYear, while the transfer methods filter on Year.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim rtn As List(Of Integer) = Nothing

        Dim sql As String = "select kjqjxh"
        sql += vbCrLf & " from PubKjqj"
        sql += vbCrLf & " where zth ='" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' and kjnd=" & CurrentRowItem.BegYear
        sql += vbCrLf & " order by 1"

        Me.CurrentMainConfig.MainConn.CommandText = sql
        Dim dt = Me.CurrentMainConfig.MainConn.GetDataTable()

        If Common.CheckEmpty(dt) Then
        Else
            Dim ns As New List(Of Integer)

            For i As Integer = 0 To dt.Rows.Count - 1
                ' Each kjqjxh value is converted to Integer on the way into the list.
                ns.Add(dt.Rows(i).Item(0))
            Next

            rtn = ns
        End If

        Return rtn
    End Function

#End Region

#Region "数据转换器"

#Region "基础类数据转换"
    Protected Overrides Function TransferDefine() As Boolean
        ' All of the work is done by the base class's GetDefineData query.
        Return Me.CurrentTransfer.TranData(Me.GetDefineData)
    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim rtn As Boolean = False
        ' The period list comes from the base class's GetPeriodSQL, called with AnyAccount and 0.
        rtn = Me.CurrentTransfer.TranData(Me.GetPeriodSQL(Enums.ePeriodType.AnyAccount, 0))
        Return rtn
    End Function
#End Region

#Region "总账数据转换"
    '一定要带上单位代码，因为可能要从DataBase表中得到数据

    Protected Overrides Function TransferProject() As Boolean
        ' Each GL_Fzxzl row for the company and year becomes one project. The hierarchy is worked
        ' out from code prefixes within the same lbdm. With codes 01, 0101 and 010101, row 010101
        ' gets parent 0101, level 3 and detail flag 1, while row 01 gets an empty parent, level 1
        ' and detail flag 0.
        Dim sql As String = ""

        sql = "SELECT lbdm" & AppendColName("ProjTypeCode")
        sql += vbCrLf & ",fzdm" & AppendColName("ProjCode")
        sql += vbCrLf & ",fzmc" & AppendColName("ProjName")

        ' The parent is the largest code in the same lbdm that prefixes this row's code, excluding
        ' the code itself. Among 01 and 0101, MAX picks 0101, the closest ancestor.
        sql += vbCrLf & ",(select max(fzdm) "
        sql += vbCrLf & " from GL_Fzxzl"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and lbdm =o.lbdm"
        sql += vbCrLf & " and o.fzdm like fzdm+'%'"
        sql += vbCrLf & " and fzdm <>o.fzdm)" & AppendColName("ProjParentCode")

        ' The level counts every code in the same lbdm that prefixes this code, including the code
        ' itself. This is the number of levels from the root down to this row.
        sql += vbCrLf & ",(select count(*) "
        sql += vbCrLf & " from GL_Fzxzl"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and lbdm =o.lbdm"
        sql += vbCrLf & " and o.fzdm like fzdm+'%')" & AppendColName("ProjLevel")

        ' A code counts as detail (1) only when no other code in the same lbdm starts with it. The
        ' count then equals 1, which is the row itself.
        sql += vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sql += vbCrLf & " from GL_Fzxzl"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and lbdm =o.lbdm"
        sql += vbCrLf & " and fzdm like o.fzdm+'%')" & AppendColName("ProjIsDetail")

        sql += vbCrLf & " FROM GL_Fzxzl o"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(sql)

    End Function

    ''' <summary>
    ''' Runs three queries over the enabled (SFQY = 1) rows of GL_Fzxlb: a count of distinct types,
    ''' the list of type codes, and the transferred type rows.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sql As String = ""
        Dim postProject As New ArrayList
        Dim dt As DataTable

        sql = "SELECT Count(distinct lbdm)"
        sql += vbCrLf & " FROM GL_Fzxlb"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and SFQY =1"

        CurrentRowItem.ItemConn.CommandText = sql
        ' iMaxProjectCount counts the distinct enabled lbdm codes that vProj below holds.
        CurrentRowItem.ExpPara("iMaxProjectCount") = CurrentRowItem.ItemConn.GetValue()


        ' The query has no ORDER BY, so vProj takes the order in which the server returns the
        ' codes. TransferAccount numbers its project-type columns in that same order.
        sql = "SELECT distinct lbdm"
        sql += vbCrLf & " FROM GL_Fzxlb"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and SFQY =1"

        CurrentRowItem.ItemConn.CommandText = sql
        dt = CurrentRowItem.ItemConn.GetDataTable()

        ' With no enabled types, vProj keeps its earlier value, and the count stored above is 0.
        ' TransferAccount's loops then run zero times.
        If Common.CheckEmpty(dt) Then
        Else
            postProject = New System.Collections.ArrayList
            '增加新的项目类型
            For i As Integer = 0 To dt.Rows.Count - 1
                postProject.Add(dt.Rows(i)(0))
            Next

            CurrentRowItem.ExpPara("vProj") = postProject

        End If


        ' Rows that share an lbdm collapse into one row, and MAX(lbmc) chooses a single name for
        ' it.
        sql = "SELECT lbdm" & AppendColName("ProjTypeCode")
        sql += vbCrLf & ",max(lbmc)" & AppendColName("ProjTypeName")
        sql += vbCrLf & " FROM GL_Fzxlb"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and SFQY =1"
        sql += vbCrLf & " group BY lbdm"
        sql += vbCrLf & " ORDER BY 1"

        Return Me.CurrentTransfer.TranData(sql)


    End Function

    ''' <summary>
    ''' Produces one row per kmdm, kmxz, yefx and fzhs combination. An account code whose fzhs
    ''' differs between rows therefore appears more than once. AcctDC is 1 when yefx is 'J' and -1
    ''' for any other value.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sql As String = ""

        sql = "SELECT kmdm" & AppendColName("AcctCode")
        sql += vbCrLf & ",max(kmmc)" & AppendColName("AcctName")
        sql += vbCrLf & ",kmxz" & AppendColName("AcctCate")
        sql += vbCrLf & ",case when yefx= 'J' then 1 else -1 end" & AppendColName("AcctDC")
        sql += vbCrLf & ",0"

        ' Builds "0 + case … + case …" with one term per entry in vProj. Each term matches fzhs as
        ' a comma-delimited list. For fzhs ',01,03,' and vProj 01, 02, 03, the sum is 0+1+0+1 = 2.
        For i As Integer = 0 To CurrentRowItem.ExpPara("iMaxProjectCount") - 1
            sql += vbCrLf & " + case when fzhs like '%," & CurrentRowItem.ExpPara("vProj")(i).ToString.Trim & ",%' then 1 else 0 end "
        Next
        sql += vbCrLf & AppendColName("AcctProjCount")

        '项目
        For i As Integer = 0 To CurrentRowItem.ExpPara("iMaxProjectCount") - 1
            sql += vbCrLf & ",case when fzhs like '%," & CurrentRowItem.ExpPara("vProj")(i).ToString.Trim & ",%' then '" & CurrentRowItem.ExpPara("vProj")(i).ToString.Trim & "' else NULL end "
            Select Case i
                Case 1
                    sql += vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 2
                    sql += vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 3
                    sql += vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 4
                    sql += vbCrLf & AppendColName("AcctProjTypeCode4")
                Case 5
                    sql += vbCrLf & AppendColName("AcctProjTypeCode5")
                Case 6
                    sql += vbCrLf & AppendColName("AcctProjTypeCode6")
            End Select
        Next

        sql += vbCrLf & " FROM GL_Kmxx "
        sql += vbCrLf & " where zth ='" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " group by kmdm,kmxz,yefx,fzhs"
        sql += vbCrLf & " Order By 1"

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Computes the opening balance as of BegPeriod: ncj - ncd, plus yjN - ydN for each earlier
    ''' period. The result is negated when yefx is not 'J'. For BegPeriod 3 this is ncj - ncd + yj1
    ''' - yd1 + yj2 - yd2. For BegPeriod 1 it is ncj - ncd alone.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim sql As String = ""

        sql = "select kmdm" & AppendColName("AcctCode")
        ' The outer select passes through fzdm0 to fzdm10. Indexes 1 to 6 are named ProjCode1 to
        ' ProjCode6.
        For i As Integer = 0 To 10
            sql += vbCrLf & ",fzdm" & i
            Select Case i
                Case 1
                    sql += vbCrLf & AppendColName("ProjCode1")
                Case 2
                    sql += vbCrLf & AppendColName("ProjCode2")
                Case 3
                    sql += vbCrLf & AppendColName("ProjCode3")
                Case 4
                    sql += vbCrLf & AppendColName("ProjCode4")
                Case 5
                    sql += vbCrLf & AppendColName("ProjCode5")
                Case 6
                    sql += vbCrLf & AppendColName("ProjCode6")
            End Select

        Next

        sql += vbCrLf & ",sum(fAmt)" & AppendColName("BegBal")
        sql += vbCrLf & ",sum(fQty)" & AppendColName("BegQty")

        sql += vbCrLf & " from ("
        sql += vbCrLf & vbCrLf
        '金额
        sql += vbCrLf & " SELECT k.kmdm"
        ' First branch: amounts (yeblx 'B') rolled up to each GL_Kmxx code. Every GL_Yeb row whose
        ' kmdm starts with the trimmed account code is counted, so account 1001 totals 1001,
        ' 100101 and 100102. The fzdm columns are blanked so these rows group separately from rows
        ' that carry auxiliary codes.
        For i As Integer = 0 To 10
            sql += vbCrLf & ",''  fzdm" & i
        Next

        sql += vbCrLf & ",sum(y.ncj - y.ncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sql += vbCrLf & " + y.yj" & i & " - y.yd" & i
        Next
        sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        '数量
        sql += vbCrLf & ",0 fQty"
        sql += vbCrLf & " from GL_Yeb y "
        sql += vbCrLf & " , GL_Kmxx k "
        sql += vbCrLf & " where y.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and y.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and y.yeblx = 'B'"
        sql += vbCrLf & " and k.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and k.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and y.kmdm like rtrim(k.kmdm) + '%'"
        sql += vbCrLf & " group by k.kmdm,k.yefx"

        sql += vbCrLf & vbCrLf & " Union All" & vbCrLf
        sql += vbCrLf & " SELECT k.kmdm"
        ' Second branch: the same roll-up over yeblx 'S' rows. The result fills fQty, and fAmt is
        ' set to 0.
        For i As Integer = 0 To 10
            sql += vbCrLf & ",'' fzdm" & i
        Next
        sql += vbCrLf & ",0 fAmt"
        '数量
        sql += vbCrLf & ",sum(y.ncj - y.ncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sql += vbCrLf & " + y.yj" & i & " - y.yd" & i
        Next
        sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"

        sql += vbCrLf & " from GL_Yeb y "
        sql += vbCrLf & " , GL_Kmxx k "
        sql += vbCrLf & " where y.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and y.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and y.yeblx = 'S'"
        sql += vbCrLf & " and k.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and k.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and y.kmdm like rtrim(k.kmdm) + '%'"
        sql += vbCrLf & " group by k.kmdm,k.yefx"

        sql += vbCrLf & vbCrLf & " Union All" & vbCrLf
        '有项目
        sql += vbCrLf & " SELECT k.kmdm"
        ' Third branch: amounts broken down by auxiliary code. GL_Yeb is joined to GL_Kmxx on the
        ' exact kmdm, not by prefix. There is no GROUP BY, so each GL_Yeb row comes through on its
        ' own, and the outer query sums them.
        For i As Integer = 0 To 10
            sql += vbCrLf & ",fzdm" & i
        Next
        sql += vbCrLf & ",(y.ncj - y.ncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sql += vbCrLf & " + y.yj" & i & " - y.yd" & i
        Next
        sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        '数量
        sql += vbCrLf & ",0 fQty"

        sql += vbCrLf & " from GL_Yeb y "
        sql += vbCrLf & " inner Join GL_Kmxx k On y.kmdm = k.kmdm and y.gsdm=k.gsdm and y.kjnd='" & CurrentRowItem.Year & "' and k.kjnd=y.kjnd and y.zth=k.zth"
        sql += vbCrLf & " where y.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and y.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and y.yeblx = 'B'"
        sql += vbCrLf & " and ("
        ' Builds "( y.fzdm0 <> '' or y.fzdm1 <> '' … or y.fzdm10 <> '' )". A row is kept when at
        ' least one of its auxiliary codes is set.
        For i As Integer = 0 To 10
            sql += vbCrLf & IIf(i = 0, " ", " or ")
            sql += vbCrLf & " y.fzdm" & i & " <> ''"
        Next
        sql += vbCrLf & " )"

        sql += vbCrLf & vbCrLf & " Union All" & vbCrLf
        sql += vbCrLf & " SELECT k.kmdm"
        ' Fourth branch: the quantity counterpart of the third branch, reading yeblx 'S' rows into
        ' fQty.
        For i As Integer = 0 To 10
            sql += vbCrLf & ",fzdm" & i
        Next
        sql += vbCrLf & ",0 fAmt"
        '数量
        sql += vbCrLf & ",(y.ncj - y.ncd "
        For i As Integer = 1 To CurrentRowItem.BegPeriod - 1
            sql += vbCrLf & " + y.yj" & i & " - y.yd" & i
        Next
        sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"

        sql += vbCrLf & " from GL_Yeb y "
        sql += vbCrLf & " inner Join GL_Kmxx k On y.kmdm = k.kmdm and y.gsdm=k.gsdm and y.kjnd='" & CurrentRowItem.Year & "' and k.kjnd=y.kjnd and y.zth=k.zth"
        sql += vbCrLf & " where y.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and y.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"
        sql += vbCrLf & " and y.yeblx = 'S'"
        sql += vbCrLf & " and ("
        For i As Integer = 0 To 10
            sql += vbCrLf & IIf(i = 0, " ", " or ")
            sql += vbCrLf & " y.fzdm" & i & " <> ''"
        Next
        sql += vbCrLf & " )"

        sql += vbCrLf & vbCrLf & " ) a"

        ' The outer query groups by kmdm and all eleven fzdm columns. This merges the amount and
        ' quantity rows that share an account and an auxiliary combination.
        sql += vbCrLf & " group by kmdm"

        For i As Integer = 0 To 10
            sql += vbCrLf & ",fzdm" & i
        Next

        sql += vbCrLf & " order by kmdm"

        For i As Integer = 0 To 10
            sql += vbCrLf & ",fzdm" & i
        Next

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Runs one query per period from BegPeriod to EndPeriod. Each query yields the signed opening
    ''' balance before period i, plus period i's yj and yd as debit and credit. Amounts come from
    ''' 'B' rows and quantities from 'S' rows. The movements are not sign-adjusted the way the
    ''' opening balance is. For i = 4, the opening balance sums through yj3 - yd3, and the movement
    ''' uses yj4 and yd4.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        '优化查询 2008.04.12
        Dim sql As String = ""
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            '金额
            sql = "select kmdm" & AppendColName("Code")
            ' The period is written into each query as a literal, so each query's rows carry their
            ' own IntPeriod.
            sql += vbCrLf & "," & i & AppendColName("IntPeriod")
            sql += vbCrLf & ",sum(fAmt)" & AppendColName("BegBal")
            sql += vbCrLf & ",sum(fQty)" & AppendColName("BegQty")
            sql += vbCrLf & ",sum(jf)" & AppendColName("DebitBal")
            sql += vbCrLf & ",sum(df)" & AppendColName("CreditBal")
            '数量
            sql += vbCrLf & ",sum(jfsl)" & AppendColName("DebitQty")
            sql += vbCrLf & ",sum(dfsl)" & AppendColName("CreditQty")
            sql += vbCrLf & " from ("
            sql += vbCrLf & vbCrLf
            '金额
            sql += vbCrLf & " SELECT k.kmdm"
            sql += vbCrLf & ",sum(y.ncj - y.ncd "
            For j As Integer = 1 To i - 1
                sql += vbCrLf & " + y.yj" & j & " - y.yd" & j
            Next
            sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            '数量
            sql += vbCrLf & ",0 fQty"
            sql += vbCrLf & ",sum(y.yj" & i & ") as jf"
            sql += vbCrLf & ",sum(y.yd" & i & ") as df"
            sql += vbCrLf & ",0 as jfsl"
            sql += vbCrLf & ",0 as dfsl"
            sql += vbCrLf & " from GL_Yeb y "
            sql += vbCrLf & " , GL_Kmxx k "
            sql += vbCrLf & " where y.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            sql += vbCrLf & " and y.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
            sql += vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"
            sql += vbCrLf & " and y.yeblx = 'B'"
            sql += vbCrLf & " and k.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            sql += vbCrLf & " and k.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
            sql += vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
            sql += vbCrLf & " and y.kmdm like rtrim(k.kmdm) + '%'"
            sql += vbCrLf & " group by k.kmdm,k.yefx"

            sql += vbCrLf & vbCrLf & " Union All" & vbCrLf
            sql += vbCrLf & " SELECT k.kmdm"
            sql += vbCrLf & ",0 fAmt"
            '数量
            sql += vbCrLf & ",sum(y.ncj - y.ncd "
            For j As Integer = 1 To i - 1
                sql += vbCrLf & " + y.yj" & j & " - y.yd" & j
            Next
            sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sql += vbCrLf & ",0 as jf"
            sql += vbCrLf & ",0 as df"
            sql += vbCrLf & ",sum(y.yj" & i & ") as jfsl"
            sql += vbCrLf & ",sum(y.yd" & i & ") as dfsl"

            sql += vbCrLf & " from GL_Yeb y "
            sql += vbCrLf & " , GL_Kmxx k "
            sql += vbCrLf & " where y.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            sql += vbCrLf & " and y.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
            sql += vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"
            sql += vbCrLf & " and y.yeblx = 'S'"
            sql += vbCrLf & " and k.gsdm = '" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            sql += vbCrLf & " and k.zth = '" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
            sql += vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
            sql += vbCrLf & " and y.kmdm like rtrim(k.kmdm) + '%'"
            sql += vbCrLf & " group by k.kmdm,k.yefx"

            sql += vbCrLf & ") a"
            sql += vbCrLf & " group by kmdm "
            sql += vbCrLf & " order by 1,2"
            ' The first period calls TranData with one argument, and later periods pass True as a
            ' second argument. The first failure returns False, and the remaining periods are not
            ' run.
            If i = CurrentRowItem.BegPeriod Then
                If Not Me.CurrentTransfer.TranData(sql) Then Return False
            Else
                If Not Me.CurrentTransfer.TranData(sql, True) Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' pzrq is read as an eight-character date and rewritten with dashes. The last two characters
    ''' of kjqj give the period. pzh is split after its fourth character: "ABCD12" becomes VchGroup
    ''' "ABCD" and GroupNum "12", with both parts trimmed.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sql As String = ""

        sql = "SELECT NULL" & AppendColName("Flag")
        sql += vbCrLf & ",left(m.pzrq,4) +'-' + substring(m.pzrq,5,2) + '-' + substring(m.pzrq,7,2)" & AppendColName("MakeDate")
        sql += vbCrLf & ",right(m.kjqj,2)" & AppendColName("IntPeriod")
        sql += vbCrLf & ",rtrim(left(m.pzh,4))" & AppendColName("VchGroup")
        sql += vbCrLf & ",ltrim(right(m.pzh,Len(m.pzh)-4))" & AppendColName("GroupNum")
        sql += vbCrLf & ",m.fjzs" & AppendColName("AttachmentCount")
        sql += vbCrLf & ",b.kmdm" & AppendColName("AcctCode")
        '不支持bmdm
        sql += vbCrLf & ",b.bmdm"

        '所有辅助项
        sql += vbCrLf & ",b.xmdm"
        ' These auxiliary code columns have no AppendColName alias, so they keep their source
        ' column names.
        sql += vbCrLf & ",b.zydm"
        sql += vbCrLf & ",b.wldm"

        sql += vbCrLf & ",b.fzdm4"
        sql += vbCrLf & ",b.fzdm5"
        sql += vbCrLf & ",b.fzdm6"
        sql += vbCrLf & ",b.fzdm7"
        sql += vbCrLf & ",b.fzdm8"
        sql += vbCrLf & ",b.fzdm9"
        sql += vbCrLf & ",b.fzdm10"

        sql += vbCrLf & ",b.zy" & AppendColName("Summary")
        ' Amount and quantity go to the debit columns when jdbz is '借' and to the credit columns
        ' when it is '贷'. Any other jdbz value gives 0 in both.
        sql += vbCrLf & ",case when b.jdbz='借' then b.je else 0 end" & AppendColName("DebitBal")
        sql += vbCrLf & ",case when b.jdbz='贷' then b.je else 0 end" & AppendColName("CreditBal")
        sql += vbCrLf & ",case when b.jdbz='借' then b.sl else 0 end" & AppendColName("DebitQty")
        sql += vbCrLf & ",case when b.jdbz='贷' then b.sl else 0 end" & AppendColName("CreditQty")
        sql += vbCrLf & ",m.sr" & AppendColName("MakeUser")
        sql += vbCrLf & " From GL_Pzml m"
        ' Header and lines are matched on gsdm, zth, kjqj, pzly and pzh.
        sql += vbCrLf & " Inner join GL_Pznr b on m.gsdm=b.gsdm and m.zth=b.zth and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "

        sql += vbCrLf & " where m.zth ='" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
        sql += vbCrLf & " and m.gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        ' The range is a string comparison on kjqj. The bounds are the four-digit year followed by
        ' two-digit periods, so BegPeriod 3 to EndPeriod 5 compares against year+"03" and
        ' year+"05".
        sql += vbCrLf & " and (m.kjqj between '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.Year, "0000") & Format(CurrentRowItem.EndPeriod, "00") & "') "
        ' Only vouchers with a non-blank jzr are taken.
        sql += vbCrLf & " and rtrim(m.jzr)<>''"
        ' Lines of one voucher stay together and come out in flh order.
        sql += vbCrLf & " order by m.kjqj,m.pzh,b.flh"

        Return Me.CurrentTransfer.TranData(sql)
    End Function
#End Region

#Region "外部数据转换"

    '获取大类后，要先处理i.lblx 的类型定位，很有可能是两级以上

#Region "IC"

    Protected Overrides Function TransferICCate() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim sql As String = ""

        '物料属性

        sql = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function


    Protected Overrides Function TransferICBal() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sql As String = ""


        Return Me.CurrentTransfer.TranData(sql)
    End Function
#Region "分录"
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function
#End Region

#End Region

#Region "工资"

    Protected Overrides Function TransferWage() As Boolean
        Dim sql As String = ""

        Return Me.CurrentTransfer.TranData(sql)
    End Function

#End Region

#Region "FA"

    ''' <summary>
    ''' Builds the same prefix-based parent, level and detail flag as TransferProject, this time
    ''' over FA_Gdlb lbdm codes. It filters only on gsdm, with no year condition.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sql As String = ""

        sql = "select lbdm" & AppendColName("FACode")
        sql += vbCrLf & ",lbmc" & AppendColName("FAName")
        sql += vbCrLf & ",(select max(lbdm) "
        sql += vbCrLf & " from FA_Gdlb"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and o.lbdm like lbdm+'%'"
        sql += vbCrLf & " and lbdm <>o.lbdm)" & AppendColName("FAParent")

        sql += vbCrLf & ",(select count(*) "
        sql += vbCrLf & " from FA_Gdlb"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and o.lbdm like lbdm+'%')" & AppendColName("FALevel")

        sql += vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sql += vbCrLf & " from FA_Gdlb"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " and lbdm like o.lbdm+'%')" & AppendColName("FAIsDetail")
        sql += vbCrLf & " from FA_Gdlb o"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " order by 1"
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sql As String = ""

        ' ksrq is rewritten with dashes, the same way as the voucher date. yjnx is multiplied by
        ' 12 before it goes into FAYear. FAUnit is always blank.
        sql = "select c.lbdm" & AppendColName("FACate")
        sql += vbCrLf & ",c.kpbh" & AppendColName("FACardNO")
        sql += vbCrLf & ",c.gddm" & AppendColName("FACode")
        sql += vbCrLf & ",c.gdmc" & AppendColName("FAName")
        sql += vbCrLf & ",c.gdgg" & AppendColName("FAModel")
        '单位
        sql += vbCrLf & ",''" & AppendColName("FAUnit")
        sql += vbCrLf & ",c.gdsl" & AppendColName("FAQty")
        sql += vbCrLf & ",left(c.ksrq,4) +'-' + substring(c.ksrq,5,2) + '-' + substring(c.ksrq,7,2)" & AppendColName("FADate")
        ' The method name is looked up in FA_Zjff by the card's zjff code within the same company.
        sql += vbCrLf & ",(select zjffmc from FA_Zjff where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' and zjffdm=c.zjff)" & AppendColName("FADeprMethod")
        sql += vbCrLf & ",c.yjnx*12" & AppendColName("FAYear")
        sql += vbCrLf & ",c.yz" & AppendColName("FAOrgValue")
        sql += vbCrLf & ",c.ljzj" & AppendColName("FASumDepr")
        sql += vbCrLf & ",c.jczl" & AppendColName("FARate")

        sql += vbCrLf & " from FA_kp c"
        sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
        sql += vbCrLf & " order by 1,2"
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Builds one SELECT per period and joins them with UNION ALL. Period i selects the columns ZJL
    ''' and ZJ followed by i as two digits, so period 7 reads z.ZJL07 and z.ZJ07. Cards with zero
    ''' depreciation in a period are left out of that period.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sql As String = ""

        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            If sql <> "" Then
                sql += vbCrLf & vbCrLf & " union all"
            End If
            sql += vbCrLf & " select " & i & AppendColName("FAPeriod")
            ' FADate is that period's jsrq from PubKjqj, rewritten with dashes.
            sql += vbCrLf & ",(select left(jsrq,4) +'-' + substring(jsrq,5,2) + '-' + right(jsrq,2) "
            sql += vbCrLf & " from PubKjqj"
            sql += vbCrLf & " where gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            sql += vbCrLf & " and zth ='" & Common.FormatValue(CurrentRowItem.ExpPara("vAcct.Item(0)"), Enums.iDataFormat.String) & "'"
            sql += vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
            sql += vbCrLf & " and kjqjxh =" & i
            sql += vbCrLf & ")" & AppendColName("FADate")
            sql += vbCrLf & ",k.kpbh" & AppendColName("FACardNo")
            sql += vbCrLf & ",k.yz" & AppendColName("FABegOrgValue")
            sql += vbCrLf & ",z.ZJL" & Format(i, "00") & AppendColName("FACurRate")
            sql += vbCrLf & ",z.ZJ" & Format(i, "00") & AppendColName("FACurDepr")
            sql += vbCrLf & ",''" & AppendColName("FAGroup")
            sql += vbCrLf & ",''" & AppendColName("FAGroupNum")
            sql += vbCrLf & " from FA_Zjfp z"
            sql += vbCrLf & " inner join FA_kp k on z.gsdm=k.gsdm and z.gddm=k.gddm"
            sql += vbCrLf & " where z.gsdm ='" & CurrentRowItem.ExpPara("m_PK_Corp") & "'"
            sql += vbCrLf & " and z.kjnd ='" & CurrentRowItem.Year & "'"
            sql += vbCrLf & " and z.zj" & Format(i, "00") & " <> 0 "
        Next

        ' A single ORDER BY comes after the last union part and sorts the whole set by period,
        ' then by card number.
        sql += vbCrLf & vbCrLf & " order by 1,3"
        Return Me.CurrentTransfer.TranData(sql)

    End Function
#End Region

#End Region

#End Region

#Region "注册表搜索"
    ''' <summary>
    ''' Finds the first Uninstall entry (native view, then the 32-bit view) whose DisplayName is Like
    ''' LikeName, and gives its name, version and install folder. Nothing found leaves the arguments
    ''' as they were. As in the other plug-ins, a version inside the name is cut from it and a
    ''' leading V is cut from the version.
    ''' </summary>
    Protected Shared Sub SearchRegedit(ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String, ByRef InstallPath As String)
        ' The native Uninstall key is searched first, then the Wow6432Node key.
        For Each strzcb As String In New String() {"Software\Microsoft\Windows\CurrentVersion\Uninstall", "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strzcb)
            If regKey Is Nothing Then Continue For
            Dim myreg As Microsoft.Win32.RegistryKey = Nothing
            Try
                For Each strname As String In regKey.GetSubKeyNames()
                    ' The previous subkey is closed before the next one opens, so at most one
                    ' subkey handle is held at a time.
                    If myreg IsNot Nothing Then myreg.Close()
                    myreg = regKey.OpenSubKey(strname)
                    If myreg Is Nothing Then Continue For
                    Dim strtemp As String = CStr(myreg.GetValue("DisplayName", ""))
                    ' This uses the Visual Basic Like operator, so LikeName can contain the *, ?
                    ' and # wildcards.
                    If Not (strtemp Like LikeName) Then Continue For
                    DisplayName = strtemp
                    DisplayVersion = CStr(myreg.GetValue("DisplayVersion", "")).Trim()
                    InstallPath = CStr(myreg.GetValue("InstallLocation", "")).Trim()
                    If DisplayVersion <> "" Then
                        ' A DisplayName of "Tool V2" with DisplayVersion "V2" becomes name "Tool"
                        ' and version "2".
                        If DisplayName.Contains(DisplayVersion) Then DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                        If DisplayVersion.ToUpper().StartsWith("V") Then DisplayVersion = DisplayVersion.Substring(1)
                    End If
                    ' Returning from inside the Try still runs the Finally block, which closes
                    ' both keys, and it skips the remaining registry view.
                    Return
                Next
            Finally
                If myreg IsNot Nothing Then myreg.Close()
                regKey.Close()
            End Try
        Next
    End Sub
#End Region

End Class
