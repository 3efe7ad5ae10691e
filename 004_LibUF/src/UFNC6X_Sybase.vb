' Runs the inherited initialization first, then sets the main configuration's database type to
' Sybase.
Imports Std
Imports ERPLibrary.Extend
Imports Core.Encrypt

Public Class UFNC6X_Sybase
    Inherits UFNC6X

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SYBASE
    End Sub

End Class
