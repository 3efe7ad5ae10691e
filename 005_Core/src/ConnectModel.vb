Imports System.Text

Namespace Core

    ''' <summary>
    ''' What a DataProvider connects to: the engine, the server, the database (a name, a schema, a
    ''' file or a folder, as the engine takes it), the login and the extended properties.
    ''' </summary>
    Public Class ConnectModel

#Region "Fields"
        Public Property Cate As DataProvider.DbCate
        ''' <summary>Database name, Oracle/DB2 schema, data file (.mdb, .xls, .db, .gdb) or data folder (DBF, Paradox, text).</summary>
        Public Property DataBase As String = ""
        Public Property Server As String = ""
        Public Property User As String = ""
        Public Property Password As String = ""
        ''' <summary>Extra connection-string text, e.g. ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'".</summary>
        Public Property ExtendProperties As String = ""
        Public Property Port As String = ""
        ''' <summary>An ODBC data source name; when set the ODBC engines connect through it.</summary>
        Public Property Dsn As String = ""
        ''' <summary>The ODBC driver name, when the default one of the engine does not fit.</summary>
        Public Property Driver As String = ""
        Public Property Charset As String = ""
#End Region

#Region "ConnectString"
        ''' <summary>The connection string of the engine; Nothing when the model names nothing to connect to.</summary>
        Public ReadOnly Property ConnectString As String
            Get
                If Str(DataBase) = "" AndAlso Str(Server) = "" AndAlso Str(Dsn) = "" Then Return Nothing
                Dim sb As New StringBuilder
                Select Case Cate
                    Case DataProvider.DbCate.SQLite
                        Add(sb, "Data Source", DataBase)
                        Add(sb, "Version", "3")
                        ' A missing store is an error, not a new empty file.
                        Add(sb, "FailIfMissing", "True")
                        Add(sb, "Password", Password)
                    Case DataProvider.DbCate.SQLServer
                        Add(sb, "Data Source", If(Str(Port) = "", Server, Server & "," & Port))
                        Add(sb, "Initial Catalog", DataBase)
                        If Str(User) = "" Then
                            Add(sb, "Integrated Security", "SSPI")
                        Else
                            Add(sb, "User ID", User)
                            Add(sb, "Password", Password)
                        End If
                    Case DataProvider.DbCate.Oracle
                        ' The database is the schema: the plug-ins qualify the tables with it themselves.
                        Add(sb, "Data Source", Server)
                        Add(sb, "User ID", User)
                        Add(sb, "Password", Password)
                    Case DataProvider.DbCate.Sybase
                        OdbcDriver(sb, "Adaptive Server Enterprise")
                        Add(sb, "Server", Server)
                        Add(sb, "Port", If(Str(Port) = "", "5000", Port))
                        Add(sb, "Database", DataBase)
                        Login(sb)
                    Case DataProvider.DbCate.SQLAnywhere
                        OdbcDriver(sb, "SQL Anywhere 12")
                        ' A .db file is started as a local engine, a name is a database on the server.
                        If IsFile(DataBase) Then
                            Add(sb, "DBF", DataBase)
                        Else
                            Add(sb, "DBN", DataBase)
                        End If
                        Add(sb, "ENG", Server)
                        Login(sb)
                    Case DataProvider.DbCate.DB2
                        OdbcDriver(sb, "IBM DB2 ODBC DRIVER")
                        Add(sb, "Database", DataBase)
                        Add(sb, "Hostname", Server)
                        Add(sb, "Port", If(Str(Port) = "", "50000", Port))
                        Add(sb, "Protocol", "TCPIP")
                        Login(sb)
                    Case DataProvider.DbCate.Interbase
                        OdbcDriver(sb, "Firebird/InterBase(r) driver")
                        ' Without a server the .gdb file is opened locally.
                        Add(sb, "Dbname", If(Str(Server) = "", DataBase, Server & ":" & DataBase))
                        Add(sb, "Charset", Charset)
                        Login(sb)
                    Case DataProvider.DbCate.CVSDB
                        OdbcDriver(sb, "Microsoft Text Driver (*.txt; *.csv)")
                        Add(sb, "Dbq", DataBase)
                        Add(sb, "Extensions", "asc,csv,tab,txt")
                    Case DataProvider.DbCate.Excel
                        Add(sb, "Provider", "Microsoft.Jet.OLEDB.4.0")
                        Add(sb, "Data Source", DataBase)
                    Case Else
                        ' Jet: an .mdb file, or a folder of dBase/FoxPro (.dbf) or Paradox (.db) tables.
                        Add(sb, "Provider", "Microsoft.Jet.OLEDB.4.0")
                        Add(sb, "Data Source", DataBase)
                        If IsFile(DataBase) Then
                            Add(sb, "User ID", If(Str(User) = "", "Admin", User))
                            Add(sb, "Jet OLEDB:Database Password", Password)
                        ElseIf Str(ExtendProperties) = "" Then
                            Add(sb, "Extended Properties", If(IsParadox(DataBase), "Paradox 5.x", "dBASE IV"))
                        End If
                End Select
                Dim ext As String = Str(ExtendProperties).Trim
                If ext <> "" Then
                    If Not ext.StartsWith(";") AndAlso sb.Length > 0 Then sb.Append(";")
                    sb.Append(ext)
                End If
                Return sb.ToString.TrimStart(";"c)
            End Get
        End Property
#End Region

#Region "Helpers"
        Friend Function Clone() As ConnectModel
            Return DirectCast(MemberwiseClone(), ConnectModel)
        End Function

        Private Sub OdbcDriver(ByVal sb As StringBuilder, ByVal sDefault As String)
            If Str(Dsn) <> "" Then
                Add(sb, "DSN", Dsn)
            Else
                Add(sb, "Driver", "{" & If(Str(Driver) = "", sDefault, Driver) & "}")
            End If
        End Sub

        Private Sub Login(ByVal sb As StringBuilder)
            Add(sb, "UID", User)
            Add(sb, "PWD", Password)
        End Sub

        Private Shared Sub Add(ByVal sb As StringBuilder, ByVal sKey As String, ByVal sValue As String)
            If Str(sValue) = "" Then Exit Sub
            If sb.Length > 0 Then sb.Append(";")
            sb.Append(sKey).Append("=").Append(sValue)
        End Sub

        Private Shared Function Str(ByVal s As String) As String
            Return If(s, "")
        End Function

        Private Shared Function IsFile(ByVal sPath As String) As Boolean
            Return System.IO.Path.HasExtension(Str(sPath)) AndAlso Not System.IO.Directory.Exists(sPath)
        End Function

        Private Shared Function IsParadox(ByVal sFolder As String) As Boolean
            Try
                Return System.IO.Directory.GetFiles(sFolder, "*.db").Length > 0 AndAlso System.IO.Directory.GetFiles(sFolder, "*.dbf").Length = 0
            Catch
                Return False
            End Try
        End Function
#End Region

    End Class

End Namespace
