' Stand-in for SQL Server, which can't be had on these machines: it listens on 127.0.0.1, speaks
' enough TDS 7.4 for System.Data.SqlClient, and hands every statement to PostgreSQL after
' SqlRewriter has turned the SQL Server forms into PostgreSQL's. PostgreSQL does all the work.
' Usage: SqlServerStandIn PORT "POSTGRESQL CONNECTION STRING" [SCRIPT.sql ...]
' The scripts, split on GO lines, are run through the same path before it starts listening.
Imports System.Net
Imports System.Net.Sockets
Imports Npgsql

Module Program
    ''' <summary>The SQL Server built-ins that the program's SQL uses and PostgreSQL lacks.</summary>
    Private ReadOnly BuiltIns As String() = {
        "CREATE SCHEMA IF NOT EXISTS dbo",
        "CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible AS 'SELECT COALESCE($1, $2)' LANGUAGE sql IMMUTABLE",
        "CREATE OR REPLACE FUNCTION str(numeric) RETURNS text AS 'SELECT lpad(round($1)::text, 10)' LANGUAGE sql IMMUTABLE",
        "CREATE OR REPLACE FUNCTION ltrim(numeric) RETURNS text AS 'SELECT $1::text' LANGUAGE sql IMMUTABLE",
        "CREATE OR REPLACE FUNCTION text_le_timestamp(text, timestamp) RETURNS boolean AS 'SELECT $1::timestamp <= $2' LANGUAGE sql IMMUTABLE",
        "DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); EXCEPTION WHEN duplicate_function THEN NULL; END $$",
        "DO $$ BEGIN CREATE OPERATOR <= (LEFTARG = text, RIGHTARG = timestamp, FUNCTION = text_le_timestamp); EXCEPTION WHEN duplicate_function THEN NULL; END $$"}

    ''' <summary>Every name spelling seen, so that result columns keep the case the SQL gave them.</summary>
    Public ReadOnly KnownNames As New Concurrent.ConcurrentDictionary(Of String, String)

    Public PgConnectionString As String

    Sub Main(args As String())
        Dim port As Integer = Integer.Parse(args(0))
        PgConnectionString = args(1)
        Using conn As New NpgsqlConnection(PgConnectionString)
            conn.Open()
            For Each sql As String In BuiltIns
                Using cmd As New NpgsqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            For Each path As String In args.Skip(2)
                For Each batch As String In SqlRewriter.SplitBatches(IO.File.ReadAllText(path))
                    Using cmd As NpgsqlCommand = TdsSession.MakeCommand(batch, New List(Of NpgsqlParameter), conn)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                Console.WriteLine("loaded " & path)
            Next
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Threading.Tasks.Task.Run(AddressOf session.Run)
        End While
    End Sub
End Module
