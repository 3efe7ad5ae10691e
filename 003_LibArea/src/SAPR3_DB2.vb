' Runs the SAPR3 base setup, then sets the database type to DB2.
Imports Core.DataProvider
Public Class SAPR3_DB2
    Inherits SAPR3

    Protected Overrides Sub Initial()
        MyBase.Initial()
        CurrentMainConfig.DataBaseType = DbCate.DB2
    End Sub

End Class
