Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports DevExpress.PelvoVik
Imports Xunit

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free loopback port with a fresh database
''' file, loads sql/schema.sql through MSSQLDBHelperE.RunScriptFile, and stops it at the end.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Public ReadOnly Root As String
    Private ReadOnly _server As Process
    Private ReadOnly _dbFile As String

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder until a folder holding "stubs" is found.
        While Not Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        ' Port 0 makes the OS choose a free port, which is read and then released for the server
        ' process to bind.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _dbFile = Path.Combine(Path.GetTempPath(), "backend-" & Guid.NewGuid().ToString("N") & ".db")
        ' Takes the first SqlServer.dll found under any build folder.
        Dim dll = Directory.GetFiles(Path.Combine(Root, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).First()
        _server = Process.Start(New ProcessStartInfo("dotnet", $"""{dll}"" {port} ""{_dbFile}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, used as the sign it is ready before any
        ' connection is made.
        _server.StandardOutput.ReadLine()
        ConnectionString = $"Server=127.0.0.1,{port};Database=backend;User ID=sa;Password=x"
        MSSQLDBHelperE.ConnectionString = ConnectionString
        Dim schema = Path.Combine(Root, "sql", "schema.sql")
        ' Runs through the shared connection string just set, so the schema lands in this server's
        ' database; skipped when no schema file exists.
        If File.Exists(schema) Then MSSQLDBHelperE.RunScriptFile(schema)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes pooled connections before the server process is killed.
        Data.SqlClient.SqlConnection.ClearAllPools()
        _server.Kill()
        _server.WaitForExit()
        ' Removes the database file and any file whose name extends it.
        For Each f In Directory.GetFiles(Path.GetDirectoryName(_dbFile), Path.GetFileName(_dbFile) & "*")
            File.Delete(f)
        Next
    End Sub
End Class

''' <summary>
''' Binds the name "db" to one StandIn, so classes marked Collection("db") share a server and run
''' one after another rather than in parallel.
''' </summary>
<CollectionDefinition("db")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of StandIn)
End Class
