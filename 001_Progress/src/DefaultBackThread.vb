''' <summary>
''' Empty subclass of BackgroundWorker that serves as AsyncHelper's base.
''' </summary>
Public Class DefaultBackThread
    Inherits System.ComponentModel.BackgroundWorker

End Class
