' Sets up the SAP R/3 collector and finds the data sets it can read. Initial fixes the database
' type and registers the tables for each check code, and InitialUserDefine adds the export-mode
' combo that TransferVoucher reads. GetAccounts walks every database holding T000, then each
' client in T000, each company code in T001 and each matching T004 row, and builds one FinRowItem
' per T004 row. It stores the client, company code, chart of accounts and account-code length in
' ExpPara, which TransferDefine later copies into the shared m_ fields. The same fields are
' overwritten during the scan, and m_SPRAS is set only here.
Imports System.Windows.Forms


Partial Public Class SAPR3
    Inherits Std.LibFinCollect

    ''' <summary>
    ''' Client, company code and chart of accounts of the row being handled; GetAccounts overwrites
    ''' them while scanning and TransferDefine reloads them from ExpPara.
    ''' </summary>
    Private m_KTOPL As String
    Private m_BUKRS As String
    Private m_MANDT As String
    ''' <summary>
    ''' Language used for SKAT texts, set to 1 in GetAccounts and read only by TransferAccount.
    ''' </summary>
    Private m_SPRAS As Integer
    ''' <summary>
    ''' Number of trailing characters fn_Right keeps from account numbers; GetAccounts turns a zero
    ''' or non-numeric SAKLN into 10.
    ''' </summary>
    Private m_SAKLN As Integer
#Region "控件与类初始化"
    ''' <summary>
    ''' 控件及公共信息初始化
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Initial()
        ''定义库常数
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SAPR3 ''数据库类型
        ''校验器
        ''科目检查器
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "SKB1")) '公司代码设置
        ' The tables under each code are the ones a Transfer method queries: 104 holds
        ' TransferAccount's SKB1, SKA1 and SKAT, 108 TransferProject's four partner tables, 109
        ' TransferProjectType's KNB1 and LFB1, and 106 the six voucher item tables.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "SKA1")) '常规视图
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "SKAT")) 'G/L科目主记录的文本
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "GLT0")) 'SAP, 登帐视图, 显示, 表GLT0
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(110, "GLT0")) '点击科目后的总账凭证

        '客商
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "KNA1")) '客户主记录-常规数据
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "KNb1")) '客户主记录-公司代码数据
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "LFA1")) '供应商主记录-常规数据
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "LFB1")) '供应商主记录-公司代码数据

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "KNB1")) '客户主记录-公司代码数据
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "LFB1")) '供应商主记录-公司代码数据


        '凭证
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "BSAS")) '会计中已清的项目
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "BSIS")) '会计中未清的项目
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "BSAD")) '客户会计中已清的项目
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "BSID")) '客户会计中未清的项目
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "BSAK")) '供应商会计中已清的项目
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "BSIK")) '供应商会计中未清的项目

    End Sub

    ''' <summary>
    ''' 自定义控件初始化及页面布局
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitialUserDefine()
        ' The base setup runs first; cboExportType only exists after this method, and
        ' TransferVoucher reads it.
        MyBase.InitialUserDefine()
        cboExportType = New Std.StdTextBox
        cboExportType.TextEnabled = False
        cboExportType.Caption = "导出方式"
        cboExportType.IsCombox = True
        ' Two modes with index 0 selected by default; DropDownList limits the user to these two
        ' entries.
        cboExportType.SetCobDataList(Core.Common.CreateList("方式一", "方式二"), 0)
        cboExportType.DropDownStyle = ComboBoxStyle.DropDownList

        Me.AddControl(cboExportType)
    End Sub
#End Region
#Region "Get"
    ''' <summary>
    ''' 是否自动获取账套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function


    ''' <summary>
    ''' 获取结果扩展参数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Return Nothing
    End Function


    ''' <summary>
    ''' 获取账套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim conn As Core.DataProvider
        Dim res As List(Of Std.FinRowItem) = Nothing
        Dim reList As New List(Of Std.FinRowItem)
        Dim row As Std.FinRowItem
        Dim dt As DataTable
        Dim dtCompanys As DataTable
        Dim dtAccount As DataTable
        Dim strSQL As String
        Dim strDataBase As String
        Dim strOwner As String
        Dim dtOwn As New DataTable

        m_SPRAS = 1 '中文
        ' Each returned row is a database that holds a T000 table, with column 1 used as its name.
        ' When none is found the method returns Nothing rather than an empty list.
        dtOwn = Core.SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "T000")
        If Core.Common.CheckEmpty(dtOwn) Then
            Return res
        End If

        For iDb As Integer = 0 To dtOwn.Rows.Count - 1
            strDataBase = dtOwn.Rows(iDb)(1)
            ' One provider per database, shared by every FinRowItem built from it through
            ' row.ItemConn.
            conn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.DataBase, strDataBase)

            ''获取所有者
            If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE OrElse _
                                   Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.HANADB Then
                ' Oracle and HANA take the database name as the table owner; other types read the
                ' owner from sysusers as the user owning T000.
                strOwner = strDataBase
            Else
                strSQL = "select name from sysusers where uid in (select uid from sysobjects where name ='T000' and type ='U')"
                conn.CommandText = strSQL
                strOwner = Core.Common.FormatValue(conn.GetValue, Core.Enums.iDataFormat.iString, Nothing, -1)
            End If

            If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE OrElse _
                   Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.HANADB Then
                strSQL = "Select MANDT, MANDT || '(' || MTEXT || ')'"
            Else
                strSQL = "Select MANDT, MANDT + '(' + MTEXT + ')'"
            End If
            strSQL = strSQL & vbCrLf & " from " & GetTbName("T000", strOwner)
            strSQL = strSQL & vbCrLf & " order by 1"

            ''取账套代码
            conn.CommandText = strSQL
            dtCompanys = conn.GetDataTable
            ''取账套下的公司代码
            If Core.Common.CheckEmpty(dtCompanys) Then GoTo NEXT1

            '取客户端
            For iClient As Integer = 0 To dtCompanys.Rows.Count - 1
                ' m_MANDT is overwritten for each client and is also written into each row's
                ' ExpPara below.
                m_MANDT = dtCompanys.Rows(iClient)(0)

                If Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.ORACLE OrElse _
                                      Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.HANADB Then
                    strSQL = "Select BUKRS , BUKRS || '(' || BUTXT || ')', KTOPL,SPRAS,MANDT"
                Else
                    strSQL = "Select BUKRS , BUKRS + '(' + BUTXT + ')', KTOPL,SPRAS,MANDT"
                End If
                strSQL = strSQL & vbCrLf & " from " & GetTbName("T001", strOwner)
                strSQL = strSQL & vbCrLf & " where MANDT = '" & m_MANDT & "'"
                strSQL = strSQL & vbCrLf & " order by 1"

                ''取账套代码
                conn.CommandText = strSQL
                dt = conn.GetDataTable
                ''取账套下的公司代码
                If Core.Common.CheckEmpty(dt) Then GoTo NEXT2

                '取会计科目表
                For iCompany As Integer = 0 To dt.Rows.Count - 1
                    m_KTOPL = dt.Rows(iCompany)(2)

                    strSQL = "Select KTOPL"
                    strSQL = strSQL & vbCrLf & ",SAKLN,MANDT"
                    strSQL = strSQL & vbCrLf & " from " & GetTbName("T004", strOwner)
                    strSQL = strSQL & vbCrLf & " where (MANDT = '" & m_MANDT & "' and KTOPL = '" & m_KTOPL & "')"
                    ' The OR also returns a T004 row whose MANDT and KTOPL are both empty, so one
                    ' company code can yield a row for its own chart of accounts plus that row.
                    strSQL = strSQL & vbCrLf & " or (MANDT = '' and KTOPL = '')"
                    strSQL = strSQL & vbCrLf & " order by 1"

                    ''取账套代码
                    conn.CommandText = strSQL
                    dtAccount = conn.GetDataTable
                    ''取账套下的公司代码
                    If Core.Common.CheckEmpty(dtAccount) Then GoTo NEXT3

                    For i As Integer = 0 To dtAccount.Rows.Count - 1
                        row = New Std.FinRowItem
                        ' A fresh GUID in braces format, so row codes differ on every call.
                        row.Code = Guid.NewGuid.ToString("b")
                        ' When the T004 KTOPL is empty the name uses the company code's KTOPL
                        ' instead; database DB1, client 800 and chart ABCD give DB1-800-ABCD.
                        If Core.Common.FormatValue(dtAccount.Rows(i)(0), Core.Enums.iDataFormat.iString, Nothing, -1) = "" Then
                            row.Name = strDataBase & "-" & m_MANDT & "-" & m_KTOPL
                        Else
                            row.Name = strDataBase & "-" & m_MANDT & "-" & Core.Common.FormatValue(dtAccount.Rows(i)(0), Core.Enums.iDataFormat.iString, Nothing, -1)
                        End If

                        row.CompanyName = m_MANDT
                        row.ItemConn = conn

                        row.ExpPara.Add("vAcct", dtAccount.Rows(i)) '科目表行
                        row.ExpPara.Add("m_KTOPL", Core.Common.FormatValue(dt.Rows(iCompany)(2), Core.Enums.iDataFormat.iString, Nothing, -1))
                        row.ExpPara.Add("m_BUKRS", Core.Common.FormatValue(dt.Rows(iCompany)(0), Core.Enums.iDataFormat.iString, Nothing, -1))
                        row.ExpPara.Add("m_MANDT", m_MANDT) '添加M_MANDT

                        ' Val returns 0 for an empty or non-numeric SAKLN, and 0 is replaced by
                        ' 10.
                        m_SAKLN = Val(dtAccount.Rows(i)(1))
                        If m_SAKLN = 0 Then m_SAKLN = 10
                        row.ExpPara.Add("m_SAKLN", m_SAKLN)

                        reList.Add(row)
                    Next

' The GoTo labels end an iteration early when a query returns no rows, moving on to the next
' company code, client or database.
NEXT3:
                Next
NEXT2:
            Next
NEXT1:
        Next
        Return reList
    End Function
    ''' <summary>
    ''' 获取公司名称
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' 年度
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim res As List(Of Integer) = Nothing
        res = Core.Common.CreateList(Date.Now.Year - 10, Date.Now.Year, 1)

        Return res
    End Function

    ''' <summary>
    ''' 期间
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim res As List(Of Integer) = Nothing
        res = Core.Common.CreateList(1, 15, 1)

        Return res
    End Function
#End Region

    ''' <summary>
    ''' Trims outer spaces and prefixes owner and a dot; an alias inside the text stays, so "KNA1 a"
    ''' becomes owner.KNA1 a. No return type is declared, so the result is an Object.
    ''' </summary>
    Private Function GetTbName(ByVal sTbName As String, ByVal sOwner As String)
        sTbName = Trim(sTbName)
        Return sOwner & "." & sTbName
    End Function
End Class
