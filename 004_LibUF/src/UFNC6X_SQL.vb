' Runs the inherited initialization first, then sets the main configuration's database type to SQL
' Server.
Imports Std
Imports ERPLibrary.Extend
Imports Core.Encrypt

Public Class UFNC6X_SQL
    Inherits UFNC6X

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLSvr
    End Sub

End Class
