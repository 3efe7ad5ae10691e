Namespace Core

    ''' <summary>Makes the providers the plug-ins use.</summary>
    Public Class ConnectService

#Region "UpdateCate"
        ''' <summary>The part of a provider that CreateProviderFrom replaces.</summary>
        Public Enum UpdateCate
            ' The database: a name, a schema, or the file or folder of a file engine.
            ' (On Interbase the file is FileName and DataBase names the server.)
            DataBase = 1
            Catalog = DataBase
            CreateCommand = DataBase
            OnlyDataBase = DataBase
            Others = DataBase
            ServerNameChanged = DataBase
            SetCurrentDataBase = DataBase
            DB = DataBase
            SelectCateDB = DataBase
            ConnectionString = DataBase
            COPY = DataBase
            FromProvider = DataBase
            DataBaseName = DataBase
            SQL = DataBase
            DbServer = DataBase
            CatalogOnly = DataBase
            NewTreeByObjects = DataBase
            Master = DataBase
            Modify = DataBase
            Current = DataBase
            OutSide = DataBase
            Slave = DataBase
            Central = DataBase
            Base = DataBase
            NewDatabase = DataBase
            iTableChanged = DataBase
            iDataBase = DataBase
            ExtendProperty = DataBase
            iDataBased = DataBase
            ExcelConn = DataBase
            AllFile = DataBase
            MDBFile = DataBase
            Config = DataBase
            Access = DataBase
            Path = DataBase
            OnlyPath = DataBase
            DATAFILE = DataBase
            From = DataBase
            ' The data file.
            FileName = 2
            FullPath = FileName
            DataSource = FileName
            ' The server.
            Server = 3
        End Enum
#End Region

#Region "Instance"
        Private Shared ReadOnly mInstance As New ConnectService

        Public Shared ReadOnly Property Instance As ConnectService
            Get
                Return mInstance
            End Get
        End Property
#End Region

#Region "Providers"
        ''' <summary>A provider of that engine. For Excel the 3rd argument is the extended-properties suffix.</summary>
        Public Function CreateProvider(ByVal Cate As DataProvider.DbCate, ByVal DataBase As String, ByVal Server As String,
                                       Optional ByVal User As String = "", Optional ByVal Password As String = "") As DataProvider
            Dim p As New DataProvider(Cate)
            If If(Server, "").TrimStart.StartsWith(";") Then
                p.ConnectStringModel = NewConnectionModel(Cate, DataBase, "", User, Password, Server, "", "", "", "")
            Else
                p.ConnectStringModel = NewConnectionModel(Cate, DataBase, Server, User, Password, "", "", "", "", "")
            End If
            Return p
        End Function

        ''' <summary>A new provider like Source, with the part What replaced by Value. Source stays as it was.</summary>
        Public Shared Function CreateProviderFrom(ByVal Source As DataProvider, ByVal What As UpdateCate, ByVal Value As String) As DataProvider
            If Source Is Nothing Then Return Nothing
            Dim p As New DataProvider(Source.ProviderType)
            Dim m As ConnectModel = If(Source.ConnectStringModel, New ConnectModel).Clone()
            If Value Is Nothing Then Value = ""
            Select Case What
                Case UpdateCate.Server
                    m.Server = Value
                Case UpdateCate.FileName
                    m.DataBase = Value
                Case Else
                    If Source.ProviderType = DataProvider.DbCate.Interbase Then m.Server = Value Else m.DataBase = Value
            End Select
            p.ConnectStringModel = m
            p.CommandText = Source.CommandText
            Return p
        End Function

        ''' <summary>A connection model. A SQLite file needs only Cate and DataBase.</summary>
        Public Function NewConnectionModel(ByVal Cate As DataProvider.DbCate, ByVal DataBase As String, ByVal Server As String,
                                           ByVal User As String, ByVal Password As String, ByVal ExtendProperties As String,
                                           ByVal Port As String, ByVal Dsn As String, ByVal Driver As String, ByVal Charset As String) As ConnectModel
            Return New ConnectModel With {.Cate = Cate, .DataBase = If(DataBase, ""), .Server = If(Server, ""), .User = If(User, ""),
                .Password = If(Password, ""), .ExtendProperties = If(ExtendProperties, ""), .Port = If(Port, ""), .Dsn = If(Dsn, ""),
                .Driver = If(Driver, ""), .Charset = If(Charset, "")}
        End Function
#End Region

    End Class

End Namespace
