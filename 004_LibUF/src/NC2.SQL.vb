' Runs the inherited UFNC2 initialization first, then sets the main configuration's database type
' to DbCate.SQLSERVER.
Imports Core

Public Class UFNC2_SQL
    Inherits UFNC2
    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.SQLSERVER
    End Sub

End Class
