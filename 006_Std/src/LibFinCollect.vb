Imports System.Globalization

''' <summary>
''' Base of the plug-ins. A plug-in says how to find its installs and account sets and what each
''' transfer step reads; this class lists the sets as rows and runs the steps the host asks for.
''' </summary>
Public MustInherit Class LibFinCollect
    Inherits LibBase
    Implements ISearch

#Region "存放变量"

    Private mInitParameter As IInitParameter
    Private mMainConfig As MainConfig
    Private mSearchResult As SearchParameter
    Private mTransfer As DataTransfer
    Private mRowItem As FinRowItem
    Private mControls As New List(Of StdTextBox)()

    ''' <summary>
    ''' Check codes as LCStdSQL names them (the numbers of StdEnum.AssistCate).
    ''' </summary>
    Public Class LibCollect
        Public Enum iCateType
            CorpPeriod = 101
            AcctGroup = 104
            BalanceGroup = 105
            VoucherGroup = 106
            ProjectGroup = 108
            ProjectTypes = 109
        End Enum
    End Class

#End Region

#Region "属性"

    Public Overrides ReadOnly Property CurrentMainConfig As MainConfig
        Get
            Return mMainConfig
        End Get
    End Property

    ''' <summary>
    ''' The row being listed, customized or transferred.
    ''' </summary>
    Protected Friend ReadOnly Property CurrentRowItem As FinRowItem
        Get
            Return mRowItem
        End Get
    End Property

    ''' <summary>
    ''' The chosen InstallResults entry; Parameter is "" after Init.
    ''' </summary>
    Protected ReadOnly Property CurrentSearchResult As SearchParameter
        Get
            Return mSearchResult
        End Get
    End Property

    Protected ReadOnly Property CurrentTransfer As DataTransfer
        Get
            Return mTransfer
        End Get
    End Property

    ''' <summary>
    ''' How GetAccounts lists the sets: ConnectParamter.LoadFlag.
    ''' </summary>
    Protected ReadOnly Property AccountLoadCate As StdEnum.LoadCate
        Get
            Return mMainConfig.ConnectParamter.LoadFlag
        End Get
    End Property

#End Region

