''' <summary>
''' What the host drives a plug-in through: Init, then the connection inputs, then LoadData, whose
''' rows come back through RowItemLoaded, then TransferDataSync, which ends with TransferCompleted.
''' </summary>
Public MustInherit Class LibBase

    ''' <summary>
    ''' Raised once per row, before LoadData returns.
    ''' </summary>
    Public Event RowItemLoaded(ByVal sender As Object, ByVal e As RowItemEventArgs)

    ''' <summary>
    ''' Raised when TransferDataSync ends; ErrorMessage is "" or the error that ended it.
    ''' </summary>
    Public Event TransferCompleted(ByVal sender As Object, ByVal e As TransferCompletedEventArgs)

    ''' <summary>
    ''' Engine, connections and connection inputs; created by Init.
    ''' </summary>
    Public MustOverride ReadOnly Property CurrentMainConfig As MainConfig

    ''' <summary>
    ''' Prepares the plug-in without connecting: the host sets the connection inputs afterwards.
    ''' </summary>
    Public MustOverride Sub Init(ByVal p As IInitParameter)

    Public MustOverride Sub LoadData()

    ''' <summary>
    ''' Transfers the given rows (those RowItemLoaded delivered) synchronously.
    ''' </summary>
    Public MustOverride Sub TransferDataSync(ByVal rows As List(Of RowItem))

    Protected Sub OnRowItemLoaded(ByVal row As RowItem)
        RaiseEvent RowItemLoaded(Me, New RowItemEventArgs(row))
    End Sub

    Protected Sub OnTransferCompleted(ByVal ErrorMessage As String)
        RaiseEvent TransferCompleted(Me, New TransferCompletedEventArgs(ErrorMessage))
    End Sub

End Class
