' Runs the inherited UFNC2 initialization first, then sets the main configuration's database type
' to DbCate.IBM_DB2.
Imports Core
Imports Std

Public Class UFNC2_DB2
    Inherits UFNC2

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.IBM_DB2
    End Sub



End Class
