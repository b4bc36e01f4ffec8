' A stand-in for Microsoft SQL Server, which can't be had here: it listens on 127.0.0.1, speaks
' TDS to SqlClient and hands the SQL on to SQLite (Microsoft.Data.Sqlite), on one database file.
' It answers only what the library, sql/schema.sql and the tests send.
' Start: dotnet run --project stubs/SqlServer -- <port> <database file>
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer <port> <database file>")
            Return 2
        End If
        Dim dbPath = IO.Path.GetFullPath(args(1))
        Using conn As New SqliteConnection("Data Source=" & dbPath & ";Pooling=False")
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode=WAL"
                cmd.ExecuteNonQuery()
                ' Stored procedures are kept as their CREATE text, so that they outlast a restart.
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, definition TEXT)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{args(0)}, database {dbPath}")
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New Session(client, dbPath)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

End Module
