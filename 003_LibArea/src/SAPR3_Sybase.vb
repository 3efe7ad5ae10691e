' Runs the SAPR3 base setup, then sets the database type to Sybase.
Imports Core.DataProvider
Public Class SAPR3_Sybase
    Inherits SAPR3

    Protected Overrides Sub Initial()
        MyBase.Initial()
        CurrentMainConfig.DataBaseType = DbCate.Sybase
    End Sub

End Class
