' Stand-in for the maker's library TORTERIO_SpatialClasses, and through it for SQL Server: ISHSQLDB
' keeps each database in an SQLite file (Mono.Data.Sqlite, Guids stored as text) at
' SQLServer/<server>/<database>.sqlite beside this assembly, so no server is ever contacted. It
' rewrites only the T-SQL forms the plug-in uses: "db.dbo." prefixes, SELECT TOP (n) and
' DATEDIFF(day or millisecond, a, b). A missing database is created by running the plug-in's own
' T-SQL script <database>.sql from beside this assembly, as an administrator would on SQL Server.
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace TORTERIO_SpatialClasses

    Public Class TORTERIOParameter
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class ISHSQLDB
        Private Shared ReadOnly pFolder As String = IO.Path.GetDirectoryName(GetType(ISHSQLDB).Assembly.Location)
        Private ReadOnly pDatabase As String
        Private ReadOnly pFile As String

        ''' <summary>%USER% and %PWD% in the connection string stand for the user and password.</summary>
        Public Sub New(connectionString As String, user As String, password As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString.Replace("%USER%", user).Replace("%PWD%", password)}
            pDatabase = CStr(builder("Database"))
            pFile = IO.Path.Combine(pFolder, "SQLServer", Regex.Replace(CStr(builder("Server")), "[\\/:*?""<>|]", "_"), pDatabase & ".sqlite")
        End Sub

        Private Function Open() As SqliteConnection
            Dim script As String = Nothing
            If Not IO.File.Exists(pFile) Then
                script = IO.File.ReadAllText(IO.Path.Combine(pFolder, pDatabase & ".sql"))
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pFile))
            End If
            Dim connection As New SqliteConnection("Data Source=" & pFile & ";BinaryGUID=False")
            connection.Open()
            If script IsNot Nothing Then
                For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Where(Function(b) b.Trim <> "")
                    Using command = NewCommand(connection, batch, {})
                        command.ExecuteNonQuery()
                    End Using
                Next
            End If
            Return connection
        End Function

        Private Shared Function NewCommand(connection As SqliteConnection, sql As String, parameters As IEnumerable(Of SqliteParameter)) As SqliteCommand
            Dim command As New SqliteCommand(ToSQLite(sql), connection)
            command.Parameters.AddRange(parameters.ToArray)
            Return command
        End Function

        Private Shared Function ToSQLite(sql As String) As String
            sql = Regex.Replace(sql, "\b\w+\.dbo\.", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "DATEDIFF\s*\(\s*(\w+)\s*,\s*([^,()]+?)\s*,\s*([^,()]+?)\s*\)", AddressOf DateDiff, RegexOptions.IgnoreCase)
            Dim top = Regex.Match(sql, "^(\s*SELECT\s+)TOP\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
            If top.Success Then sql = top.Groups(1).Value & sql.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
            Return sql
        End Function

        ''' <summary>Days count date boundaries crossed, as SQL Server counts them.</summary>
        Private Shared Function DateDiff(m As Match) As String
            Dim a = LocalTime(m.Groups(2).Value), b = LocalTime(m.Groups(3).Value)
            Select Case m.Groups(1).Value.ToLower
                Case "day" : Return "CAST(julianday(date(" & b & ")) - julianday(date(" & a & ")) AS INTEGER)"
                Case "millisecond" : Return "CAST(round((julianday(" & b & ") - julianday(" & a & ")) * 86400000) AS INTEGER)"
            End Select
            Throw New NotSupportedException("DATEDIFF unit " & m.Groups(1).Value)
        End Function

        ''' <summary>SQL Server's CURRENT_TIMESTAMP is the server's local time, as the stored times are.</summary>
        Private Shared Function LocalTime(expression As String) As String
            Return If(expression.Equals("current_timestamp", StringComparison.OrdinalIgnoreCase), "datetime('now', 'localtime')", expression)
        End Function

        Private Shared Function ToSQLiteValue(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Microsoft.SqlServer.Types.SqlGeometry Then Return value.ToString
            Return value
        End Function

        Public Function RunQueryParam(sql As String, parameters As DbParameter()) As DataTable
            Using connection = Open(), command = NewCommand(connection, sql, parameters.Select(Function(p) New SqliteParameter(p.ParameterName, ToSQLiteValue(p.Value))))
                Dim table As New DataTable
                Call New SqliteDataAdapter(command).Fill(table)
                Return table
            End Using
        End Function

        Public Function RunNonqueryParam(sql As String, parameters As List(Of TORTERIOParameter)) As Integer
            Using connection = Open(), command = NewCommand(connection, sql, parameters.Select(Function(p) New SqliteParameter(p.Name, ToSQLiteValue(p.Value))))
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>One INSERT per object, with a column for each of its public properties.</summary>
        Public Sub BulkInsert(tableName As String, rows As List(Of Object))
            Using connection = Open(), transaction = connection.BeginTransaction
                For Each row In rows
                    Dim properties = row.GetType.GetProperties
                    Dim sql = "INSERT INTO " & tableName & " (" & String.Join(", ", properties.Select(Function(p) p.Name)) & ") VALUES (" & String.Join(", ", properties.Select(Function(p) "@" & p.Name)) & ")"
                    Using command = NewCommand(connection, sql, properties.Select(Function(p) New SqliteParameter("@" & p.Name, ToSQLiteValue(p.GetValue(row)))))
                        command.ExecuteNonQuery()
                    End Using
                Next
                transaction.Commit()
            End Using
        End Sub
    End Class

End Namespace
