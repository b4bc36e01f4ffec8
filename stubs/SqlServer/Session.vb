Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Data.Sqlite

''' <summary>
''' One client connection: its TDS conversation, its own SQLite connection on the database file,
''' and its state (login, NOCOUNT, open transaction).
''' </summary>
Partial Public Class Session
    Public Shared ReadOnly Sessions As New ConcurrentDictionary(Of Integer, Session)
    Private Shared _nextId As Integer = 50
    Private Shared _nextTransaction As Long

    Public ReadOnly Id As Integer
    Public UserName As String = ""
    Public HostName As String = ""
    Public ProgramName As String = ""
    Public Database As String = ""
    Public Running As Boolean

    Private ReadOnly _client As TcpClient
    Private ReadOnly _packets As TdsPacketStream
    Private ReadOnly _dbPath As String
    Private Db As SqliteConnection
    Private NoCount As Boolean
    ''' <summary>
    ''' The key of the last row inserted in the current scope (SCOPE_IDENTITY()): the session's plain
    ''' batches share one, while sp_executesql and procedures each have their own.
    ''' </summary>
    Private ScopeIdentity As Long?
    ''' <summary>The key of the last row the session inserted in any scope (@@IDENTITY).</summary>
    Private LastIdentity As Long?
    Private _transaction As Long
    ''' <summary>When the running request began to wait for a lock (UTC ticks), 0 while it waits for nothing.</summary>
    Private _waitingSince As Long

    ''' <summary>SQLite's busy handler: called while a statement finds the database locked.</summary>
    Private Delegate Function BusyHandler(arg As IntPtr, count As Integer) As Integer
    <DllImport("e_sqlite3")>
    Private Shared Function sqlite3_busy_handler(db As IntPtr, handler As BusyHandler, arg As IntPtr) As Integer
    End Function
    Private _onBusy As BusyHandler

    Public Sub New(client As TcpClient, dbPath As String)
        _client = client
        _packets = New TdsPacketStream(client.GetStream())
        _dbPath = dbPath
        Id = Interlocked.Increment(_nextId)
    End Sub

    Public Sub Run()
        Sessions(Id) = Me
        Try
            Db = OpenDatabase(_dbPath)
            Dim type As Byte, status As Byte
            Do
                Dim data = _packets.ReadMessage(type, status)
                If data Is Nothing Then Exit Do
                If (status And &H18) <> 0 Then ResetConnection((status And &H10) <> 0)
                Running = True
                Try
                    Select Case type
                        Case &H12 : _packets.WriteMessage(4, PreLoginResponse())
                        Case &H10 : _packets.WriteMessage(4, Login(data))
                        Case 1 : _packets.WriteMessage(4, Batch(data, status))
                        Case 3 : _packets.WriteMessage(4, Rpc(data, status))
                        Case 14 : _packets.WriteMessage(4, TransactionRequest(data, status))
                        Case 6 : _packets.WriteMessage(4, Attention())
                        Case 7 : _packets.WriteMessage(4, BulkLoad(data, status))
                    End Select
                Finally
                    Running = False
                    _waitingSince = 0
                End Try
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException
        Finally
            Sessions.TryRemove(Id, Nothing)
            Db?.Dispose()
            _client.Close()
        End Try
    End Sub

    ''' <summary>Opens the session's SQLite connection, with the server functions that T-SQL calls.</summary>
    Private Function OpenDatabase(path As String) As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & path & ";Pooling=False")
        conn.Open()
        conn.CreateFunction("GETDATE", Function() ColumnInfo.FormatDate(Date.Now), isDeterministic:=False)
        conn.CreateFunction("GETUTCDATE", Function() ColumnInfo.FormatDate(Date.UtcNow), isDeterministic:=False)
        conn.CreateFunction("SCOPE_IDENTITY", Function() ScopeIdentity, isDeterministic:=False)
        conn.CreateFunction("LAST_IDENTITY", Function() LastIdentity, isDeterministic:=False)
        conn.CreateFunction("NEWID", Function() Guid.NewGuid().ToString("D").ToUpperInvariant(), isDeterministic:=False)
        RegisterServerFunctions(conn)
        ' Notes when a statement starts to wait for a lock; returning 0 leaves the retrying to Microsoft.Data.Sqlite.
        _onBusy = Function(arg, count)
                      If _waitingSince = 0 Then _waitingSince = Date.UtcNow.Ticks
                      Return 0
                  End Function
        sqlite3_busy_handler(conn.Handle.DangerousGetHandle(), _onBusy, IntPtr.Zero)
        Return conn
    End Function

    Private Function PreLoginResponse() As Byte()
        ' Options VERSION, ENCRYPTION (2: not supported, so all goes in plain text), INSTOPT, THREADID, MARS.
        Dim options = {(0, {CByte(15), CByte(0), CByte(0), CByte(0), CByte(0), CByte(0)}), (1, {CByte(2)}), (2, {CByte(0)}), (3, Array.Empty(Of Byte)()), (4, {CByte(0)})}
        Dim w As New TdsWriter()
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.U8(o.Item1) : w.U8(offset >> 8) : w.U8(offset And &HFF) : w.U8(0) : w.U8(o.Item2.Length)
            offset += o.Item2.Length
        Next
        w.U8(&HFF)
        For Each o In options
            w.Raw(o.Item2)
        Next
        Return w.Buffer.ToArray()
    End Function

    Private Function Login(data As Byte()) As Byte()
        Dim r As New TdsReader(data)
        Dim text = Function(at As Integer) As String
                       r.Position = at
                       Dim offset = r.U16(), chars = r.U16()
                       r.Position = offset
                       Return r.Unicode(chars)
                   End Function
        Dim requested = BitConverter.ToInt32(data, 8)
        ' Any user name and password are accepted without a check, where SQL Server authenticates
        ' the login.
        HostName = text(36) : UserName = text(40) : ProgramName = text(48) : Database = text(68)
        If Database = "" Then Database = "master"
        If requested >= 512 AndAlso requested <= 32767 Then _packets.PacketSize = requested
        Dim w As New TdsWriter()
        ' Every session works on the same database file whatever database it names, where SQL
        ' Server would refuse one that does not exist.
        w.EnvChange(1, Database, "master")
        w.EnvChangeBytes(7, ColumnInfo.Collation, Array.Empty(Of Byte)())
        w.EnvChange(2, "us_english", "")
        w.Token(&HAD, Sub(t)
                          t.U8(1)
                          ' The LOGINACK always claims TDS 7.4 and server version 15.0, whatever
                          ' the client asked for.
                          t.Raw({&H74, 0, 0, 4})
                          t.BVarChar("Microsoft SQL Server")
                          t.Raw({15, 0, 0, 0})
                      End Sub)
        w.EnvChange(4, _packets.PacketSize.ToString(), "4096")
        Return w.EndMessage()
    End Function

    Private Function Attention() As Byte()
        Dim w As New TdsWriter()
        ' Requests run one at a time, so an attention is read only after the request it would
        ' cancel has finished; SQL Server stops the running request.
        w.Done(TdsWriter.TokenDone, &H20, 0, 0)
        Return w.EndMessage()
    End Function

    ''' <summary>A pooled connection's reset: the session's state starts afresh, and what a closed connection left open is rolled back.</summary>
    Private Sub ResetConnection(keepTransaction As Boolean)
        NoCount = False
        ScopeIdentity = Nothing
        LastIdentity = Nothing
        If Not keepTransaction AndAlso InTransaction() Then
            Exec("ROLLBACK")
            _transaction = 0
        End If
    End Sub

    Private Function InTransaction() As Boolean
        Return SQLitePCL.raw.sqlite3_get_autocommit(Db.Handle) = 0
    End Function

    Private Sub Exec(sql As String)
        Using cmd = Db.CreateCommand()
            cmd.CommandText = sql
            cmd.CommandTimeout = 1
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Starts the response to a request, acknowledging a reset where the client asked for one.</summary>
    Private Shared Function Response(status As Byte) As TdsWriter
        Dim w As New TdsWriter()
        If (status And &H18) <> 0 Then w.Raw({&HE3, 3, 0, 18, 0, 0})
        Return w
    End Function

    Private Function Batch(data As Byte(), status As Byte) As Byte()
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        Dim w = Response(status)
        Dim sql = r.Unicode((data.Length - r.Position) \ 2)
        Guarded(w, TdsWriter.TokenDone, "", Sub()
                                                 If Not RunBulkStatement(sql, w) Then RunBatch(sql, NewVariables(), w, TdsWriter.TokenDone)
                                             End Sub)
        Return w.EndMessage()
    End Function

    ''' <summary>Runs work; an error goes back as an ERROR token and a DONE marked as failed.</summary>
    Private Sub Guarded(w As TdsWriter, doneToken As Integer, procName As String, work As Action)
        Try
            work()
        Catch ex As Exception
            Dim e = AsSqlError(ex)
            w.Error(e.Number, e.Message, 16, procName, 1)
            w.Done(doneToken, TdsWriter.DoneError, 0, 0)
        End Try
    End Sub

    Private Shared Function AsSqlError(ex As Exception) As SqlError
        If TypeOf ex Is SqlError Then Return CType(ex, SqlError)
        Dim lite = TryCast(ex, SqliteException)
        If lite IsNot Nothing Then
            ' SQLITE_BUSY and SQLITE_LOCKED: another session holds the lock, as a deadlock victim would see it.
            Dim number = If(lite.SqliteErrorCode = 5 OrElse lite.SqliteErrorCode = 6, 1205, 50000 + lite.SqliteErrorCode)
            Return New SqlError(number, lite.Message)
        End If
        Return New SqlError(50000, ex.Message)
    End Function

    Private Shared Function NewVariables() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function Rpc(data As Byte(), status As Byte) As Byte()
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        Dim nameLength = r.U16()
        ' Only the well-known procedure id 10 is named; other ids, such as sp_prepare's, become an
        ' empty name that finds no procedure.
        Dim name = If(nameLength = &HFFFF, If(r.U16() = 10, "sp_executesql", ""), r.Unicode(nameLength))
        r.U16()
        Dim args As New List(Of RpcArgument)
        While Not r.AtEnd AndAlso r.Data(r.Position) <> &H80 AndAlso r.Data(r.Position) <> &HFF
            Dim arg As New RpcArgument With {.Name = r.BVarChar().TrimEnd()}
            Dim flags = r.U8()
            arg.IsOutput = (flags And 1) = 1
            arg.Value = ColumnInfo.ReadTypedValue(r)
            ' An argument sent with the default-value bit is left out: the procedure's default applies.
            If (flags And 2) = 0 Then args.Add(arg)
        End While
        Dim w = Response(status)
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim vars = NewVariables()
            ' The second argument, the parameter definitions, is ignored, and OUTPUT arguments get
            ' no RETURNVALUE back, unlike SQL Server's sp_executesql.
            For Each a In args.Skip(2)
                vars(a.Name) = a.Value
            Next
            Dim outerScopeIdentity = ScopeIdentity
            ScopeIdentity = Nothing
            Guarded(w, TdsWriter.TokenDoneProc, "", Sub()
                                                          RunBatch(CStr(args(0).Value), vars, w, TdsWriter.TokenDoneInProc)
                                                          w.ReturnStatus(0)
                                                          w.Done(TdsWriter.TokenDoneProc, 0, 0, 0)
                                                      End Sub)
            ScopeIdentity = outerScopeIdentity
        Else
            Guarded(w, TdsWriter.TokenDoneProc, ProcedureName(name), Sub() RunProcedure(name, args, w))
        End If
        Return w.EndMessage()
    End Function

    Private Function TransactionRequest(data As Byte(), status As Byte) As Byte()
        Dim r As New TdsReader(data)
        r.SkipAllHeaders()
        Dim request = r.U16()
        Dim w = Response(status)
        Guarded(w, TdsWriter.TokenDone, "",
                Sub()
                    Dim descriptor = BitConverter.GetBytes(_transaction)
                    Select Case request
                        Case 5
                            ' The isolation level in the request is not read, and BEGIN IMMEDIATE
                            ' write-locks the whole file, where SQL Server locks rows and pages.
                            Exec("BEGIN IMMEDIATE")
                            _transaction = Interlocked.Increment(_nextTransaction)
                            w.EnvChangeBytes(8, BitConverter.GetBytes(_transaction), Array.Empty(Of Byte)())
                        Case 7, 8
                            If InTransaction() Then Exec(If(request = 7, "COMMIT", "ROLLBACK"))
                            _transaction = 0
                            w.EnvChangeBytes(If(request = 7, 9, 10), Array.Empty(Of Byte)(), descriptor)
                        Case Else
                            Throw New SqlError(8009, $"The stand-in takes no transaction request of type {request}.")
                    End Select
                    w.Done(TdsWriter.TokenDone, 0, 0, 0)
                End Sub)
        Return w.EndMessage()
    End Function
End Class

''' <summary>A parameter of an RPC request.</summary>
Public Class RpcArgument
    Public Name As String
    Public IsOutput As Boolean
    Public Value As Object
End Class
