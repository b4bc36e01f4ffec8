Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' TDS framing: messages split into packets of an 8-byte header, and the readers and writers of the
''' token stream (MS-TDS 2.2).
''' </summary>
Public Class TdsPacketStream
    Private ReadOnly _stream As NetworkStream
    Public Property PacketSize As Integer = 4096

    Public Sub New(stream As NetworkStream)
        _stream = stream
    End Sub

    ''' <summary>Reads one whole message; Nothing when the client has gone.</summary>
    Public Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadExactly(header, 8) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim payload(length - 9) As Byte
            If Not ReadExactly(payload, length - 8) Then Return Nothing
            body.Write(payload, 0, length - 8)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = _stream.Read(buffer, got, count - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends data as one message of the given type, in as many packets as it takes.</summary>
    Public Sub WriteMessage(type As Byte, data As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim chunk = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + chunk >= data.Length
            Dim packet(chunk + 7) As Byte
            packet(0) = type
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((chunk + 8) >> 8)
            packet(3) = CByte((chunk + 8) And &HFF)
            ' Header bytes 4 and 5, which hold the SPID, and byte 7, the window, stay zero in
            ' every packet, whereas SQL Server puts the session's SPID in bytes 4 and 5.
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, chunk)
            _stream.Write(packet, 0, packet.Length)
            offset += chunk
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub
End Class

''' <summary>Reads little-endian TDS values from a message.</summary>
Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Position As Integer

    Public Sub New(data As Byte(), Optional position As Integer = 0)
        Me.Data = data
        Me.Position = position
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= Data.Length
        End Get
    End Property

    Public Function U8() As Byte
        Position += 1
        Return Data(Position - 1)
    End Function

    Public Function U16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(Data, Position - 2)
    End Function

    Public Function I32() As Integer
        Position += 4
        Return BitConverter.ToInt32(Data, Position - 4)
    End Function

    Public Function I64() As Long
        Position += 8
        Return BitConverter.ToInt64(Data, Position - 8)
    End Function

    Public Function Bytes(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(Data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    ''' <summary>UCS-2 text of the given number of characters.</summary>
    Public Function Unicode(chars As Integer) As String
        Dim s = Encoding.Unicode.GetString(Data, Position, chars * 2)
        Position += chars * 2
        Return s
    End Function

    Public Function BVarChar() As String
        Return Unicode(U8())
    End Function

    Public Function UsVarChar() As String
        Return Unicode(U16())
    End Function

    ''' <summary>Skips ALL_HEADERS at the start of a batch, RPC or transaction request.</summary>
    Public Sub SkipAllHeaders()
        Dim total = BitConverter.ToInt32(Data, Position)
        Position += total
    End Sub
End Class

''' <summary>Writes little-endian TDS values and tokens.</summary>
Public Class TdsWriter
    Public ReadOnly Buffer As New MemoryStream()
    Private _lastDoneStatus As Long = -1

    Public Sub U8(v As Integer)
        Buffer.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        Buffer.Write(BitConverter.GetBytes(CUShort(v And &HFFFF)), 0, 2)
    End Sub

    Public Sub I32(v As Integer)
        Buffer.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub

    Public Sub I64(v As Long)
        Buffer.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub

    Public Sub Raw(b As Byte())
        Buffer.Write(b, 0, b.Length)
    End Sub

    Public Sub Unicode(s As String)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub BVarChar(s As String)
        U8(s.Length) : Unicode(s)
    End Sub

    Public Sub UsVarChar(s As String)
        U16(s.Length) : Unicode(s)
    End Sub

    ''' <summary>Writes a token of the form: type, USHORT length, body.</summary>
    Public Sub Token(type As Integer, body As Action(Of TdsWriter))
        Dim inner As New TdsWriter()
        body(inner)
        U8(type) : U16(CInt(inner.Buffer.Length)) : Raw(inner.Buffer.ToArray())
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Token(&HE3, Sub(w)
                        w.U8(type) : w.BVarChar(newValue) : w.BVarChar(oldValue)
                    End Sub)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        Token(&HE3, Sub(w)
                        w.U8(type)
                        w.U8(newValue.Length) : w.Raw(newValue)
                        w.U8(oldValue.Length) : w.Raw(oldValue)
                    End Sub)
    End Sub

    Public Sub [Error](number As Integer, message As String, severity As Integer, procName As String, line As Integer)
        ' An ERROR token is written whatever the severity, whereas SQL Server sends messages of
        ' severity 10 or less as INFO tokens.
        Token(&HAA, Sub(w)
                        ' The state byte is always 1 here, whereas SQL Server sends a state that
                        ' varies with the cause of the error.
                        w.I32(number) : w.U8(1) : w.U8(severity)
                        w.UsVarChar(message) : w.BVarChar(Environment.MachineName) : w.BVarChar(procName) : w.I32(line)
                    End Sub)
    End Sub

    Public Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10
    Public Const TokenDone As Integer = &HFD, TokenDoneProc As Integer = &HFE, TokenDoneInProc As Integer = &HFF

    ''' <summary>A DONE, DONEPROC or DONEINPROC token; each is written with DONE_MORE, which
    ''' EndMessage takes off the last one.</summary>
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        U8(token)
        _lastDoneStatus = Buffer.Position
        U16(status Or DoneMore) : U16(curCmd) : I64(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        U8(&H79) : I32(value)
    End Sub

    Public Function EndMessage() As Byte()
        If _lastDoneStatus < 0 Then Done(TokenDone, 0, 0, 0)
        Dim data = Buffer.ToArray()
        data(CInt(_lastDoneStatus)) = CByte(data(CInt(_lastDoneStatus)) And Not DoneMore)
        Return data
    End Function
End Class
