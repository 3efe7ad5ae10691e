' Runs the inherited UFNC2 initialization first, then sets the main configuration's database type
' to DbCate.Sybase.
Imports Core

Public Class UFNC2_Sybase
    Inherits UFNC2

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase
    End Sub

End Class
