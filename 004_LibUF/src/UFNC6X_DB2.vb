' Runs the inherited initialization first, then sets the main configuration's database type to
' DB2.
Imports Std
Imports ERPLibrary.Extend
Imports Core.Encrypt

Public Class UFNC6X_DB2
    Inherits UFNC6X

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.DB2
    End Sub

End Class
