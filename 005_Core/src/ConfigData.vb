Imports Core

Namespace Config

    ''' <summary>One configured software: a plug-in class and the family it belongs to.</summary>
    Public Class Model
        ''' <summary>Software code (the class name).</summary>
        Public Property fCode As String = ""
        ''' <summary>The type Common.GetObject creates: "LibArea.X" or "LibUF.X".</summary>
        Public Property fObject As String = ""
        ''' <summary>Family code, a row of Category.</summary>
        Public Property fCate As String = ""
    End Class

    ''' <summary>The configuration store: Config.db (SQLite) beside Core.dll, made from Config.sql.</summary>
    Public Class ConfigData

        Private mDb As DataProvider

        ''' <summary>Opens the store; calling it again keeps the open one.</summary>
        Public Sub Init()
            If mDb IsNot Nothing Then Exit Sub
            Dim file As String = System.IO.Path.Combine(Common.CoreFolder(), "Config.db")
            If Not System.IO.File.Exists(file) Then Throw New System.IO.FileNotFoundException("The configuration store is missing.", file)
            Dim db As New DataProvider(DataProvider.DbCate.SQLite)
            db.ConnectStringModel = ConnectService.Instance.NewConnectionModel(DataProvider.DbCate.SQLite, file, "", "", "", "", "", "", "", "")
            mDb = db
        End Sub

        ''' <summary>The Model rows that the SQL fragment selects (e.g. " and fCode='x'").</summary>
        Public Function GetModelTable(ByVal sWhere As String) As List(Of Model)
            Init()
            Dim lst As New List(Of Model)
            mDb.CommandText = "select fCode, fObject, fCate from Model where 1=1 " & sWhere & " order by fCode"
            For Each r As DataRow In mDb.GetDataTable().Rows
                lst.Add(New Model With {.fCode = Common.FormatValue(r("fCode")), .fObject = Common.FormatValue(r("fObject")), .fCate = Common.FormatValue(r("fCate"))})
            Next
            Return lst
        End Function

    End Class

End Namespace
