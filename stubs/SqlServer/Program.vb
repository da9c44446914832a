' A stand-in for Microsoft SQL Server, for trying and testing the page on a machine without one.
' It speaks just enough TDS 7.4 for the page's System.Data.SqlClient (PRELOGIN without encryption, LOGIN7 taking any login,
' SQL batches, sp_executesql, begin/commit/rollback) and hands every statement on to PostgreSQL through Npgsql.
' Settings: SQLSERVER_PORT (default 1433, on 127.0.0.1) and SQLSERVER_PG, the PostgreSQL connection string.
Module Program
    Private ReadOnly T_SQL_PIECES As String =
        "CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';" &
        "CREATE OR REPLACE FUNCTION isnull(integer, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1::text, $2)';" &
        "CREATE OR REPLACE FUNCTION ltrim(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';" &
        "DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); EXCEPTION WHEN duplicate_function THEN NULL; END $$;"

    Public PgConnString As String

    Sub Main()
        Dim myPort As Integer = CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
        PgConnString = If(Environment.GetEnvironmentVariable("SQLSERVER_PG"), "Host=127.0.0.1;Username=voucher;Password=voucher;Database=voucher")
        Using myCn As New NpgsqlConnection(PgConnString)
            myCn.Open()
            Using myCm As New NpgsqlCommand(T_SQL_PIECES, myCn)
                myCm.ExecuteNonQuery()
            End Using
        End Using
        Dim myListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, myPort)
        myListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & myPort)
        Do
            Dim myClient As Net.Sockets.TcpClient = myListener.AcceptTcpClient()
            Dim mySession As New TdsSession(myClient)
            Dim myThread As New Threading.Thread(AddressOf mySession.Run)
            myThread.IsBackground = True
            myThread.Start()
        Loop
    End Sub
End Module
