' Stand-in for SQL Server, which cannot run here: a TDS 7.4 listener on 127.0.0.1 for Mono's
' System.Data.SqlClient that runs every statement on PostgreSQL through Npgsql.
'   SqlServer <port> <PostgreSQL connection string>               serve
'   SqlServer --load <file.sql> <PostgreSQL connection string>     run a T-SQL script, batches split at GO lines
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program

    ''' <summary>What T-SQL has and PostgreSQL lacks, created in PostgreSQL at the start: its functions, + of text, and text = number compared as numbers.</summary>
    Private ReadOnly Prelude() As String = {
        "CREATE SCHEMA IF NOT EXISTS dbo",
        "CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)'",
        "CREATE OR REPLACE FUNCTION isnull(timestamp, text) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$SELECT coalesce($1, CASE WHEN $2 = '' THEN timestamp '1900-01-01' ELSE $2::timestamp END)$$",
        "CREATE OR REPLACE FUNCTION isnull(integer, text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT coalesce($1, CASE WHEN $2 = '' THEN 0 ELSE $2::integer END)$$",
        "CREATE OR REPLACE FUNCTION isnull(numeric, text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$SELECT coalesce($1, CASE WHEN $2 = '' THEN 0 ELSE $2::numeric END)$$",
        "CREATE OR REPLACE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2'",
        "DROP OPERATOR IF EXISTS + (text, text)",
        "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat)",
        "CREATE OR REPLACE FUNCTION tsql_eq(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer = $2'",
        "DROP OPERATOR IF EXISTS = (text, integer)",
        "CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = tsql_eq)",
        "CREATE OR REPLACE FUNCTION ltrim(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text'",
        "CREATE OR REPLACE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT lpad(round($1)::text, 10)'",
        "CREATE OR REPLACE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat($1, $2)'",
        "CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::integer'",
        "CREATE OR REPLACE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::integer'",
        "CREATE OR REPLACE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM $1)::integer'"}

    Function Main(ByVal Args() As String) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        If Args.Length = 3 AndAlso Args(0) = "--load" Then Return Load(Args(1), Args(2))
        Dim PgConnString As String = Args(1)
        Using Conn As New NpgsqlConnection(PgConnString)
            Conn.Open()
            Prepare(Conn)
        End Using
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & Args(0))
        While True
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Session As New TdsSession(Client, PgConnString)
            Dim Worker As New Thread(AddressOf Session.Run) With {.IsBackground = True}
            Worker.Start()
        End While
        Return 0
    End Function

    Private Sub Prepare(ByVal Conn As NpgsqlConnection)
        For Each Sql In Prelude
            Using Cmd As New NpgsqlCommand(Sql, Conn) : Cmd.ExecuteNonQuery() : End Using
        Next
    End Sub

    ''' <summary>Runs a T-SQL script through the same translation as the sessions.</summary>
    Private Function Load(ByVal FileName As String, ByVal PgConnString As String) As Integer
        Using Conn As New NpgsqlConnection(PgConnString)
            Conn.Open()
            Prepare(Conn)
            ' Only a line holding GO alone separates batches here. sqlcmd also accepts GO followed
            ' by a repeat count, and this pattern leaves such a line inside the batch text.
            Dim Batches = RegularExpressions.Regex.Split(IO.File.ReadAllText(FileName), "^\s*GO\s*$", RegularExpressions.RegexOptions.Multiline Or RegularExpressions.RegexOptions.IgnoreCase)
            For Each Batch In Batches
                For Each Stmt In TSql.Translate(Batch, Nothing)
                    Try
                        Using Cmd As New NpgsqlCommand(Stmt.Text, Conn) : Cmd.ExecuteNonQuery() : End Using
                    Catch ex As PostgresException
                        Console.Error.WriteLine(ex.MessageText & " in:" & vbLf & Stmt.Text)
                        Return 1
                    End Try
                Next
            Next
        End Using
        Return 0
    End Function

End Module
