' Runs the inherited initialization first, then sets the main configuration's database type to
' Oracle.
Imports Std
Imports ERPLibrary.Extend
Imports Core.Encrypt

Public Class UFNC6X_Orcl
    Inherits UFNC6X

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle
    End Sub

End Class