#Region "插件实现"

    ''' <summary>
    ''' Sets DataBaseType, the checkers and the search filters; called once, by Init.
    ''' </summary>
    Protected MustOverride Sub Initial()
    Protected MustOverride Function AutoGet() As Boolean
    Protected MustOverride Function InstallResults() As List(Of SearchParameter)
    Protected MustOverride Function GetAccounts() As List(Of FinRowItem)
    Protected MustOverride Function GetYears() As List(Of Integer)
    Protected MustOverride Function GetPeriods() As List(Of Integer)
    Protected MustOverride Function GetCompanyName() As String
    Protected MustOverride Function TransferDefine() As Boolean
    Protected MustOverride Function TransferPeriod() As Boolean
    Protected MustOverride Function TransferProjectType() As Boolean
    Protected MustOverride Function TransferProject() As Boolean
    Protected MustOverride Function TransferAccount() As Boolean
    Protected MustOverride Function TransferBalance() As Boolean
    Protected MustOverride Function TransferBalanceFull() As Boolean
    Protected MustOverride Function TransferVoucher() As Boolean
    Protected MustOverride Function TransferICCate() As Boolean
    Protected MustOverride Function TransferICType() As Boolean
    Protected MustOverride Function TransferICItem() As Boolean
    Protected MustOverride Function TransferICStock() As Boolean
    Protected MustOverride Function TransferICBussType() As Boolean
    Protected MustOverride Function TransferICBal() As Boolean
    Protected MustOverride Function TransferICList() As Boolean
    Protected MustOverride Function TransferIC_Buy() As Boolean
    Protected MustOverride Function TransferIC_Sale() As Boolean
    Protected MustOverride Function TransferWage() As Boolean
    Protected MustOverride Function TransferFA_Cate() As Boolean
    Protected MustOverride Function TransferFA_Card() As Boolean
    Protected MustOverride Function TransferFA_Depreciation() As Boolean

    ''' <summary>
    ''' Last touch on a loaded row, with CurrentRowItem being the row.
    ''' </summary>
    Protected Overridable Sub CustomizeDataRow(ByRef r As FinRowItem)
    End Sub

    ''' <summary>
    ''' Adds the plug-in's own option controls; runs after Initial.
    ''' </summary>
    Protected Overridable Sub InitialUserDefine()
    End Sub

#End Region

#Region "宿主调用"

    Public Overrides Sub Init(ByVal p As IInitParameter)
        mInitParameter = p
        mMainConfig = New MainConfig()
        mSearchResult = New SearchParameter("", "")
        mTransfer = New DataTransfer(Me)
        mRowItem = New FinRowItem()
        Initial()
        InitialUserDefine()
    End Sub

    Public Function InstallList() As List(Of SearchParameter) Implements ISearch.InstallList
        Return InstallResults()
    End Function

    ''' <summary>
    ''' Raises one row per account set and year. The rows of a set share ZTID, Name and
    ''' CompanyName; each row's Code is the set's code, a dash and the year, so the host can pick a
    ''' row by Code.
    ''' </summary>
    Public Overrides Sub LoadData()
        With mMainConfig
            .MainConn = Core.ConnectService.Instance.CreateProvider(.DataBaseType, .ConnectParamter.DataBase, .ConnectParamter.Server, .ConnectParamter.User, .ConnectParamter.Password)
        End With

        Dim sets As List(Of FinRowItem) = GetAccounts()
        If sets Is Nothing Then Return
        Dim codes As New List(Of String)()
        For i As Integer = 0 To sets.Count - 1
            Dim item As FinRowItem = sets(i)
            item.ZTID = item.Code
            mRowItem = item
            Dim years As List(Of Integer) = GetYears()
            If years Is Nothing OrElse years.Count = 0 Then Continue For

            For Each y As Integer In years
                Dim row As FinRowItem = item.CopyRow()
                row.Year = y
                row.BegYear = years.Min
                row.EndYear = years.Max
                mRowItem = row
                Dim periods As List(Of Integer) = GetPeriods()
                If periods Is Nothing OrElse periods.Count = 0 Then
                    row.BegPeriod = 1
                    row.EndPeriod = 12
                Else
                    row.BegPeriod = periods.Min
                    row.EndPeriod = periods.Max
                End If
                Dim company As String = GetCompanyName()
                If company <> "" Then row.CompanyName = company
                CustomizeDataRow(row)
                mRowItem = row

                ' The set's code is kept for the transfer. Two sets with one code (the Excel
                ' plug-ins give "") get their position added.
                row.SetCode = row.Code
                row.Code = row.SetCode & "-" & row.Year
                If codes.Contains(row.Code) Then row.Code &= "-" & (i + 1)
                codes.Add(row.Code)
                OnRowItemLoaded(row)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs, for each row, the steps TransferObjects asks for. A step that returns False does not
    ''' stop the others; an exception ends the transfer, and its text is TransferCompleted's
    ''' ErrorMessage.
    ''' </summary>
    Public Overrides Sub TransferDataSync(ByVal rows As List(Of RowItem))
        Dim errorMessage As String = ""
        Try
            For Each item As RowItem In rows
                Dim row As FinRowItem = CType(item, FinRowItem)
                Dim rowCode As String = row.Code
                ' The plug-ins' SQL uses the set's own code.
                If row.SetCode IsNot Nothing Then row.Code = row.SetCode
                mRowItem = row
                Try
                    ' Several plug-ins keep per-set state from GetYears and GetPeriods.
                    GetYears()
                    GetPeriods()
                    TransferRow()
                Finally
                    row.Code = rowCode
                End Try
            Next
        Catch ex As Exception
            errorMessage = Core.Common.GetException(ex).Message
        End Try
        OnTransferCompleted(errorMessage)
    End Sub

    Private Sub TransferRow()
        Dim objects As List(Of iTableObject) = TransferObjects.Instance.Objects
        RunStep("TransferDefine", AddressOf TransferDefine)
        RunStep("TransferPeriod", AddressOf TransferPeriod)
        If objects.Contains(iTableObject.iAcct) OrElse objects.Contains(iTableObject.iAcctX) Then
            RunStep("TransferProjectType", AddressOf TransferProjectType)
        End If
        If objects.Contains(iTableObject.iZHS) Then RunStep("TransferProject", AddressOf TransferProject)
        If objects.Contains(iTableObject.iAcct) Then RunStep("TransferAccount", AddressOf TransferAccount)
        If objects.Contains(iTableObject.iBal) Then RunStep("TransferBalance", AddressOf TransferBalance)
        If objects.Contains(iTableObject.iChange) Then RunStep("TransferBalanceFull", AddressOf TransferBalanceFull)
        If objects.Contains(iTableObject.iVch) OrElse objects.Contains(iTableObject.iVchD) Then
            RunStep("TransferVoucher", AddressOf TransferVoucher)
        End If
        For Each export As ITransferExport In TransferManage.Instance.ExportCommandList
            export.ExportCompleted(mRowItem)
        Next
    End Sub

    ''' <summary>
    ''' The step's result is not checked: a False step does not stop the others.
    ''' </summary>
    Private Sub RunStep(ByVal StepName As String, ByVal TransferStep As Func(Of Boolean))
        mTransfer.StepName = StepName
        Try
            TransferStep()
        Finally
            mTransfer.StepName = ""
        End Try
    End Sub

#End Region

#Region "插件工具"

    ''' <summary>
    ''' The alias clause that names an output column: " as Name".
    ''' </summary>
    Protected Function AppendColName(ByVal Name As String) As String
        Return " as " & Name
    End Function

    Protected Function AppendColName(ByVal Name As StdEnum.ColumnName) As String
        Return " as " & Name.ToString()
    End Function

    ''' <summary>
    ''' The periods of the current row, one row each: IntPeriod, StartPeriod and EndPeriod as
    ''' yyyy-MM-dd. Periods are calendar months whatever the arguments say.
    ''' </summary>
    Protected Function GetPeriodSQL(Optional ByVal PeriodType As Core.Enums.ePeriodType = Core.Enums.ePeriodType.Month, Optional ByVal Index As Integer = 0) As String
        Dim dt As New DataTable("Period")
        dt.Columns.Add("IntPeriod", GetType(Integer))
        dt.Columns.Add("StartPeriod", GetType(String))
        dt.Columns.Add("EndPeriod", GetType(String))
        For p As Integer = mRowItem.BegPeriod To mRowItem.EndPeriod
            Dim month As Integer = Math.Min(p, 12)
            dt.Rows.Add(p, DateSerial(mRowItem.Year, month, 1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                        DateSerial(mRowItem.Year, month + 1, 0).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        Next
        Return ConstantData(dt)
    End Function

    ''' <summary>
    ''' The current row's definition in one row: Code, Name, CompanyName, Year, BegPeriod and
    ''' EndPeriod. The arguments are not used.
    ''' </summary>
    Protected Function GetDefineData(Optional ByVal Cate1 As Global.Objects.Define.CodeCate = Global.Objects.Define.CodeCate.None, Optional ByVal Value1 As String = "",
                                     Optional ByVal Cate2 As Global.Objects.Define.CodeCate = Global.Objects.Define.CodeCate.None, Optional ByVal Value2 As String = "") As String
        Dim dt As New DataTable("Define")
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("CompanyName", GetType(String))
        dt.Columns.Add("Year", GetType(Integer))
        dt.Columns.Add("BegPeriod", GetType(Integer))
        dt.Columns.Add("EndPeriod", GetType(Integer))
        With mRowItem
            dt.Rows.Add(.Code, .Name, .CompanyName, .Year, .BegPeriod, .EndPeriod)
        End With
        Return ConstantData(dt)
    End Function

    ''' <summary>
    ''' Registers an option control for the plug-in's settings; there is no UI to show it here.
    ''' </summary>
    Protected Sub AddControl(ByVal c As StdTextBox)
        mControls.Add(c)
    End Sub

    ''' <summary>
    ''' A constant SELECT of the rows, written for the engine of the current row: Oracle, DB2 and
    ''' Interbase select from their one-row table, SQL Server takes N'' text.
    ''' </summary>
    Private Function ConstantData(ByVal dt As DataTable) As String
        If dt.Rows.Count = 0 Then Return ""
        Dim fromText As String = ""
        Dim unicode As Boolean = False
        If mRowItem.ItemConn IsNot Nothing Then
            Select Case mRowItem.ItemConn.ProviderType
                Case Core.DataProvider.DbCate.SQLServer
                    unicode = True
                Case Core.DataProvider.DbCate.Oracle
                    fromText = " from dual"
                Case Core.DataProvider.DbCate.DB2
                    fromText = " from sysibm.sysdummy1"
                Case Core.DataProvider.DbCate.Interbase
                    fromText = " from rdb$database"
            End Select
        End If

        Dim sql As New System.Text.StringBuilder()
        For Each dr As DataRow In dt.Rows
            If sql.Length > 0 Then sql.Append(" union all ")
            sql.Append("select ")
            For Each col As DataColumn In dt.Columns
                If col.Ordinal > 0 Then sql.Append(", ")
                If col.DataType Is GetType(String) Then
                    sql.Append(If(unicode, "N'", "'") & CStr(dr(col)).Replace("'", "''") & "'")
                Else
                    sql.Append(CStr(dr(col)))
                End If
                sql.Append(AppendColName(col.ColumnName))
            Next
            sql.Append(fromText)
        Next
        Return sql.ToString()
    End Function

#End Region

End Class
