Imports Std

''' <summary>
''' A plug-in with one account set, S1, for the years 2022 and 2023 and the periods 1 to 3. Each
''' step records its name, hands StepData(step) to TranData (TransferDefine and TransferPeriod hand
''' GetDefineData and GetPeriodSQL) and returns False. TransferVoucher adds a second batch.
''' </summary>
Public Class TestPlugin
    Inherits LibFinCollect

    ''' <summary>
    ''' Step names in call order, one entry per RunStep call; the name is added before any throw, so
    ''' a failing step is listed too.
    ''' </summary>
    Public ReadOnly Calls As New List(Of String)
    ''' <summary>
    ''' Text handed to TranData for a step, looked up by its exact name, and used only when the step
    ''' passes Nothing.
    ''' </summary>
    Public ReadOnly StepData As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds TranData's result from each step's first call, keyed by step name; TransferVoucher's
    ''' second call is not stored.
    ''' </summary>
    Public ReadOnly Results As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' RunStep throws InvalidOperationException for the step whose name equals this value, after
    ''' recording that step in Calls.
    ''' </summary>
    Public FailStep As String = ""
    ''' <summary>
    ''' Becomes the connection of the only account row GetAccounts builds.
    ''' </summary>
    Public Conn As Core.DataProvider

    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLite
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Return Nothing
    End Function

    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim r As New FinRowItem With {.Code = "S1", .Name = "Set one", .CompanyName = "Company", .ItemConn = Conn}
        Return New List(Of FinRowItem) From {r}
    End Function

    Protected Overrides Function GetYears() As List(Of Integer)
        Return New List(Of Integer) From {2022, 2023}
    End Function

    Protected Overrides Function GetPeriods() As List(Of Integer)
        Return New List(Of Integer) From {1, 2, 3}
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Records the step, then passes TranData the step's own data, else StepData(name), else "".
    ''' For example, TransferAccount with StepData("TransferAccount") = "x" passes "x", and with no
    ''' entry passes "".
    ''' </summary>
    Private Function RunStep(ByVal name As String, Optional ByVal data As String = Nothing) As Boolean
        Calls.Add(name)
        ' Throws before TranData, so the failing step gets no entry in Results.
        If name = FailStep Then Throw New InvalidOperationException("failed in " & name)
        ' A step's own non-Nothing data wins over StepData.
        If data Is Nothing AndAlso StepData.ContainsKey(name) Then data = StepData(name)
        ' A later call with the same name overwrites the stored result.
        Results(name) = CurrentTransfer.TranData(If(data, ""))
        ' The second call runs after the first result is stored, passes "" and True, and its
        ' result is dropped.
        If name = "TransferVoucher" Then CurrentTransfer.TranData("", True)
        ' Every step returns False, whatever TranData gave.
        Return False
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        Return RunStep("TransferDefine", GetDefineData())
    End Function
    Protected Overrides Function TransferPeriod() As Boolean
        Return RunStep("TransferPeriod", GetPeriodSQL())
    End Function
    Protected Overrides Function TransferProjectType() As Boolean
        Return RunStep("TransferProjectType")
    End Function
    Protected Overrides Function TransferProject() As Boolean
        Return RunStep("TransferProject")
    End Function
    Protected Overrides Function TransferAccount() As Boolean
        Return RunStep("TransferAccount")
    End Function
    Protected Overrides Function TransferBalance() As Boolean
        Return RunStep("TransferBalance")
    End Function
    Protected Overrides Function TransferBalanceFull() As Boolean
        Return RunStep("TransferBalanceFull")
    End Function
    Protected Overrides Function TransferVoucher() As Boolean
        Return RunStep("TransferVoucher")
    End Function
    Protected Overrides Function TransferICCate() As Boolean
        Return RunStep("TransferICCate")
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Return RunStep("TransferICType")
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Return RunStep("TransferICItem")
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Return RunStep("TransferICStock")
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Return RunStep("TransferICBussType")
    End Function
    Protected Overrides Function TransferICBal() As Boolean
        Return RunStep("TransferICBal")
    End Function
    Protected Overrides Function TransferICList() As Boolean
        Return RunStep("TransferICList")
    End Function
    Protected Overrides Function TransferIC_Buy() As Boolean
        Return RunStep("TransferIC_Buy")
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Return RunStep("TransferIC_Sale")
    End Function
    Protected Overrides Function TransferWage() As Boolean
        Return RunStep("TransferWage")
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Return RunStep("TransferFA_Cate")
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Return RunStep("TransferFA_Card")
    End Function
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Return RunStep("TransferFA_Depreciation")
    End Function

End Class

''' <summary>
''' Keeps what the transfer hands over: one entry per batch, and the rows whose steps are done.
''' </summary>
Public Class TestExporter
    Implements ITransferExport

    ''' <summary>
    ''' One ExportData call's arguments, as they were when it was made.
    ''' </summary>
    Public Class Batch
        Public Code As String
        Public Year As Integer
        Public StepName As String
        Public Data As DataTable
        Public Append As Boolean
    End Class

    ''' <summary>
    ''' Batches are kept in arrival order, so Find sees earlier batches first.
    ''' </summary>
    Public ReadOnly Batches As New List(Of Batch)
    Public ReadOnly Completed As New List(Of String)

    Public Sub ExportData(ByVal Row As FinRowItem, ByVal StepName As String, ByVal Data As DataTable, ByVal Append As Boolean) Implements ITransferExport.ExportData
        ' Only Code and Year are read from the row; Data is kept as the same table object that was
        ' passed in.
        Batches.Add(New Batch With {.Code = Row.Code, .Year = Row.Year, .StepName = StepName, .Data = Data, .Append = Append})
    End Sub

    Public Sub ExportCompleted(ByVal Row As FinRowItem) Implements ITransferExport.ExportCompleted
        ' Each finished row is kept as code and year joined by a slash, for example "S1/2022".
        Completed.Add(Row.Code & "/" & Row.Year)
    End Sub

    Public Function Find(ByVal StepName As String) As Batch
        ' Gives the earliest batch of the step, or Nothing when that step sent none; for
        ' TransferVoucher this is the first of its two batches.
        Return Batches.Find(Function(b) b.StepName = StepName)
    End Function

End Class
