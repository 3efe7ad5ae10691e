' Runs the SAPR3 base setup, then sets the database type to Oracle.
Imports Core.DataProvider
Public Class SAPR3_Oracle
    Inherits SAPR3

    Protected Overrides Sub Initial()
        MyBase.Initial()
        CurrentMainConfig.DataBaseType = DbCate.Oracle
    End Sub

End Class
