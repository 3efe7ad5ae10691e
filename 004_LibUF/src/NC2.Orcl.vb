' Runs the inherited UFNC2 initialization first, then sets the main configuration's database type
' to DbCate.Orcl.
Imports Core
Imports Std

Public Class UFNC2_Orcl
    Inherits UFNC2

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Orcl
    End Sub

End Class
