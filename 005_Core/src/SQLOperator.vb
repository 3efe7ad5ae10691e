Imports System.Data
Imports System.IO
Imports System.Runtime.CompilerServices
Imports DbCate = Core.DataProvider.DbCate

Namespace Core

    ''' <summary>SQL text in the dialect of an engine, and metadata read through a provider.</summary>
    Public Module SQLOperator

#Region "Engine families"
        ''' <summary>Jet engines (Access, DBF/Paradox folders, Excel, text backups): no CASE, IIF instead.</summary>
        Private Function IsJet(ByVal Cate As DbCate) As Boolean
            Return Cate = DbCate.MSAccess OrElse Cate = DbCate.Excel OrElse Cate = DbCate.CVSDB
        End Function

        ''' <summary>The Transact-SQL engines: SQL Server, Sybase and SQL Anywhere.</summary>
        Private Function IsTSql(ByVal Cate As DbCate) As Boolean
            Return Cate = DbCate.SQLServer OrElse Cate = DbCate.Sybase OrElse Cate = DbCate.SQLAnywhere
        End Function
#End Region

#Region "Dialect"
        ''' <summary>
        ''' Parts are condition/value pairs with an optional trailing default:
        ''' CASE WHEN c1 THEN v1 ... [ELSE d] END, on Jet IIF(c1, v1, IIF(..., d)) with NULL for no default.
        ''' </summary>
        Public Function GetSQLCase(ByVal Cate As DbCate, ByVal ParamArray Parts() As String) As String
            If Parts Is Nothing OrElse Parts.Length = 0 Then Return "NULL"
            Dim pairs As Integer = Parts.Length \ 2
            Dim sElse As String = If(Parts.Length Mod 2 = 1, Parts(Parts.Length - 1), Nothing)
            If IsJet(Cate) Then
                Dim s As String = If(sElse, "NULL")
                For i As Integer = pairs - 1 To 0 Step -1
                    s = "IIF(" & Parts(2 * i) & "," & Parts(2 * i + 1) & "," & s & ")"
                Next
                Return s
            End If
            Dim sb As New System.Text.StringBuilder("CASE")
            For i As Integer = 0 To pairs - 1
                sb.Append(" WHEN ").Append(Parts(2 * i)).Append(" THEN ").Append(Parts(2 * i + 1))
            Next
            If sElse IsNot Nothing Then sb.Append(" ELSE ").Append(sElse)
            Return sb.Append(" END").ToString
        End Function

        ''' <summary>1-based substring: SUBSTRING on the T-SQL engines, MID on Jet, SUBSTR elsewhere.</summary>
        Public Function GetSQLSubString(ByVal Cate As DbCate, ByVal Expr As String, ByVal Start As Integer, ByVal Length As Integer) As String
            Dim fn As String = If(IsTSql(Cate), "SUBSTRING", If(IsJet(Cate), "MID", "SUBSTR"))
            Return fn & "(" & Expr & "," & Start & "," & Length & ")"
        End Function

        ''' <summary>Field, or DefaultExpr (a value or another column) when Field is NULL.</summary>
        Public Function GetSQLIsNull(ByVal Cate As DbCate, ByVal Field As String, ByVal DefaultExpr As String) As String
            If IsTSql(Cate) Then Return "ISNULL(" & Field & "," & DefaultExpr & ")"
            If Cate = DbCate.Oracle Then Return "NVL(" & Field & "," & DefaultExpr & ")"
            If IsJet(Cate) Then Return "IIF(ISNULL(" & Field & ")," & DefaultExpr & "," & Field & ")"
            Return "COALESCE(" & Field & "," & DefaultExpr & ")"
        End Function

        ''' <summary>Character length of Expr.</summary>
        Public Function GetSQLLength(ByVal Cate As DbCate, ByVal Expr As String) As String
            Select Case Cate
                Case DbCate.SQLServer, DbCate.MSAccess, DbCate.Excel, DbCate.CVSDB
                    Return "LEN(" & Expr & ")"
                Case DbCate.Sybase, DbCate.Interbase
                    Return "CHAR_LENGTH(" & Expr & ")"
                Case Else
                    Return "LENGTH(" & Expr & ")"
            End Select
        End Function

        ''' <summary>
        ''' The code of the parent of Field: its prefix at the previous level's total length, '' on the
        ''' top level. Levels gives the length of each level ("122", or "4-2-2" for lengths over 9).
        ''' </summary>
        Public Function GetParentCode(ByVal Cate As DbCate, ByVal Field As String, ByVal Levels As String, Optional ByVal Extra As String = "") As String
            Dim lens As List(Of Integer) = LevelEnds(Levels)
            Dim parts As New List(Of String)
            For i As Integer = 1 To lens.Count - 1
                parts.Add(GetSQLLength(Cate, Field) & "=" & lens(i))
                parts.Add(GetSQLSubString(Cate, Field, 1, lens(i - 1)))
            Next
            If parts.Count = 0 Then Return "''"
            parts.Add("''")
            Return GetSQLCase(Cate, parts.ToArray)
        End Function

        ''' <summary>The level number of Field by its length (0 when no level fits).</summary>
        Public Function GetCodeLevel(ByVal Cate As DbCate, ByVal Field As String, ByVal Levels As String, Optional ByVal Extra As String = "") As String
            Dim lens As List(Of Integer) = LevelEnds(Levels)
            Dim parts As New List(Of String)
            For i As Integer = 0 To lens.Count - 1
                parts.Add(GetSQLLength(Cate, Field) & "=" & lens(i))
                parts.Add(CStr(i + 1))
            Next
            If parts.Count = 0 Then Return "0"
            parts.Add("0")
            Return GetSQLCase(Cate, parts.ToArray)
        End Function

        ''' <summary>Total code length at each level.</summary>
        Private Function LevelEnds(ByVal Levels As String) As List(Of Integer)
            Dim lens As New List(Of Integer)
            Dim items As String()
            Dim s As String = If(Levels, "").Trim
            If System.Text.RegularExpressions.Regex.IsMatch(s, "^\d+$") Then
                ReDim items(s.Length - 1)
                For i As Integer = 0 To s.Length - 1
                    items(i) = s.Substring(i, 1)
                Next
            Else
                items = System.Text.RegularExpressions.Regex.Split(s, "\D+")
            End If
            Dim total As Integer = 0
            For Each it As String In items
                If it = "" OrElse CInt(it) = 0 Then Continue For
                total += CInt(it)
                lens.Add(total)
            Next
            Return lens
        End Function

        ''' <summary>Human-readable engine label for list entries "Product@(label)".</summary>
        Public Function GetDatabaseDisplayName(ByVal Cate As DbCate) As String
            Select Case Cate
                Case DbCate.MSAccess : Return "Access"
                Case DbCate.SQLServer : Return "SQL Server"
                Case DbCate.Oracle : Return "Oracle"
                Case DbCate.Sybase : Return "Sybase"
                Case DbCate.DB2 : Return "DB2"
                Case DbCate.Interbase : Return "Interbase"
                Case DbCate.SQLAnywhere : Return "SQL Anywhere"
                Case DbCate.Excel : Return "Excel"
                Case DbCate.SQLite : Return "SQLite"
                Case DbCate.CVSDB : Return "Text"
                Case Else : Return CStr(CInt(Cate))
            End Select
        End Function
#End Region

#Region "Metadata"
        ''' <summary>
        ''' The tables (Excel: sheets) of the provider's database, under TABLE_NAME. An extension, so
        ''' that Conn.GetTables() reads the same without clashing with this module in files that
        ''' import both Core.DataProvider and Core.SQLOperator.
        ''' </summary>
        <Extension()>
        Public Function GetTables(ByVal Conn As DataProvider, Optional ByVal Filter As String = "") As DataTable
            If Conn.ProviderType = DbCate.Excel Then Return Conn.ExcelSheets()
            Dim dt As DataTable
            Using c As System.Data.Common.DbConnection = Conn.Open()
                dt = c.GetSchema("Tables")
            End Using
            If Not dt.Columns.Contains("TABLE_NAME") Then
                For Each col As DataColumn In dt.Columns
                    If col.ColumnName.Equals("TABLE_NAME", StringComparison.OrdinalIgnoreCase) OrElse col.ColumnName.Equals("NAME", StringComparison.OrdinalIgnoreCase) Then
                        col.ColumnName = "TABLE_NAME"
                        Exit For
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(Filter) Then
                dt.DefaultView.RowFilter = "TABLE_NAME like '" & Filter.Replace("'", "''") & "'"
                dt = dt.DefaultView.ToTable
            End If
            Return dt
        End Function

        ''' <summary>
        ''' One row for each database (Oracle/DB2: schema) seen from Conn that holds all the
        ''' comma-separated Tables; the name sits in each of the columns COL0..COL3. An extension
        ''' like GetTables, so Conn.GetDataBases(Tables) works too.
        ''' </summary>
        <Extension()>
        Public Function GetDataBases(ByVal Conn As DataProvider, ByVal Tables As String) As DataTable
            Dim result As New DataTable("DataBases")
            For i As Integer = 0 To 3
                result.Columns.Add("COL" & i, GetType(String))
            Next
            Dim given As New List(Of String)
            For Each t As String In If(Tables, "").Split(","c)
                If t.Trim <> "" Then given.Add(t.Trim)
            Next
            Dim names As String() = given.ToArray
            Dim found As New List(Of String)
            Select Case Conn.ProviderType
                Case DbCate.SQLServer, DbCate.Sybase
                    Dim dbs As DataTable = Conn.Query("select name from master..sysdatabases order by name")
                    For Each r As DataRow In dbs.Rows
                        Dim db As String = CStr(r(0))
                        Dim ok As Boolean = True
                        For Each t As String In names
                            Try
                                Dim owner As String = If(Conn.ProviderType = DbCate.Sybase, db, "[" & db.Replace("]", "]]") & "]")
                                ok = CInt(Conn.Query("select count(*) from " & owner & "..sysobjects where name=@p0 and type='U'", t).Rows(0)(0)) > 0
                            Catch ex As Exception
                                ok = False
                            End Try
                            If Not ok Then Exit For
                        Next
                        If ok Then found.Add(db)
                    Next
                Case DbCate.Oracle
                    found = OwnersHolding(Conn, "select owner from all_tables where upper(table_name)=upper(@p0)", names)
                Case DbCate.DB2
                    found = OwnersHolding(Conn, "select rtrim(tabschema) from syscat.tables where upper(tabname)=upper(@p0)", names)
                Case Else
                    ' A file engine, or a server that shows one database: the current one, if it holds the tables.
                    Dim ok As Boolean = True
                    For Each t As String In names
                        If Not CheckTable(Conn, t) Then ok = False : Exit For
                    Next
                    If ok AndAlso Conn.ConnectStringModel IsNot Nothing Then found.Add(Conn.ConnectStringModel.DataBase)
            End Select
            For Each db As String In found
                result.Rows.Add(db, db, db, db)
            Next
            Return result
        End Function

        Private Function OwnersHolding(ByVal Conn As DataProvider, ByVal sql As String, ByVal names As String()) As List(Of String)
            Dim owners As List(Of String) = Nothing
            For Each t As String In names
                Dim these As New List(Of String)
                For Each r As DataRow In Conn.Query(sql, t).Rows
                    these.Add(CStr(r(0)))
                Next
                If owners IsNot Nothing Then
                    ' The owners that hold every table so far, each once.
                    Dim holding As New HashSet(Of String)(these, StringComparer.OrdinalIgnoreCase)
                    these = New List(Of String)
                    For Each o As String In owners
                        If holding.Remove(o) Then these.Add(o)
                    Next
                End If
                owners = these
            Next
            If owners Is Nothing Then Return New List(Of String)
            owners.Sort(StringComparer.OrdinalIgnoreCase)
            Return owners
        End Function

        ''' <summary>True when the table (owner-qualified names allowed) exists and, if Column is given, has that column.</summary>
        Public Function CheckTable(ByVal Conn As DataProvider, ByVal Table As String, Optional ByVal Column As String = "") As Boolean
            Try
                Dim dt As DataTable = Conn.Query("select * from " & Table & " where 1=0")
                If String.IsNullOrEmpty(Column) Then Return True
                Return dt.Columns.Contains(Column)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>True when the database (Oracle/DB2: schema; file engines: file or folder) exists.</summary>
        Public Function CheckDataBase(ByVal Conn As DataProvider, ByVal DbName As String, Optional ByVal Extra As String = "") As Boolean
            Try
                Select Case Conn.ProviderType
                    Case DbCate.SQLServer, DbCate.Sybase
                        Return CInt(Conn.Query("select count(*) from master..sysdatabases where name=@p0", DbName).Rows(0)(0)) > 0
                    Case DbCate.Oracle
                        Return CInt(Conn.Query("select count(*) from all_users where upper(username)=upper(@p0)", DbName).Rows(0)(0)) > 0
                    Case DbCate.DB2
                        Return CInt(Conn.Query("select count(*) from syscat.schemata where upper(rtrim(schemaname))=upper(@p0)", DbName).Rows(0)(0)) > 0
                    Case Else
                        Return File.Exists(DbName) OrElse Directory.Exists(DbName)
                End Select
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

    End Module

End Namespace
