Imports System.IO

''' <summary>
''' Receives the rows each transfer step gives. StepName is the LibFinCollect step (TransferDefine,
''' TransferPeriod, TransferProjectType, TransferProject, TransferAccount, TransferBalance,
''' TransferBalanceFull, TransferVoucher). Data is never Nothing; Append False is the step's first
''' batch for the row, True a later one. Columns carry the AppendColName names.
''' </summary>
Public Interface ITransferExport
    Sub ExportData(ByVal Row As FinRowItem, ByVal StepName As String, ByVal Data As DataTable, ByVal Append As Boolean)
    ''' <summary>
    ''' Called once per row after its steps ran.
    ''' </summary>
    Sub ExportCompleted(ByVal Row As FinRowItem)
End Interface

''' <summary>
''' The exporters every transfer hands its rows to (shared by all plug-ins).
''' </summary>
Public Class TransferManage

    Private Shared mInstance As New TransferManage()
    Private mExportCommandList As New List(Of ITransferExport)()

    Public Shared ReadOnly Property Instance As TransferManage
        Get
            Return mInstance
        End Get
    End Property

    Public ReadOnly Property ExportCommandList As List(Of ITransferExport)
        Get
            Return mExportCommandList
        End Get
    End Property

End Class

''' <summary>
''' The tables the host asks for; TransferDataSync picks its steps from them.
''' </summary>
Public Enum iTableObject
    iAcct
    iAcctX
    iZHS
    iVch
    iChange
    iBal
    iVchD
End Enum

Public Class TransferObjects

    Private Shared mInstance As New TransferObjects()
    Private mObjects As New List(Of iTableObject)()

    Public Shared ReadOnly Property Instance As TransferObjects
        Get
            Return mInstance
        End Get
    End Property

    Public ReadOnly Property Objects As List(Of iTableObject)
        Get
            Return mObjects
        End Get
    End Property

End Class

''' <summary>
''' CurrentTransfer: reads the data a step gives and hands it to the exporters.
''' </summary>
Public Class DataTransfer

    Private mOwner As LibFinCollect

    Friend Sub New(ByVal Owner As LibFinCollect)
        mOwner = Owner
    End Sub

    ''' <summary>
    ''' The step TransferDataSync is running; the exporters get it with the rows.
    ''' </summary>
    Friend StepName As String = ""

    ''' <summary>
    ''' Data is SQL run on CurrentRowItem.ItemConn (False, with nothing run, when the row has no
    ''' connection), the path of an XML file DataTable.WriteXml wrote with its schema, or "" for no
    ''' data (True). Append False is the step's first batch, True a later one.
    ''' </summary>
    Public Function TranData(ByVal Data As String, Optional ByVal Append As Boolean = False) As Boolean
        Dim row As FinRowItem = mOwner.CurrentRowItem
        Dim dt As DataTable
        Data = If(Data, "").Trim
        If Data = "" Then
            dt = New DataTable()
        ElseIf File.Exists(Data) Then
            Dim ds As New DataSet()
            ds.ReadXml(Data)
            dt = If(ds.Tables.Count > 0, ds.Tables(0), New DataTable())
        Else
            If row.ItemConn Is Nothing Then Return False
            row.ItemConn.CommandText = Data
            dt = row.ItemConn.GetDataTable()
            If dt Is Nothing Then Return False
        End If

        For Each export As ITransferExport In TransferManage.Instance.ExportCommandList
            export.ExportData(row, StepName, dt, Append)
        Next
        Return True
    End Function

End Class

Public Class RowItemEventArgs
    Inherits EventArgs

    Private mInforRow As RowItem

    Public Sub New(ByVal InforRow As RowItem)
        mInforRow = InforRow
    End Sub

    ''' <summary>
    ''' The loaded row (a FinRowItem).
    ''' </summary>
    Public ReadOnly Property InforRow As RowItem
        Get
            Return mInforRow
        End Get
    End Property

End Class

Public Class TransferCompletedEventArgs
    Inherits EventArgs

    Private mErrorMessage As String

    Public Sub New(ByVal ErrorMessage As String)
        mErrorMessage = ErrorMessage
    End Sub

    ''' <summary>
    ''' "" when every row was transferred, else the error that ended the transfer.
    ''' </summary>
    Public ReadOnly Property ErrorMessage As String
        Get
            Return mErrorMessage
        End Get
    End Property

End Class
