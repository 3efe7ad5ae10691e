Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Core

    ''' <summary>
    ''' Runs CommandText on the engine of its DbCate through ADO.NET. Each call opens one connection
    ''' and closes it again. Excel workbooks are read with ExcelDataReader.
    ''' </summary>
    Public Class DataProvider

#Region "DbCate"
        ''' <summary>The database engines. Each plug-in spells them its own way.</summary>
        Public Enum DbCate
            ' Jet (=0): an Access .mdb, or a folder of dBase/FoxPro/Paradox tables read through Jet ISAM.
            MSAccess = 0
            Access = MSAccess
            dBase = MSAccess
            FoxPro = MSAccess
            FlowGrid = MSAccess
            Cate_Access_41 = MSAccess
            oleDb = MSAccess
            ' SQL Server (=1).
            SQLServer = 1
            MSSQL = SQLServer
            MSS = SQLServer
            SQL = SQLServer
            SQL2000 = SQLServer
            SqlServer2008 = SQLServer
            iSQLSERVER = SQLServer
            SQLSRV = SQLServer
            SqlCE = SQLServer
            SQLSvr = SQLServer
            MS_SQL = SQLServer
            Odbc = SQLServer
            SybaseASE = SQLServer
            ' Oracle (=2).
            Oracle = 2
            MSOracle = Oracle
            iORACLE = Oracle
            Orcl = Oracle
            Cate_DBF = Oracle
            ' Sybase ASE (=3).
            Sybase = 3
            MySql = Sybase
            DBF = Sybase
            ' DB2 (=4), and the DB2-like servers of NC and SAP.
            DB2 = 4
            IBM_DB2 = DB2
            KDB = DB2
            UF = DB2
            HANADB = DB2
            ' Interbase (=5): a .gdb file, local or on a server.
            Interbase = 5
            SuperDataCE = Interbase
            AccessOleDb = Interbase
            ' SQL Anywhere (=6).
            SQLAnywhere = 6
            AnyWhere = SQLAnywhere
            NetGroup = SQLAnywhere
            I6 = SQLAnywhere
            vBaseDB = SQLAnywhere
            Access2003 = SQLAnywhere
            Cate_Pervasive = SQLAnywhere
            ' Excel workbook (=7).
            Excel = 7
            iExcel = Excel
            Excel_97_2003 = Excel
            ExcelOle = Excel
            ExcelDB03 = Excel
            ' SQLite file (=8).
            SQLite = 8
            ' Folder of comma-separated text backups (=9).
            CVSDB = 9
            ' Placeholder a subclass replaces (=10000).
            SAPR3 = 10000
            UFNC3 = SAPR3
        End Enum
#End Region

#Region "Fields"
        Private mCate As DbCate
        Private mModel As ConnectModel
        Private mCommandText As String = ""
#End Region

#Region "Constructor and properties"
        Public Sub New(ByVal Cate As DbCate)
            mCate = Cate
            mModel = New ConnectModel With {.Cate = Cate}
        End Sub

        ''' <summary>The SQL the next GetDataTable/GetValue/Execute runs.</summary>
        Public Property CommandText As String
            Get
                Return mCommandText
            End Get
            Set(ByVal value As String)
                mCommandText = value
            End Set
        End Property

        ''' <summary>The engine the provider was created with.</summary>
        Public ReadOnly Property ProviderType As DbCate
            Get
                Return mCate
            End Get
        End Property

        Public Property ConnectStringModel As ConnectModel
            Get
                Return mModel
            End Get
            Set(ByVal value As ConnectModel)
                mModel = value
                If mModel IsNot Nothing Then mModel.Cate = mCate
            End Set
        End Property
#End Region

#Region "Commands"
        Public Function GetDataTable() As DataTable
            If mCate = DbCate.Excel Then Return ExcelSelect(mCommandText)
            Dim ds As DataSet = GetDataSet()
            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function

        Public Function GetDataSet() As DataSet
            Dim ds As New DataSet
            If mCate = DbCate.Excel Then
                ds.Tables.Add(ExcelSelect(mCommandText))
                Return ds
            End If
            Using conn As DbConnection = Open()
                Using cmd As DbCommand = NewCommand(conn, Nothing)
                    Using adp As DbDataAdapter = Factory().CreateDataAdapter()
                        adp.SelectCommand = cmd
                        adp.Fill(ds)
                    End Using
                End Using
            End Using
            Return ds
        End Function

        ''' <summary>The first cell of the result; DBNull.Value when there is none.</summary>
        Public Function GetValue() As Object
            Dim dt As DataTable = GetDataTable()
            If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then Return DBNull.Value
            Return dt.Rows(0)(0)
        End Function

        ''' <summary>
        ''' Runs CommandText. Values are bound in order to the parameters @p0, @p1, ... written in it.
        ''' Returns "" on success, else the error text.
        ''' </summary>
        Public Function Execute(ByVal ParamArray Values() As Object) As String
            Try
                If mCate = DbCate.Excel Then
                    ExcelSelect(mCommandText)
                    Return ""
                End If
                Using conn As DbConnection = Open()
                    Using cmd As DbCommand = NewCommand(conn, Values)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Return ""
            Catch ex As Exception
                Return Common.GetException(ex).Message
            End Try
        End Function

        ''' <summary>Runs CommandText (an update) and returns the rows it changed.</summary>
        Public Function GetRowCount() As Integer
            Using conn As DbConnection = Open()
                Using cmd As DbCommand = NewCommand(conn, Nothing)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        ''' <summary>CommandText with values bound to @p0, @p1, ... (for Core's own metadata queries).</summary>
        Friend Function Query(ByVal sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            Using conn As DbConnection = Open()
                Using cmd As DbCommand = NewCommand(conn, Values, sql)
                    Using rd As DbDataReader = cmd.ExecuteReader()
                        dt.Load(rd)
                    End Using
                End Using
            End Using
            Return dt
        End Function
#End Region

#Region "Connection"
        ''' <summary>The ADO.NET factory of the engine.</summary>
        Friend Function Factory() As DbProviderFactory
            Select Case mCate
                Case DbCate.SQLite
                    ' Mono registers its own SQLite provider; on Windows System.Data.SQLite does the same work.
                    Try
                        Return DbProviderFactories.GetFactory("Mono.Data.Sqlite")
                    Catch ex As ArgumentException
                        Return DbProviderFactories.GetFactory("System.Data.SQLite")
                    End Try
                Case DbCate.SQLServer
                    Return DbProviderFactories.GetFactory("System.Data.SqlClient")
                Case DbCate.Oracle
                    Return DbProviderFactories.GetFactory("System.Data.OracleClient")
                Case DbCate.Sybase, DbCate.SQLAnywhere, DbCate.DB2, DbCate.Interbase, DbCate.CVSDB
                    Return DbProviderFactories.GetFactory("System.Data.Odbc")
                Case DbCate.MSAccess
                    Return System.Data.OleDb.OleDbFactory.Instance
                Case Else
                    Throw New NotSupportedException("No ADO.NET provider for database type " & CInt(mCate))
            End Select
        End Function

        Friend Function Open() As DbConnection
            ' Mono's OleDb is a stub with no factory Instance: its connection string builder raises the driver's
            ' own error. (A stub OleDbConnection raises it too, but its finalizer throws again and ends the process.)
            If mCate = DbCate.MSAccess AndAlso System.Data.OleDb.OleDbFactory.Instance Is Nothing Then Dim check As New System.Data.OleDb.OleDbConnectionStringBuilder(mModel.ConnectString)
            Dim conn As DbConnection = Factory().CreateConnection()
            conn.ConnectionString = mModel.ConnectString
            conn.Open()
            Return conn
        End Function

        Private Function NewCommand(ByVal conn As DbConnection, ByVal Values() As Object, Optional ByVal sql As String = Nothing) As DbCommand
            Dim cmd As DbCommand = conn.CreateCommand()
            Dim text As String = If(sql, mCommandText)
            If Values IsNot Nothing AndAlso Values.Length > 0 Then
                ' ODBC and OleDb take positional "?" markers, OracleClient takes ":name".
                Dim namedMarkers As Boolean = (mCate = DbCate.SQLServer OrElse mCate = DbCate.SQLite OrElse mCate = DbCate.Oracle)
                Dim names As New List(Of String)
                For Each m As Match In Regex.Matches(text, "@p(\d+)\b")
                    If Not namedMarkers OrElse Not names.Contains(m.Value) Then names.Add(m.Value)
                Next
                If mCate = DbCate.Oracle Then text = Regex.Replace(text, "@p(\d+)\b", ":p$1")
                If Not namedMarkers Then text = Regex.Replace(text, "@p(\d+)\b", "?")
                For Each n As String In names
                    Dim p As DbParameter = cmd.CreateParameter()
                    p.ParameterName = If(mCate = DbCate.Oracle, "p" & n.Substring(2), n)
                    Dim v As Object = Values(CInt(n.Substring(2)))
                    p.Value = If(v, DBNull.Value)
                    cmd.Parameters.Add(p)
                Next
            End If
            cmd.CommandText = text
            Return cmd
        End Function
#End Region

#Region "Excel"
        ''' <summary>
        ''' "select [top N] * from [sheet]" on the workbook: the cells as text rows, the first row
        ''' included (HDR=NO), columns F1..Fn as Jet names them.
        ''' </summary>
        Private Function ExcelSelect(ByVal sql As String) As DataTable
            Dim m As Match = Regex.Match(If(sql, ""), "^\s*select\s+(?:top\s+(\d+)\s+)?\*\s+from\s+\[?(.+?)\]?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New NotSupportedException("The Excel engine only reads ""select [top N] * from [sheet]"": " & sql)
            Dim top As Integer = If(m.Groups(1).Success, CInt(m.Groups(1).Value), Integer.MaxValue)
            Dim sheet As String = SheetName(m.Groups(2).Value)
            Dim dt As New DataTable(sheet)
            Using fs As New FileStream(mModel.DataBase, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using rd As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                    Do
                        If String.Equals(rd.Name, sheet, StringComparison.OrdinalIgnoreCase) Then
                            Do While dt.Rows.Count < top AndAlso rd.Read()
                                Do While dt.Columns.Count < rd.FieldCount
                                    dt.Columns.Add("F" & (dt.Columns.Count + 1), GetType(String))
                                Loop
                                Dim row As DataRow = dt.NewRow()
                                For i As Integer = 0 To rd.FieldCount - 1
                                    row(i) = CellText(rd.GetValue(i))
                                Next
                                dt.Rows.Add(row)
                            Loop
                            Return dt
                        End If
                    Loop While rd.NextResult()
                End Using
            End Using
            Throw New ArgumentException("The workbook has no sheet '" & sheet & "'.")
        End Function

        ''' <summary>The sheets of the workbook under TABLE_NAME, as Jet lists them ("Sheet1$", "'My Sheet$'").</summary>
        Friend Function ExcelSheets() As DataTable
            Dim dt As New DataTable("Tables")
            dt.Columns.Add("TABLE_NAME", GetType(String))
            Using fs As New FileStream(mModel.DataBase, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using rd As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                    Do
                        Dim n As String = rd.Name & "$"
                        If Regex.IsMatch(n, "[^\w$]") Then n = "'" & n & "'"
                        dt.Rows.Add(n)
                    Loop While rd.NextResult()
                End Using
            End Using
            Return dt
        End Function

        Private Shared Function SheetName(ByVal s As String) As String
            s = s.Trim.Trim("'"c)
            Dim i As Integer = s.LastIndexOf("$"c)
            If i >= 0 Then s = s.Substring(0, i)
            Return s.Trim("'"c)
        End Function

        Private Shared Function CellText(ByVal v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            If TypeOf v Is DateTime Then
                Dim d As DateTime = CType(v, DateTime)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd"), d.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function
#End Region

    End Class

End Namespace
