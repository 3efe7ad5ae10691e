' Reads general-ledger and fixed-asset data from an Oracle database and hands each data set to the
' transfer pipeline inherited from LibFinCollect. Initial registers the check rules.
' InstallResults and AutoGet find the server from a current-user registry key, and GetAccounts
' lists the ledger sets, giving each one its own connection. GetYears and GetPeriods then find
' which years and months have vouchers. Each Transfer method builds Oracle SQL text, qualifies
' every table through fn_TbName with the selected set's dbname, and passes the text to
' CurrentTransfer.TranData. m_PK_Corp stays empty until TransferDefine runs, and vProj and
' iMaxProjectCount stay unset until TransferProjectType runs, so the queries that read them depend
' on that order of calls.
Option Strict Off
Option Explicit On

Imports Core
Imports Objects
Imports System
Imports Microsoft.Win32
Imports Std
Imports Core.Enums
Imports Objects.Define
Imports DataProvider
Imports Core.DataProvider
Public Class AY2000Oracle97
    Inherits LibFinCollect

    ''' <summary>
    ''' Trimmed ztbh value read by getPK_Corp during TransferDefine. Most later queries compare gsdm
    ''' against it alongside the '' and '_' alternatives.
    ''' </summary>
    Public m_PK_Corp As String

    ''' <summary>
    ''' ArrayList of the category codes found by the first query in TransferProjectType, kept in the
    ''' order the rows came back. TransferAccount indexes it from 0 to iMaxProjectCount - 1.
    ''' </summary>
    Dim vProj As Object
    ''' <summary>
    ''' Number of entries in vProj. It is 0 when TransferProjectType's first query returned nothing,
    ''' which makes TransferAccount emit no per-category columns.
    ''' </summary>
    Dim iMaxProjectCount As Integer


    Protected Overrides Sub Initial()

        ' Marks the configuration as Oracle. Every query in this class uses Oracle syntax such as
        ' ||, substr, nvl and length.
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.ORACLE

        'CheckMode
        '--check
        '101-期初试算不平衡标志(sys4w.mdb pzml)（自定义信息）
        '104-凭证金额不平衡标志(sys4w.mdb pzmlnr)
        '105-“金额记录”没有勾选需要核算的明细科目
        '106-凭证类型（1,平衡;2,不平衡）
        '108- 三栏式会计账，其相关辅助项目/账モ⒊　（无相关项目，凭证有项目）以“个人核算”为例
        '       即:科目 information_Scheme_person中代码未设定核算为表user.cbs_person的代码
        '109- 三栏式会计账，其相关辅助项目/账モ⒊　（有相关项目，凭证项目名称在相关项目中不存在）以“个人核算”为例
        '       即:科目 information_Scheme_person中代码不为空且不为表display_person的代码
        '110- 三栏式会计账，其相关辅助项目/账モ⒊　（有相关项目，凭证项目与相关项目不匹配）, 目前此项工作由系统自动完成，不需要进行此类检查。


        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "GL_Kmxx"))
        ' Each Checker pairs a check code with the source table it runs against. A code may be
        ' registered once per table, so 105 and 110 each appear for both GL_Kmxx and GL_kmye.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_Kmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_kmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_Kmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_kmye"))

        ' Check 101 is registered with an empty table name, so it is not bound to a single table.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
        ' 108 and 109 are each registered against five tables. The first four are shared, and only
        ' the last differs: GL_Fzxzl for 108, GL_Fzxlb for 109.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubBmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Xmzl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubZyxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubKszl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Fzxzl"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubBmxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "GL_Xmzl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubZyxx"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubKszl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "GL_Fzxlb"))

        ' Check 106 covers both voucher tables that TransferVoucher joins.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pzml"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pznr"))

        ' Fixed-asset checks go to the separate FAChecker list and name the same tables that the
        ' FA transfer methods read.
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_kp"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_Zjff"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "FA_Gdlb"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_Zjfp"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_kp"))
    End Sub


    ''' <summary>
    ''' Fills the connection settings only when the search result carries a parameter. bIsFromFile
    ''' is never set to True, so the function returns False on every path.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean

        Dim ServerName As String
        Dim bIsFromFile As Boolean = False

        ' When Parameter is empty, the connection settings are left untouched.
        If Not Me.CurrentSearchResult.Parameter = "" Then
            ' Reads the ServerName value under the program's key in HKEY_CURRENT_USER through
            ' RegistryHelper.
            ServerName = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
            If Not ServerName = "" Then
                ' A non-empty registry server also supplies the user name. Otherwise the
                ' search-result parameter becomes the server and User is left as it was.
                Me.CurrentMainConfig.ConnectParamter.Server = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
                Me.CurrentMainConfig.ConnectParamter.User = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
            Else
                ServerName = CurrentSearchResult.Parameter
            End If
            ' Both branches end here. In the registry branch ServerName still holds the registry
            ' value, so Server is assigned the same text twice.
            Me.CurrentMainConfig.ConnectParamter.Server = ServerName
            bIsFromFile = False
        Else
            '没有文件

        End If
        Return bIsFromFile
    End Function

    ''' <summary>
    ''' Builds the list of detected installations from one registry read. It returns an empty list
    ''' when the value read is empty, and otherwise exactly one SearchParameter pairing a fixed
    ''' label with the server name.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of SearchParameter)
        Dim ResultList As New List(Of SearchParameter)
        Dim ServerName As String
        Dim sFileName As String
        ServerName = ""
        ServerName = RegistryHelper.GetValue(Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
        If (ServerName <> "") Then
            sFileName = "安易2000ERP"
            ResultList.Add(New SearchParameter(sFileName, ServerName))
        End If

        Return ResultList
    End Function

    ''' <summary>
    '''  anyi2000_2005  一帐套一数据库
    '''  anyisys 里面   anyigl   先        
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim dt As DataTable
        Dim i As Integer
        Dim Count As Integer
        Dim tempAccount As FinRowItem
        Dim AccountList As New List(Of Std.FinRowItem)
        Dim sql As String

        ' Points the main connection at the anyisys database first. Both the registry query below
        ' and the non-FromFin branch run on this switched connection.
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, "anyisys")
        ' Two ways to find ledger sets. FromFin reads the anyisys.AnyiGL table and falls back to a
        ' database listing if that is empty; any other load mode goes straight to the database
        ' listing.
        If AccountLoadCate = StdEnum.LoadCate.FromFin Then
            ' Columns are zth, zth|ztmc, ztmc and dbname. Column 0 becomes Code, column 2 becomes
            ' Name and CompanyName, and column 3 becomes dbname. For example, a row
            ' ('001','001|Main','Main','GL001') gives Code 001, Name Main and dbname GL001.
            sql = "SELECT zth"
            sql += ",rtrim(zth||'|'||ztmc)"
            sql += ",rtrim(ztmc) "
            sql += ",rtrim(dbname)"
            sql += " FROM  anyisys.AnyiGL"
            sql += " ORDER BY 1"
            Me.CurrentMainConfig.MainConn.CommandText = sql
            dt = Me.CurrentMainConfig.MainConn.GetDataTable
            ' An empty AnyiGL result switches the connection to master and asks
            ' SQLOperator.GetDataBases for databases, passing GL_ZTCS.
            If (Common.CheckEmpty(dt)) Then
                Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, "master")
                dt = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")
                If Common.CheckEmpty(dt) Then
                    Count = 0
                Else
                    Count = dt.Rows.Count
                End If
                For i = 0 To Count - 1
                    tempAccount = New FinRowItem
                    tempAccount.Code = Common.FormatValue(dt.Rows(i).Item(0), DataType:=Enums.iDataFormat.iString)
                    tempAccount.Name = Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString)
                    ' In this listing branch both CompanyName and dbname are read from column 2,
                    ' the same column as Name.
                    tempAccount.ExpPara.Add("CompanyName", Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString))
                    tempAccount.ExpPara.Add("dbname", Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString))
                    ' Each ledger set gets its own ItemConn, cloned from the main connection with
                    ' the database switched to its dbname. Code that reads CurrentRowItem.ItemConn
                    ' later talks to that database.
                    tempAccount.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, CStr(tempAccount.ExpPara.Item("dbname")))
                    AccountList.Add(tempAccount)
                Next
            Else
                ' Count comes straight from the rows here because CheckEmpty has already ruled out
                ' an empty table.
                Count = dt.Rows.Count
                For i = 0 To Count - 1
                    tempAccount = New FinRowItem

                    tempAccount.Code = Common.FormatValue(dt.Rows(i).Item(0), DataType:=Enums.iDataFormat.iString)
                    tempAccount.Name = Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString)
                    tempAccount.ExpPara.Add("CompanyName", Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString))
                    tempAccount.ExpPara.Add("dbname", Common.FormatValue(dt.Rows(i).Item(3), DataType:=Enums.iDataFormat.iString))
                    tempAccount.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, CStr(tempAccount.ExpPara.Item("dbname")))
                    AccountList.Add(tempAccount)
                Next
            End If
        Else
            ' Outside FromFin mode the listing runs on the connection already switched to anyisys,
            ' not master.
            dt = SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "GL_ZTCS")

            If Common.CheckEmpty(dt) Then
                Count = 0
            Else
                Count = dt.Rows.Count
            End If
            For i = 0 To Count - 1
                tempAccount = New FinRowItem
                tempAccount.Code = Common.FormatValue(dt.Rows(i).Item(0), DataType:=Enums.iDataFormat.iString)
                tempAccount.Name = Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString)
                tempAccount.ExpPara.Add("CompanyName", Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString))
                ' As in the fallback above, dbname repeats the value in column 2.
                tempAccount.ExpPara.Add("dbname", Common.FormatValue(dt.Rows(i).Item(2), DataType:=Enums.iDataFormat.iString))
                tempAccount.ItemConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, CStr(tempAccount.ExpPara.Item("dbname")))
                AccountList.Add(tempAccount)

            Next
        End If

        Return AccountList
    End Function


    Private Function getPK_Corp() As String
        Dim sql As String
        ' Runs on the selected set's ItemConn. GetValue yields a single value, so if GL_ZTCS holds
        ' several distinct ztbh values, only the one GetValue picks is used.
        sql = "select distinct ztbh from " & fn_TbName("GL_ZTCS")
        Me.CurrentRowItem.ItemConn.CommandText = sql
        Return Me.CurrentRowItem.ItemConn.GetValue.ToString.Trim
    End Function

    ''' <summary>
    ''' 如果已经做出本系统，则原有库就不再使用，因为以后再接口，肯定需要采用新数据库，否则设置表结构将会有问题，所以，获取的时候，因为只支持一套账套，
    ''' 则默认一个数据库，不再重复获取
    ''' </summary>
    ''' <param name="sTable"></param>
    ''' <param name="sAliasName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        ' If reading dbname raises an error, the error is ignored and the function returns
        ' whatever result was assigned by then.
        On Error Resume Next
        ' Qualifies the table with the set's dbname as its owner, for example "GL001.GL_Kmxx".
        ' Callers often pass the alias inside sTable, as in "GL_Kmxx k"; that text is trimmed and
        ' kept as is, giving "GL001.GL_Kmxx k".
        fn_TbName = CStr(Me.CurrentRowItem.ExpPara.Item("dbname")) & "." & Trim(sTable)
        If sAliasName <> "" Then
            ' With sAliasName "b" the result is "GL001.GL_Kmxx b", the same form as an alias
            ' passed inside sTable.
            fn_TbName = fn_TbName & " " & sAliasName
        End If

    End Function

    Protected Overrides Function GetCompanyName() As String
        ' Returns the CompanyName entry that GetAccounts stored for the selected set.
        Return (Me.CurrentRowItem.ExpPara.Item("CompanyName"))
    End Function

    ''' <summary>
    ''' Finds the lowest and highest year among vouchers and returns every year between them. Years
    ''' without vouchers inside that range are still listed, so min 2018 and max 2020 give 2018,
    ''' 2019, 2020.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim YearList As New List(Of Integer)
        Dim I As Integer
        Dim endYear As Integer
        Dim startYear As Integer
        Dim sSQL As String, gsdm As String
        Dim data As DataTable

        sSQL = "select ztbh from " & fn_TbName("GL_ZTCS")
        ' Uses MainConn rather than ItemConn. The dbname qualifier from fn_TbName lets the main
        ' connection reach the set's tables.
        Me.CurrentMainConfig.MainConn.CommandText = sSQL
        gsdm = Common.FormatValue(Me.CurrentMainConfig.MainConn.GetValue, DataType:=Enums.iDataFormat.iString)
        ' The year is the first four characters of kjqj. Only vouchers with zt <> 0 and a kjqj
        ' longer than four characters count.
        sSQL = "select distinct min(substr(kjqj,1,4)),max(substr(kjqj,1,4)) "
        sSQL += vbCrLf & " from " & fn_TbName("GL_Pzml")
        sSQL += vbCrLf & " where zt <> 0 and length(kjqj) > 4"
        ' The gsdm filter is added only when ztbh was found. It then accepts rows marked '' or '_'
        ' as well as rows for that ztbh.
        If gsdm <> "" Then
            sSQL += vbCrLf & " and (gsdm='' or gsdm='_' or gsdm='" & gsdm & "')"
        End If

        sSQL += vbCrLf & " order by 1"

        Me.CurrentMainConfig.MainConn.CommandText = sSQL
        data = Me.CurrentMainConfig.MainConn.GetDataTable
        ' MIN/MAX always return one row, so the real "no vouchers" case is a NULL in the first
        ' column. It yields an empty list.
        If IsNothing(data) OrElse data.Rows.Count = 0 OrElse IsDBNull(data.Rows(0).Item(0)) Then
            Return YearList
        End If
        ' FormatValue converts the text year to an integer before it is used as a loop bound.
        startYear = Common.FormatValue(data.Rows(0).Item(0), DataType:=Enums.iDataFormat.iInteger)
        endYear = Common.FormatValue(data.Rows(0).Item(1), DataType:=Enums.iDataFormat.iInteger)
        For I = startYear To endYear
            YearList.Add(I)
        Next
        Return YearList
    End Function

    ''' <summary>
    ''' Lists the months that have vouchers in CurrentRowItem.Year, using the same ztbh lookup and
    ''' gsdm filter as GetYears.
    ''' </summary>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Dim PeriodList As New List(Of Integer)
        Dim year As Integer
        year = Me.CurrentRowItem.Year
        Dim sSQL As String
        Dim gsdm As String
        Dim data As Object

        sSQL = "select ztbh from " & fn_TbName("GL_ZTCS")

        Me.CurrentMainConfig.MainConn.CommandText = sSQL

        gsdm = Common.FormatValue(Me.CurrentMainConfig.MainConn.GetValue, DataType:=Enums.iDataFormat.iString)

        ' Characters 5–6 of kjqj are the month, so '202003' yields '03'. With Option Strict Off,
        ' adding that text to the Integer list converts it to 3.
        sSQL = "select distinct substr(kjqj,5,2) "
        sSQL += " from " & fn_TbName("GL_Pzml")
        sSQL += " where zt <> 0"
        If gsdm <> "" Then
            sSQL += " and (gsdm='' or gsdm='_' or gsdm='" & gsdm & "')"
        End If
        ' Compares the year as text against the first four characters of kjqj.
        sSQL += " and substr(kjqj,1,4)='" & year & "'"
        sSQL += " order by 1"


        Me.CurrentMainConfig.MainConn.CommandText = sSQL

        data = Me.CurrentMainConfig.MainConn.GetDataTable

        Dim I As Integer

        ' With no rows the list stays empty. Rows come back ordered, so periods are ascending.
        If Not IsNothing(data) AndAlso Not data.Rows.Count() = 0 Then
            For I = 0 To data.Rows.Count() - 1
                PeriodList.Add(data.Rows(I).Item(0))
            Next
        End If

        Return PeriodList
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        ' m_PK_Corp must be set here because the project, account, voucher and fixed-asset queries
        ' all filter on it.
        m_PK_Corp = getPK_Corp()
        Return CurrentTransfer.TranData(Me.GetDefineData(CodeCate.科目))

    End Function

    Protected Overrides Function TransferPeriod() As Boolean
        Dim sIntPeriod As String = ""
        ' Hands the base class's monthly period query to the transfer.
        Return CurrentTransfer.TranData(Me.GetPeriodSQL(ePeriodType.月))

    End Function

    ''' <summary>
    ''' Builds one UNION ALL query that yields every auxiliary item with ProjTypeCode, ProjCode,
    ''' ProjName, ProjParentCode, ProjLevel and ProjIsDetail. Column names come from the aliases on
    ''' the first branch only, so the later branches must keep the same column order.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sql As String = ""

        sql = ""
        sql += vbCrLf & " SELECT distinct '0'" & AppendColName("ProjTypeCode")
        sql += vbCrLf & ",BMDM" & AppendColName("ProjCode")
        sql += vbCrLf & ",BMMC" & AppendColName("ProjName")
        sql += vbCrLf & ",''" & AppendColName("ProjParentCode")
        sql += vbCrLf & ",1" & AppendColName("ProjLevel")
        sql += vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sql += vbCrLf & " FROM " & fn_TbName("PubBmxx")
        ' Each branch accepts gsdm equal to the current year, to m_PK_Corp, to '' or to '_'.
        sql += vbCrLf & " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"

        ' The four fixed tables get type codes '0' to '3'. Their items are flat: no parent, level
        ' 1, and always detail.
        sql += vbCrLf & " union all"
        sql += vbCrLf & " SELECT distinct '1'"
        sql += vbCrLf & ",xmdm"
        sql += vbCrLf & ",xmmc"
        sql += vbCrLf & ",''"
        sql += vbCrLf & ",1"
        sql += vbCrLf & ",1"
        sql += vbCrLf & " FROM " & fn_TbName("GL_Xmzl")
        sql += vbCrLf & " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"

        sql += vbCrLf & " union all"
        sql += vbCrLf & " SELECT distinct '2'"
        sql += vbCrLf & ",zydm"
        sql += vbCrLf & ",zyxm"
        sql += vbCrLf & ",''"
        sql += vbCrLf & ",1"
        sql += vbCrLf & ",1"
        sql += vbCrLf & " FROM " & fn_TbName("PubZyxx")
        sql += vbCrLf & " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"

        sql += vbCrLf & " union all"
        sql += vbCrLf & " SELECT distinct '3'"
        sql += vbCrLf & ",dwdm"
        sql += vbCrLf & ",dwmc"
        sql += vbCrLf & ",''"
        sql += vbCrLf & ",1"
        sql += vbCrLf & ",1"
        sql += vbCrLf & " FROM " & fn_TbName("PubKszl")
        sql += vbCrLf & " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"

        sql += vbCrLf & " union all"
        ' GL_Fzxzl items keep their own lbdm as type code, and their hierarchy is derived from
        ' code prefixes within the same lbdm.
        sql += vbCrLf & " SELECT distinct lbdm"
        sql += vbCrLf & ",fzdm"
        sql += vbCrLf & ",fzmc"
        ' Parent is the largest other fzdm in the category that is a prefix of this code. For
        ' codes 01, 0101 and 010101, the candidates for 010101 are 01 and 0101, so the parent is
        ' 0101.
        sql += vbCrLf & ",(select max(fzdm) "
        sql += vbCrLf & " from " & fn_TbName("GL_Fzxzl")
        sql += vbCrLf & " where (gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        sql += vbCrLf & " and lbdm =o.lbdm"
        sql += vbCrLf & " and o.fzdm like trim(fzdm) || '%'"
        sql += vbCrLf & " and fzdm <>o.fzdm)"
        ' Level counts the codes in the category that prefix this one, the code itself included.
        ' With the same codes, 010101 gets level 3 and 01 gets level 1.
        sql += vbCrLf & ",(select count(*) "
        sql += vbCrLf & " from " & fn_TbName("GL_Fzxzl")
        sql += vbCrLf & " where (gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        sql += vbCrLf & " and lbdm =o.lbdm"
        sql += vbCrLf & " and o.fzdm like trim(fzdm) || '%')"
        ' Detail flag is 1 only when no other code starts with this one. For 0101, both 0101 and
        ' 010101 match, the count is 2, and the flag is 0.
        sql += vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sql += vbCrLf & " from " & fn_TbName("GL_Fzxzl")
        sql += vbCrLf & " where (gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        sql += vbCrLf & " and lbdm =o.lbdm"
        sql += vbCrLf & " and fzdm like trim(o.fzdm) || '%')"
        ' The outer alias o is passed inside the table string so the three subqueries can refer to
        ' the outer row.
        sql += vbCrLf & " FROM " & fn_TbName("GL_Fzxzl o")
        sql += vbCrLf & " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_'"
        sql += vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Runs two queries over the same five sources. The first, on ItemConn, only collects the
    ''' category codes into vProj. The second sends codes with names to the transfer.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sql As String = ""
        Dim data As DataTable

        ' Each constant branch returns one row when its table has any matching row and none
        ' otherwise, because DISTINCT collapses the constant.
        sql = "SELECT distinct '0'"
        sql += " FROM " & fn_TbName("PubBmxx")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct '1'"
        sql += " FROM " & fn_TbName("gl_xmzl")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct '2'"
        sql += " FROM " & fn_TbName("PubZYXX")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct '3'"
        sql += " FROM " & fn_TbName("PubKszl")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct lbdm"
        sql += " FROM " & fn_TbName("GL_Fzxlb")
        sql += " where (gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        ' The kjnd filter on GL_Fzxlb is added only when fn_Check reports that the column can be
        ' selected.
        If Me.fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") Then
            sql &= " and kjnd ='" & Me.CurrentRowItem.Year & "'"
        End If
        ' Only categories with SFQY = 1 are included.
        sql &= " and SFQY =1"
        Me.CurrentRowItem.ItemConn.CommandText = sql

        data = Me.CurrentRowItem.ItemConn.GetDataTable()
        ' vProj is rebuilt on every call. Its order follows the returned rows, which this first
        ' query does not sort.
        vProj = New ArrayList
        If Not Common.CheckEmpty(data) Then
            Dim i As Integer
            For i = 0 To data.Rows.Count - 1
                vProj.Add(data.Rows(i).Item(0))
            Next
            ' For example, matches in PubBmxx and PubKszl plus two GL_Fzxlb categories give four
            ' entries and iMaxProjectCount = 4.
            iMaxProjectCount = data.Rows.Count
        Else
            iMaxProjectCount = 0
        End If
        ' Second query: the same branches and filters as above, now with fixed names for types '0'
        ' to '3' and lbmc for the rest, sorted by code.
        sql = "SELECT distinct '0'" & AppendColName("ProjTypeCode")
        sql += ",'部门核算'" & AppendColName("ProjTypeName")
        sql += " FROM " & fn_TbName("PubBmxx")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct '1'"
        sql += ",'项目核算'"
        sql += " FROM " & fn_TbName("gl_xmzl")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct '2'"
        sql += ",'个人核算'"
        sql += " FROM " & fn_TbName("PubZYXX")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct '3'"
        sql += ",'往来单位'"
        sql += " FROM " & fn_TbName("PubKszl")
        sql += " where gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"

        sql += " union all"
        sql += " SELECT distinct lbdm"
        sql += ",lbmc"
        sql += " FROM " & fn_TbName("GL_Fzxlb")
        sql += " where (gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        If Me.fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") Then
            sql &= " and kjnd ='" & Me.CurrentRowItem.Year & "'"
        End If
        sql &= " and SFQY =1"
        sql &= " ORDER BY 1"

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Probes whether a column can be selected by running "select column from table". Any error
    ''' jumps to ErrorCat and returns False.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo ErrorCat
        fn_Check = False
        Dim sql As String
        sql = " select " & sField & " from " & sTable
        Me.CurrentRowItem.ItemConn.CommandText = sql
        ' Returns True only when Execute returns an empty string.
        Return Me.CurrentRowItem.ItemConn.Execute() = ""

