' Stand-in for SQL Server: the PostgreSQL database that holds the site's data, the spellings of its
' names and its procedures (kept as T-SQL and run with their parameters filled in).
Imports System.IO
Imports System.Text.RegularExpressions
Imports Npgsql

Public Class Database
    Public ReadOnly Name As String
    Public ReadOnly Spellings As New Dictionary(Of String, String)
    Private ReadOnly connectionString As String

    Public Sub New(postgres As String, name As String)
        Me.Name = name
        Dim builder As New NpgsqlConnectionStringBuilder(postgres) With {
            .Database = name.ToLowerInvariant(),
            .Options = "-c DateStyle=ISO,MDY -c search_path=dbo,public"}
        connectionString = builder.ConnectionString
    End Sub

    Public Function Open() As NpgsqlConnection
        Dim conn As New NpgsqlConnection(connectionString)
        conn.Open()
        Return conn
    End Function

    ''' <summary>Creates the database from the T-SQL script (batches split by GO) when it is missing,
    ''' and learns the spellings of the script's names.</summary>
    Public Sub Create(postgres As String, script As String)
        Dim text = File.ReadAllText(script)
        TSql.LearnSpellings(text, Spellings)
        Using admin As New NpgsqlConnection(postgres)
            admin.Open()
            Using check As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @name", admin)
                check.Parameters.AddWithValue("name", Name.ToLowerInvariant())
                If check.ExecuteScalar() IsNot Nothing Then Return
            End Using
            Using create As New NpgsqlCommand("CREATE DATABASE """ & Name.ToLowerInvariant() & """ ENCODING 'UTF8' TEMPLATE template0", admin)
                create.ExecuteNonQuery()
            End Using
        End Using
        Try
            Using conn = Open()
                Run(conn, "CREATE SCHEMA IF NOT EXISTS dbo; CREATE TABLE dbo.sqlserver_procedures (name varchar(128) PRIMARY KEY, parameters text, body text)")
                For Each batch In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() = "" Then Continue For
                    If Not CreateProcedure(batch) Then Run(conn, TSql.Translate(batch))
                Next
            End Using
        Catch
            ' A half-made database would be taken as made at the next start.
            NpgsqlConnection.ClearAllPools()
            Using admin As New NpgsqlConnection(postgres), drop As New NpgsqlCommand("DROP DATABASE """ & Name.ToLowerInvariant() & """", admin)
                admin.Open()
                drop.ExecuteNonQuery()
            End Using
            Throw
        End Try
    End Sub

    Private Shared Sub Run(conn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Keeps a CREATE PROCEDURE batch; False when the batch is something else.</summary>
    Public Function CreateProcedure(sql As String) As Boolean
        Dim procedure = TSql.ParseProcedure(sql)
        If procedure Is Nothing Then Return False
        Using conn = Open(), cmd As New NpgsqlCommand("INSERT INTO dbo.sqlserver_procedures VALUES (@n, @p, @b)", conn)
            cmd.Parameters.AddWithValue("n", procedure.Item1)
            cmd.Parameters.AddWithValue("p", procedure.Item2)
            cmd.Parameters.AddWithValue("b", procedure.Item3)
            cmd.ExecuteNonQuery()
        End Using
        Return True
    End Function

    ''' <summary>The body of a procedure; parameters the call leaves out get their defaults.</summary>
    Public Function ProcedureBody(name As String, parameters As Dictionary(Of String, Object)) As String
        Using conn = Open(), cmd As New NpgsqlCommand("SELECT parameters, body FROM dbo.sqlserver_procedures WHERE name = @n", conn)
            cmd.Parameters.AddWithValue("n", name)
            Using reader = cmd.ExecuteReader()
                If Not reader.Read() Then Throw New InvalidOperationException("Could not find stored procedure '" & name & "'.")
                For Each pair In TSql.ProcedureDefaults(reader.GetString(0))
                    If Not parameters.ContainsKey(pair.Key) Then parameters(pair.Key) = pair.Value
                Next
                Return reader.GetString(1)
            End Using
        End Using
    End Function
End Class
