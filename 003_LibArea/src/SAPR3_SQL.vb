' Runs the SAPR3 base setup, then sets the database type to MSSQL.
Imports Core.DataProvider
Public Class SAPR3_SQL
    Inherits SAPR3

    Protected Overrides Sub Initial()
        MyBase.Initial()
        CurrentMainConfig.DataBaseType = DbCate.MSSQL
    End Sub

End Class