ErrorCat:
        Return fn_Check
    End Function

    ''' <summary>
    ''' Emits one row per kmdm. The other columns use MAX because the query groups by kmdm.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sql As String
        Dim I As Integer
        sql = ""
        sql = "SELECT b.kmdm" & AppendColName("AcctCode")
        sql += vbCrLf & ",max(b.kmmc)" & AppendColName("AcctName")
        sql += vbCrLf & ",max(b.kmxz)" & AppendColName("AcctCate")
        ' AcctDC is 1 when yefx is 'J' and -1 for any other value.
        sql += vbCrLf & ",case when max(b.yefx)= 'J' then 1 else -1 end" & AppendColName("AcctDC")
        ' AcctProjCount starts at 0 and adds 1 for each vProj code that appears in fzhs as
        ' ",code,". With fzhs ',0,3,' and vProj ('0','1','3'), the count is 2.
        sql += vbCrLf & ",0"
        For I = 0 To iMaxProjectCount - 1
            sql += vbCrLf & " + case when max(b.fzhs) like '%," & vProj(I).ToString().Trim() & ",%' then 1 else 0 end "
        Next

        sql += vbCrLf & AppendColName("AcctProjCount")

        ' One column per vProj entry holds that code when fzhs contains it, or NULL otherwise. The
        ' Select Case names only the first six as AcctProjTypeCode1–6; any further columns get no
        ' alias.
        For I = 0 To iMaxProjectCount - 1
            sql += vbCrLf & ",case when max(b.fzhs) like '%," & vProj(I).ToString().Trim() & ",%' then '" & vProj(I).ToString().Trim() & "' else NULL end "
            Select Case I
                Case 0
                    sql += vbCrLf & AppendColName("AcctProjTypeCode1")
                Case 1
                    sql += vbCrLf & AppendColName("AcctProjTypeCode2")
                Case 2
                    sql += vbCrLf & AppendColName("AcctProjTypeCode3")
                Case 3
                    sql += vbCrLf & AppendColName("AcctProjTypeCode4")
                Case 4
                    sql += vbCrLf & AppendColName("AcctProjTypeCode5")
                Case 5
                    sql += vbCrLf & AppendColName("AcctProjTypeCode6")
            End Select

        Next

        ' Parent is the largest shorter kmdm that prefixes this code, or '' through nvl when there
        ' is none.
        sql += vbCrLf & ",(SELECT nvl(MAX(kmdm),'') FROM " & fn_TbName("GL_Kmxx") _
            & "  WHERE rtrim(b.kmdm) LIKE rtrim(kmdm) || '%' and rtrim(b.kmdm)>rtrim(kmdm) and (gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''))" & vbCr
        ' Level is the number of ancestor codes plus one. For 1001, 100101 and 10010101, the code
        ' 10010101 has two ancestors and gets level 3; a top code gets 1.
        sql += vbCrLf & ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM " & fn_TbName("GL_Kmxx") _
            & " WHERE rtrim(b.kmdm) LIKE rtrim(kmdm) || '%' and rtrim(b.kmdm)>rtrim(kmdm) and (gsdm ='" & Me.CurrentRowItem.Year & "' or gsdm='" & m_PK_Corp & "' or gsdm=''))" & vbCr
        sql += vbCrLf & ",max(b.kmmx)" & vbCr
        sql += vbCrLf & " FROM " & fn_TbName("GL_Kmxx", "b")
        ' Takes accounts whose gsdm is the year, m_PK_Corp or ''.
        sql += vbCrLf & " where b.gsdm ='" & Me.CurrentRowItem.Year & "' or b.gsdm='" & m_PK_Corp & "' or b.gsdm=''"
        sql += vbCrLf & " group by b.kmdm "
        sql += vbCrLf & " Order By 1"

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Computes opening balances at BegPeriod from four sources and sums them per account and
    ''' auxiliary pair. Amounts come from rows of type 'B' and quantities from rows of type 'S', in
    ''' both GL_kmye and GL_fzye.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sql As String
        sql = "select fAcctCode" & AppendColName("AcctCode")
        sql += vbCrLf & ",fzdm1"
        sql += vbCrLf & ",fzdm2"
        ' The loop runs only for 3 and 4. It appends two empty columns aliased ProjCode3 and
        ' ProjCode4 after the unaliased fzdm1 and fzdm2.
        For I As Integer = 3 To 4
            sql += vbCrLf & " ,''"
            Select Case I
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
        sql += vbCrLf & " from (" & vbCrLf
        sql += vbCrLf & " SELECT k.kmdm fAcctCode"
        sql += vbCrLf & " ,'' fzdm1"
        sql += vbCrLf & " ,'' fzdm2"
        ' Opening amount is the year opening kmncj - kmncd plus each earlier period's kmjf - kmdf,
        ' with the sign flipped unless yefx is 'J'. With BegPeriod 3 this adds periods 1 and 2;
        ' with BegPeriod 1 only the year opening remains.
        sql &= vbCrLf & ",(y.kmncj - y.kmncd "
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sql &= vbCrLf & " + y.kmjf" & i & " - y.kmdf" & i
        Next
        sql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
        sql += vbCrLf & ",0 fQty"
        sql += vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
        sql += vbCrLf & "," & fn_TbName("GL_kmye y")
        ' 'B' rows of GL_kmye feed the amount. Account rows carry blank auxiliary codes and zero
        ' quantity.
        sql += vbCrLf & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & Me.CurrentRowItem.Year & "'"
        sql += vbCrLf & " and (k.gsdm='' or k.gsdm='_')"

        sql += vbCrLf & vbCrLf & " Union All" & vbCrLf
        ' 'S' rows use the same formula but land in the quantity column, with the amount set to 0.
        sql += vbCrLf & " SELECT k.kmdm"
        sql += vbCrLf & " ,'' fzdm1"
        sql += vbCrLf & " ,'' fzdm2"
        sql += vbCrLf & ",0"
        sql &= vbCrLf & ",(s.kmncj - s.kmncd "
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sql &= vbCrLf & " + s.kmjf" & i & " - s.kmdf" & i
        Next
        sql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end)"
        sql += vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
        sql += vbCrLf & "," & fn_TbName("GL_kmye s")
        sql += vbCrLf & " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" & Me.CurrentRowItem.Year & "'"
        sql += vbCrLf & " and (k.gsdm='' or k.gsdm='_')"

        sql += vbCrLf & vbCrLf & " Union All" & vbCrLf

        ' Auxiliary balances come from GL_fzye with fzdm1 and fzdm2 kept. They use the ncj/ncd
        ' opening and the yj/yd period columns.
        sql += vbCrLf & " SELECT k.kmdm "
        sql += vbCrLf & " ,w.fzdm1"
        sql += vbCrLf & " ,w.fzdm2"
        sql &= vbCrLf & ",(w.ncj - w.ncd "
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sql &= vbCrLf & " + w.yj" & i & " - w.yd" & i
        Next
        sql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end)"
        sql += vbCrLf & ",0"
        sql += vbCrLf & " FROM " & fn_TbName("GL_kmxx k")
        sql += vbCrLf & "," & fn_TbName("GL_fzye w")
        sql += vbCrLf & " where w.gsdm=k.gsdm"
        sql += vbCrLf & " and w.KMDM=k.KMDM and w.kjnd='" & Me.CurrentRowItem.Year & "'"
        ' The balance type is built from the first two characters of the account's fzhs followed
        ' by 'B', so it changes with each account's fzhs.
        sql += vbCrLf & " and w.yeblx= substr(k.fzhs,1,2) ||'B'"
        sql += vbCrLf & " and (k.gsdm='' or k.gsdm='_')"

        sql += vbCrLf & vbCrLf & " Union All" & vbCrLf
        sql += vbCrLf & " SELECT k.kmdm "
        sql += vbCrLf & " ,s.fzdm1"
        sql += vbCrLf & " ,s.fzdm2"
        sql += vbCrLf & ",0"
        sql &= vbCrLf & ",(s.ncj - s.ncd "
        For i As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
            sql &= vbCrLf & " + s.yj" & i & " - s.yd" & i
        Next
        sql &= vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end)"
        sql += vbCrLf & " FROM " & fn_TbName("GL_kmxx k")
        sql += vbCrLf & "," & fn_TbName("GL_fzye s")
        sql += vbCrLf & " where s.gsdm=k.gsdm"
        sql += vbCrLf & " and s.KMDM=k.KMDM and s.kjnd='" & Me.CurrentRowItem.Year & "'"
        ' Same formula for auxiliary quantities, from rows whose type ends in 'S'.
        sql += vbCrLf & " and s.yeblx=substr(k.fzhs,1,2) ||'S'"
        sql += vbCrLf & " and (k.gsdm='' or k.gsdm='_')"

        ' The outer query groups by account and both auxiliary codes. An amount row and a quantity
        ' row for the same key merge into one row.
        sql += vbCrLf & vbCrLf & " ) a"
        sql += vbCrLf & " group by fAcctCode,fzdm1,fzdm2"
        sql += vbCrLf & " order by 1,2,3"

        Return Me.CurrentTransfer.TranData(sql)

    End Function

    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each query gives every account's
    ''' opening balance at that period plus the period's own debit and credit.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sql As String
        Dim bResult As Boolean = True
        For iPeriod As Integer = Me.CurrentRowItem.BegPeriod To Me.CurrentRowItem.EndPeriod

            sql = "select kmdm" & AppendColName("Code")
            ' The period number is written into the SQL as a literal IntPeriod column.
            sql += vbCrLf & "," & iPeriod.ToString & AppendColName("IntPeriod")
            sql += vbCrLf & ",sum(fAmt)" & AppendColName("BegBal")
            sql += vbCrLf & ",sum(fQty)" & AppendColName("BegQty")
            sql += vbCrLf & ",sum(jf)" & AppendColName("DebitBal")
            sql += vbCrLf & ",sum(df)" & AppendColName("CreditBal")
            sql += vbCrLf & ",sum(jfsl)" & AppendColName("DebitQty")
            sql += vbCrLf & ",sum(dfsl)" & AppendColName("CreditQty")
            sql += vbCrLf & " from ("
            sql += vbCrLf & vbCrLf & ""
            sql += vbCrLf & " SELECT k.kmdm"
            ' Same opening formula as TransferBalance, but it sums the periods before iPeriod. For
            ' iPeriod 4 it adds periods 1 to 3.
            sql &= vbCrLf & ",sum(y.kmncj - y.kmncd "
            For i As Integer = 1 To iPeriod - 1
                sql &= vbCrLf & " + y.kmjf" & i & " - y.kmdf" & i
            Next
            sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sql += vbCrLf & ",0 fQty"
            ' The period's own movement is read from the column whose name ends in the period
            ' number, such as kmjf4 and kmdf4.
            sql += vbCrLf & ",y.kmjf" & iPeriod & " as jf"
            sql += vbCrLf & ",y.kmdf" & iPeriod & " as df"
            sql += vbCrLf & ",0 as jfsl"
            sql += vbCrLf & ",0 as dfsl"
            sql += vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
            sql += vbCrLf & "," & fn_TbName("GL_kmye y")
            sql += vbCrLf & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & Me.CurrentRowItem.Year & "'"

            sql += vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
            sql += vbCrLf & " and y.kmdm like rtrim(k.kmdm) || '%'"
            ' The period columns must appear in GROUP BY because they are selected without an
            ' aggregate.
            sql += vbCrLf & " group by k.kmdm,k.yefx"
            sql += vbCrLf & " , y.kmjf" & iPeriod & " , y.kmdf" & iPeriod
            sql += vbCrLf & vbCrLf & " Union All" & vbCrLf
            ' Second branch: 'S' rows fill fQty, jfsl and dfsl, with the amount columns set to 0.
            sql += vbCrLf & " SELECT k.kmdm"
            sql += vbCrLf & ",0 fAmt"
            sql += vbCrLf & ",sum(y.kmncj - y.kmncd "
            For i As Integer = 1 To iPeriod - 1
                sql += vbCrLf & " + y.kmjf" & i & " - y.kmdf" & i
            Next
            sql += vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sql += vbCrLf & ",0 as jf"
            sql += vbCrLf & ",0 as df"
            sql += vbCrLf & ",y.kmjf" & iPeriod & " as jfsl"
            sql += vbCrLf & ",y.kmdf" & iPeriod & " as dfsl"
            sql += vbCrLf & " FROM " & fn_TbName("GL_Kmxx k")
            sql += vbCrLf & "," & fn_TbName("GL_kmye y")
            sql += vbCrLf & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" & Me.CurrentRowItem.Year & "'"
            sql += vbCrLf & " and (k.gsdm='' or k.gsdm='_')"
            sql += vbCrLf & " and y.kmdm like rtrim(k.kmdm) || '%'"
            sql += vbCrLf & " group by k.kmdm,k.yefx"
            sql += vbCrLf & " , y.kmjf" & iPeriod & " , y.kmdf" & iPeriod
            sql += vbCrLf & ") a"
            ' The outer query merges both branches into one row per kmdm.
            sql += vbCrLf & " group by kmdm "
            sql += vbCrLf & " order by 1,2"
            ' The first period calls TranData(sql) and every later period passes True as a second
            ' argument. TranData sits left of AndAlso, so a failed period still lets the later
            ' periods run, while bResult stays False.
            If iPeriod = Me.CurrentRowItem.BegPeriod Then
                bResult = Me.CurrentTransfer.TranData(sql) AndAlso bResult
            Else
                bResult = Me.CurrentTransfer.TranData(sql, True) AndAlso bResult
            End If
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Joins GL_Pzml rows (alias m) to GL_Pznr rows (alias b) on gsdm, kjqj, pzly and pzh. It emits
    ''' one row per nonzero line inside the selected period range.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sql As String

        sql = "SELECT NULL" & AppendColName("Flag")
        sql += vbCrLf & "," & fn_ToDate("m.pzrq") & AppendColName("MakeDate")
        sql += vbCrLf & ",substr(m.kjqj,5,2)" & AppendColName("IntPeriod")
        ' pzh is split after four characters. 'ABCD0012' gives VchGroup 'ABCD' and GroupNum
        ' '0012', both trimmed.
        sql += vbCrLf & ",trim(substr(m.pzh,1,4))" & AppendColName("VchGroup")
        sql += vbCrLf & ",trim(substr(m.pzh,5))" & AppendColName("GroupNum")
        sql += vbCrLf & ",m.fjzs" & AppendColName("AttachmentCount")
        sql += vbCrLf & ",b.kmdm" & AppendColName("AcctCode")
        ' ProjCode1–4 take bmdm, xmdm, zydm and wldm in the same order as the four fixed type
        ' codes in TransferProject. fzdm4 and fzdm5 fill ProjCode5–6.
        sql += vbCrLf & ",b.bmdm" & AppendColName("ProjCode1")
        sql += vbCrLf & ",b.xmdm" & AppendColName("ProjCode2")
        sql += vbCrLf & ",b.zydm" & AppendColName("ProjCode3")
        sql += vbCrLf & ",b.wldm" & AppendColName("ProjCode4")
        sql += vbCrLf & ",b.fzdm4" & AppendColName("ProjCode5")
        sql += vbCrLf & ",b.fzdm5" & AppendColName("ProjCode6")

        ' fzdm6 to fzdm10 are selected without column aliases.
        sql += vbCrLf & ",b.fzdm6"
        sql += vbCrLf & ",b.fzdm7"
        sql += vbCrLf & ",b.fzdm8"
        sql += vbCrLf & ",b.fzdm9"
        sql += vbCrLf & ",b.fzdm10"

        sql += vbCrLf & ",b.zy" & AppendColName("Summary")
        ' jdbz picks the side. A line whose flag is neither '借' nor '贷' contributes 0 to both
        ' debit and credit.
        sql += vbCrLf & ",case when b.jdbz='借' then b.je else 0 end" & AppendColName("DebitBal")
        sql += vbCrLf & ",case when b.jdbz='贷' then b.je else 0 end" & AppendColName("CreditBal")
        sql += vbCrLf & ",case when b.jdbz='借' then b.sl else 0 end" & AppendColName("DebitQty")
        sql += vbCrLf & ",case when b.jdbz='贷' then b.sl else 0 end" & AppendColName("CreditQty")
        sql += vbCrLf & ",m.sr" & AppendColName("MakeUser")
        sql += vbCrLf & " From " & fn_TbName("GL_Pzml m")
        sql += vbCrLf & "," & fn_TbName("GL_Pznr b")
        sql += vbCrLf & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        sql += vbCrLf & " and (m.gsdm='' or m.gsdm='_' or m.gsdm='" & m_PK_Corp & "')"
        ' Period bounds are the four-digit year plus the two-digit period, compared as text. Year
        ' 2020 with periods 1 to 3 gives '202001' to '202003'.
        sql += vbCrLf & " and (m.kjqj between '" & Format$(CurrentRowItem.Year, "0000") & Format$(CurrentRowItem.BegPeriod, "00") & "' and '" & Format$(CurrentRowItem.Year, "0000") & Format$(CurrentRowItem.EndPeriod, "00") & "') "
        ' Drops lines where both amount and quantity are zero.
        sql += vbCrLf & " and (b.je <> 0 or b.sl <> 0)"
        sql += vbCrLf & " and m.zt <> 0 "
        If fn_Check(fn_TbName("GL_Pzml"), "zt") Then
            sql += vbCrLf & " and m.zt <> 0 "
        End If
        ' Sorted by date, then voucher number, then flh, so the lines of one voucher stay
        ' together.
        sql += vbCrLf & " order by m.pzrq,m.pzh,b.flh"

        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Private Function fn_ToDate(ByVal sField As String) As String
        ' Builds an SQL expression that turns an eight-character yyyymmdd text into yyyy-mm-dd, so
        ' '20200315' becomes '2020-03-15'.
        fn_ToDate = "substr(" & sField & ",1,4) || '-' || substr(" & sField & ",5,2) || '-' || substr(" & sField & ",7,2)"
    End Function

    ''' <summary>
    ''' This and the other inventory and wage transfers below pass an empty SQL string to TranData.
    ''' TranData decides the outcome for them.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sql As String

        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Wage transfer also passes empty SQL.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sql As String
        sql = ""
        Return Me.CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Builds the fixed-asset category tree from lbdm prefixes, using the same parent, level and
    ''' detail rules as the GL_Fzxzl branch of TransferProject.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sql As String
        sql = "select lbdm" & AppendColName("FACode")
        sql += vbCrLf & ",lbmc" & AppendColName("FAName")

        ' FAParent is the largest other lbdm that prefixes this one. For 01 and 0102, the parent
        ' of 0102 is 01, and 01 gets NULL.
        sql += vbCrLf & ",(select max(lbdm) "
        sql += vbCrLf & " from " & fn_TbName("FA_Gdlb")
        sql += vbCrLf & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sql += vbCrLf & " and o.lbdm like lbdm||'%'"
        sql += vbCrLf & " and lbdm <>o.lbdm)" & AppendColName("FAParent")

        ' FALevel counts prefixing codes including itself, so 0102 gets level 2.
        sql += vbCrLf & ",(select count(*) "
        sql += vbCrLf & " from " & fn_TbName("FA_Gdlb")
        sql += vbCrLf & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sql += vbCrLf & " and o.lbdm like lbdm||'%')" & AppendColName("FALevel")

        ' FAIsDetail is 0 when any other code extends this one, and 1 otherwise.
        sql += vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
        sql += vbCrLf & " from " & fn_TbName("FA_Gdlb")
        sql += vbCrLf & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sql += vbCrLf & " and lbdm like o.lbdm||'%')" & AppendColName("FAIsDetail")

        sql += vbCrLf & " from " & fn_TbName("FA_Gdlb o")
        sql += vbCrLf & " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sql += vbCrLf & " order by 1"

        Return Me.CurrentTransfer.TranData(sql)

    End Function

    ''' <summary>
    ''' Reads asset cards joined to their depreciation method for FADeprMethod. A card without a
    ''' matching FA_Zjff row under the same gsdm is dropped by the join.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sql As String
        sql = "select c.lbdm" & AppendColName("FACate")
        sql += vbCrLf & ",c.kpbh" & AppendColName("FACardNO")
        sql += vbCrLf & ",c.gddm" & AppendColName("FACode")
        sql += vbCrLf & ",c.gdmc" & AppendColName("FAName")
        sql += vbCrLf & ",c.gdgg" & AppendColName("FAModel")
        sql += vbCrLf & ",''" & AppendColName("FAUnit")
        sql += vbCrLf & ",c.gdsl" & AppendColName("FAQty")
        sql += vbCrLf & "," & fn_ToDate("c.ksrq") & AppendColName("FADate")
        sql += vbCrLf & ",z.zjffmc " & AppendColName("FADeprMethod")
        ' FAYear is yjnx multiplied by 12.
        sql += vbCrLf & ",c.yjnx*12" & AppendColName("FAYear")
        sql += vbCrLf & ",c.yz" & AppendColName("FAOrgValue")
        sql += vbCrLf & ",c.ljzj" & AppendColName("FASumDepr")
        sql += vbCrLf & ",c.jczl" & AppendColName("FARate")

        sql += vbCrLf & " from " & fn_TbName("FA_kp c")
        sql += vbCrLf & "," & fn_TbName("FA_Zjff z")
        sql += vbCrLf & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        sql += vbCrLf & " and (c.gsdm='' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"
        sql += vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(sql)
    End Function

   
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sql As String
        Dim maxPeriod As Integer
        'ZJL01	计提率（一月）	N
        'ZJL02	计提率（二月）	N
        'ZJL03	计提率（三月）	N
        'ZJL04	计提率（四月）	N
        'ZJL05	计提率（五月）	N
        'ZJL06	计提率（六月）	N
        'ZJL07	计提率（七月）	N
        'ZJL08	计提率（八月）	N
        'ZJL09	计提率（九月）	N
        'ZJL10	计提率（十月）	N
        'ZJL11	计提率（十一月）	N
        'ZJL12	计提率（十二月）	N
        'ZJ01	折旧额（一月）	N
        'ZJ02	折旧额（二月）	N
        'ZJ03	折旧额（三月）	N
        'ZJ04	折旧额（四月）	N
        'ZJ05	折旧额（五月）	N
        'ZJ06	折旧额（六月）	N
        'ZJ07	折旧额（七月）	N
        'ZJ08	折旧额（八月）	N
        'ZJ09	折旧额（九月）	N
        'ZJ10	折旧额（十月）	N
        'ZJ11	折旧额（十一月）	N
        'ZJ12	折旧额（十二月）	N

        maxPeriod = Me.CurrentRowItem.EndPeriod
        sql = ""
        ' The period is capped at 12 because the source has only twelve monthly ZJL/ZJ column
        ' pairs.
        If maxPeriod > 12 Then
            maxPeriod = 12
        End If

        ' Builds one UNION ALL branch per period. Each branch reads that period's rate and amount
        ' columns by two-digit suffix, so period 3 uses ZJL03 and ZJ03.
        For iPeriod As Integer = Me.CurrentRowItem.BegPeriod To maxPeriod
            ' UNION ALL is inserted before every branch except the first.
            If Not sql = "" Then
                sql += vbCrLf & vbCrLf & " union all"
            End If
            sql = sql & vbCrLf & " select " & iPeriod & AppendColName("FAPeriod")
            ' FADate is the PubKjqj row for the year whose kjqjxh equals the period, with its jsrq
            ' formatted through fn_ToDate.
            sql = sql & vbCrLf & ",(select " & fn_ToDate("jsrq")
            sql = sql & vbCrLf & " from " & fn_TbName("PubKjqj")
            sql = sql & vbCrLf & " where kjnd ='" & Me.CurrentRowItem.Year & "'"
            sql = sql & vbCrLf & " and kjqjxh =" & iPeriod
            sql = sql & vbCrLf & ")" & AppendColName("FADate")
            sql = sql & vbCrLf & ",k.kpbh" & AppendColName("FACardNo")
            sql = sql & vbCrLf & ",k.yz" & AppendColName("FABegOrgValue")
            sql = sql & vbCrLf & ",z.ZJL" & Format$(iPeriod, "00") & AppendColName("FACurRate")
            sql = sql & vbCrLf & ",z.ZJ" & Format$(iPeriod, "00") & AppendColName("FACurDepr")
            sql = sql & vbCrLf & ",''" & AppendColName("FAGroup")
            sql = sql & vbCrLf & ",''" & AppendColName("FAGroupNum")
            sql = sql & vbCrLf & " from " & fn_TbName("FA_Zjfp z")
            sql = sql & vbCrLf & "," & fn_TbName("FA_kp k")
            sql = sql & vbCrLf & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            sql = sql & vbCrLf & " and (z.gsdm='' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"
            sql = sql & vbCrLf & " and z.kjnd='" & Me.CurrentRowItem.Year & "'"
            ' Only cards with nonzero depreciation in that period produce a row.
            sql = sql & vbCrLf & " and z.zj" & Format$(iPeriod, "00") & " <> 0 "

        Next
        ' The whole union is sorted by period and then by card number.
        sql += vbCrLf & vbCrLf & " order by 1,3"

        Return Me.CurrentTransfer.TranData(sql)

    End Function
End Class
