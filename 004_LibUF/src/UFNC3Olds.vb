' Four UFNC3 subclasses each run the base Initial and then set the current main config's database
' type to one provider: DB2, Oracle, SQL Server or Sybase. Which class is instantiated decides the
' database type.
Imports Extend.Instance
Imports System.text
Imports Extend

Public Class UFNC3_DB2
    Inherits UFNC3

    Protected Overrides Sub Initial()
        ' The base setup runs before the assignment below, so this type is the value left after
        ' Initial finishes.
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.db2
    End Sub

End Class

Public Class UFNC3_Orcl
    Inherits UFNC3

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.oracle
    End Sub

End Class

Public Class UFNC3_SQL
    Inherits UFNC3

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.sqlserver
    End Sub

End Class

Public Class UFNC3_Sybase
    Inherits UFNC3

    Protected Overrides Sub Initial()
        MyBase.Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.sybase
    End Sub


End Class
