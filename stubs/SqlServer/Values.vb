Imports System.Globalization
Imports System.Numerics
Imports System.Text

''' <summary>The SQL Server types that the stand-in sends, as column kinds.</summary>
Public Enum SqlKind
    Int
    Bit
    Float
    [Decimal]
    DateTime
    Guid
    NVarChar
    VarBinary
End Enum

''' <summary>
''' A result column or output value: its kind, its TDS TYPE_INFO and its values on the wire. Values
''' are kept in SQLite in one form each: uniqueidentifier as upper-case text, datetime as
''' "yyyy-MM-dd HH:mm:ss.fff" text, bit as 0 or 1, decimal and money as REAL.
''' </summary>
Public Class ColumnInfo
    Public Name As String
    Public Kind As SqlKind
    Public Size As Integer = 4
    Public Scale As Integer

    ''' <summary>
    ''' Every NVARCHAR column is described with this one fixed collation, whereas SQL Server sends
    ''' each column's own collation.
    ''' </summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch1900 As New Date(1900, 1, 1)

    Public Sub WriteTypeInfo(w As TdsWriter)
        Select Case Kind
            Case SqlKind.Int : w.U8(&H26) : w.U8(Size)
            Case SqlKind.Bit : w.U8(&H68) : w.U8(1)
            Case SqlKind.Float : w.U8(&H6D) : w.U8(8)
            ' Decimals are always described with a length of 17 and a precision of 38, whereas SQL
            ' Server reports the precision the column declares.
            Case SqlKind.Decimal : w.U8(&H6A) : w.U8(17) : w.U8(38) : w.U8(Scale)
            Case SqlKind.DateTime : w.U8(&H6F) : w.U8(8)
            Case SqlKind.Guid : w.U8(&H24) : w.U8(16)
            ' Text and binary columns are always described as nvarchar(max) and varbinary(max),
            ' with PLP values; SQL Server reports the declared length and sends char, varchar and
            ' sized columns in their own types.
            Case SqlKind.NVarChar : w.U8(&HE7) : w.U16(&HFFFF) : w.Raw(Collation)
            Case SqlKind.VarBinary : w.U8(&HA5) : w.U16(&HFFFF)
        End Select
    End Sub

    ''' <summary>Writes a value already converted by Convert.</summary>
    Public Sub WriteValue(w As TdsWriter, v As Object)
        Dim plp = Kind = SqlKind.NVarChar OrElse Kind = SqlKind.VarBinary
        If v Is Nothing OrElse v Is DBNull.Value Then
            If plp Then w.I64(-1) Else w.U8(0)
            Return
        End If
        Select Case Kind
            Case SqlKind.Int
                w.U8(Size) : w.Raw(BitConverter.GetBytes(CLng(v)).Take(Size).ToArray())
            Case SqlKind.Bit
                w.U8(1) : w.U8(If(CBool(v), 1, 0))
            Case SqlKind.Float
                w.U8(8) : w.Raw(BitConverter.GetBytes(CDbl(v)))
            Case SqlKind.Decimal
                Dim d = CDec(v)
                Dim digits = New BigInteger(Math.Round(Math.Abs(d) * CDec(Math.Pow(10, Scale)))).ToByteArray()
                Dim body(15) As Byte
                Array.Copy(digits, body, Math.Min(16, digits.Length))
                w.U8(17) : w.U8(If(d < 0, 0, 1)) : w.Raw(body)
            Case SqlKind.DateTime
                Dim dt = CDate(v)
                w.U8(8) : w.I32((dt.Date - Epoch1900).Days) : w.I32(CInt(Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
            Case SqlKind.Guid
                w.U8(16) : w.Raw(CType(v, Guid).ToByteArray())
            Case Else
                Dim bytes = If(Kind = SqlKind.NVarChar, Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte()))
                w.I64(bytes.Length)
                If bytes.Length > 0 Then w.I32(bytes.Length) : w.Raw(bytes)
                w.I32(0)
        End Select
    End Sub

    ''' <summary>Turns what SQLite gives back into the .NET value of this kind.</summary>
    Public Function Convert(v As Object) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
        Dim inv = CultureInfo.InvariantCulture
        Select Case Kind
            Case SqlKind.Int : Return System.Convert.ToInt64(v, inv)
            Case SqlKind.Bit
                If TypeOf v Is String Then Return CStr(v) <> "0" AndAlso Not CStr(v).Equals("false", StringComparison.OrdinalIgnoreCase)
                Return System.Convert.ToDouble(v, inv) <> 0
            Case SqlKind.Float : Return System.Convert.ToDouble(v, inv)
            Case SqlKind.Decimal : Return System.Convert.ToDecimal(v, inv)
            Case SqlKind.DateTime : Return If(TypeOf v Is String, Date.Parse(CStr(v), inv), System.Convert.ToDateTime(v, inv))
            Case SqlKind.Guid : Return If(TypeOf v Is Byte(), New Guid(CType(v, Byte())), Guid.Parse(v.ToString()))
            Case SqlKind.NVarChar
                If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
                Return System.Convert.ToString(v, inv)
            Case Else
                Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(v.ToString()))
        End Select
    End Function

    ''' <summary>The kind of a declared column type; Nothing where SQLite gave no declared type.</summary>
    Public Shared Function FromDeclared(name As String, decl As String) As ColumnInfo
        Dim t = If(decl, "").ToUpperInvariant()
        Dim c As New ColumnInfo With {.Name = name}
        If t = "" OrElse t = "INTEGER" OrElse t = "REAL" OrElse t = "TEXT" OrElse t = "BLOB" Then Return Nothing
        If t.Contains("BIGINT") Then
            c.Kind = SqlKind.Int : c.Size = 8
        ElseIf t.Contains("TINYINT") Then
            c.Kind = SqlKind.Int : c.Size = 1
        ElseIf t.Contains("SMALLINT") Then
            c.Kind = SqlKind.Int : c.Size = 2
        ElseIf t.Contains("INT") Then
            c.Kind = SqlKind.Int
        ElseIf t = "BIT" Then
            c.Kind = SqlKind.Bit
        ElseIf t.Contains("FLOAT") OrElse t.Contains("DOUBLE") Then
            c.Kind = SqlKind.Float
        ElseIf t.Contains("DECIMAL") OrElse t.Contains("NUMERIC") OrElse t.Contains("MONEY") Then
            c.Kind = SqlKind.Decimal
        ElseIf t.Contains("DATE") OrElse t.Contains("TIME") Then
            c.Kind = SqlKind.DateTime
        ElseIf t = "UNIQUEIDENTIFIER" Then
            c.Kind = SqlKind.Guid
        ElseIf t.Contains("BINARY") OrElse t.Contains("IMAGE") Then
            c.Kind = SqlKind.VarBinary
        Else
            c.Kind = SqlKind.NVarChar
        End If
        Return c
    End Function

    Private Shared ReadOnly DatePattern As New RegularExpressions.Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2}(\.\d+)?)?$")
    Private Shared ReadOnly GuidPattern As New RegularExpressions.Regex("^[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12}$")

    ''' <summary>The kind of an expression column, from the values it holds.</summary>
    Public Shared Function FromValues(name As String, values As IEnumerable(Of Object)) As ColumnInfo
        Dim c As New ColumnInfo With {.Name = name, .Kind = SqlKind.Int}
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso v IsNot DBNull.Value).ToList()
        If present.Count = 0 Then Return c
        If present.All(Function(v) TypeOf v Is Long) Then
            If present.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then c.Size = 8
        ElseIf present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
            c.Kind = SqlKind.Float
        ElseIf present.All(Function(v) TypeOf v Is Byte()) Then
            c.Kind = SqlKind.VarBinary
        ElseIf present.All(Function(v) TypeOf v Is String AndAlso DatePattern.IsMatch(CStr(v))) Then
            c.Kind = SqlKind.DateTime
        ElseIf present.All(Function(v) TypeOf v Is String AndAlso GuidPattern.IsMatch(CStr(v))) Then
            c.Kind = SqlKind.Guid
        Else
            c.Kind = SqlKind.NVarChar
        End If
        Return c
    End Function

    ''' <summary>Fits a declared column to its values: the scale of a decimal, the size of an int.</summary>
    Public Sub FitTo(values As IEnumerable(Of Object))
        For Each v In values
            If v Is Nothing OrElse v Is DBNull.Value Then Continue For
            If Kind = SqlKind.Decimal Then
                Scale = Math.Max(Scale, Math.Min(10, CInt((Decimal.GetBits(System.Convert.ToDecimal(v, CultureInfo.InvariantCulture))(3) >> 16) And &HFF)))
            ElseIf Kind = SqlKind.Int AndAlso Size < 8 Then
                Dim n = System.Convert.ToInt64(v, CultureInfo.InvariantCulture)
                If n > Integer.MaxValue OrElse n < Integer.MinValue Then Size = 8
            End If
        Next
    End Sub

    ''' <summary>A value from a client, in the form SQLite keeps it.</summary>
    Public Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
        If TypeOf v Is Guid Then Return CType(v, Guid).ToString("D").ToUpperInvariant()
        If TypeOf v Is Date Then Return FormatDate(CDate(v))
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.fff zzz", CultureInfo.InvariantCulture)
        If TypeOf v Is TimeSpan Then Return CType(v, TimeSpan).ToString("c")
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return System.Convert.ToDouble(v)
        If TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer Then Return System.Convert.ToInt64(v)
        Return v
    End Function

    Public Shared Function FormatDate(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Reads a parameter's TYPE_INFO and value from an RPC request.</summary>
    Public Shared Function ReadTypedValue(r As TdsReader) As Object
        Return ReadValue(r, ReadTypeInfo(r))
    End Function

    ''' <summary>Reads a TYPE_INFO: the type byte, then its length, precision and scale, or collation.</summary>
    Public Shared Function ReadTypeInfo(r As TdsReader) As WireType
        Dim t As New WireType With {.Type = r.U8()}
        Select Case t.Type
            Case &H30, &H32, &H34, &H38, &H7F, &H3B, &H3E, &H3D, &H3C, &H28
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                t.MaxLength = r.U8()
            Case &H6A, &H6C
                t.MaxLength = r.U8() : r.U8() : t.Scale = r.U8()
            Case &H29, &H2A, &H2B
                t.Scale = r.U8()
            Case &HA5, &HAD
                t.MaxLength = r.U16()
            Case &HA7, &HAF, &HE7, &HEF
                t.MaxLength = r.U16() : r.Bytes(5)
            Case &H22
                t.MaxLength = r.I32()
            Case &H23, &H63
                t.MaxLength = r.I32() : r.Bytes(5)
            Case Else
                ' Parameters of types such as sql_variant, xml, user-defined types and
                ' table-valued parameters are refused here with this error, whereas SQL Server
                ' accepts them.
                Throw New SqlError(8009, $"The stand-in takes no values of TDS type 0x{t.Type:X2}.")
        End Select
        Return t
    End Function

    ''' <summary>Reads one value of a type whose TYPE_INFO has been read; NULL is DBNull.Value.</summary>
    Public Shared Function ReadValue(r As TdsReader, t As WireType) As Object
        Select Case t.Type
            Case &H30 : Return r.U8()
            Case &H32 : Return r.U8() <> 0
            Case &H34 : Return BitConverter.ToInt16(r.Bytes(2), 0)
            Case &H38 : Return r.I32()
            Case &H7F : Return r.I64()
            Case &H3B : Return BitConverter.ToSingle(r.Bytes(4), 0)
            Case &H3E : Return BitConverter.ToDouble(r.Bytes(8), 0)
            Case &H3D : Return ReadFixed(&H6F, 8, r)
            Case &H3C : Return ReadFixed(&H6E, 8, r)
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim len = r.U8()
                If len = 0 Then Return DBNull.Value
                Return ReadFixed(t.Type, len, r)
            Case &H6A, &H6C
                Dim len = r.U8()
                If len = 0 Then Return DBNull.Value
                Dim sign = r.U8()
                Dim magnitude As New BigInteger(r.Bytes(len - 1).Concat({CByte(0)}).ToArray())
                Dim d = CDec(magnitude) / CDec(Math.Pow(10, t.Scale))
                Return If(sign = 0, -d, d)
            Case &H28
                Dim len = r.U8()
                If len = 0 Then Return DBNull.Value
                Return Date.MinValue.AddDays(ReadUnsigned(r, 3))
            Case &H29, &H2A, &H2B
                Dim len = r.U8()
                If len = 0 Then Return DBNull.Value
                Dim timeLen = If(t.Scale <= 2, 3, If(t.Scale <= 4, 4, 5))
                Dim time = TimeSpan.FromTicks(ReadUnsigned(r, timeLen) * CLng(Math.Pow(10, 7 - t.Scale)))
                If t.Type = &H29 Then Return time
                Dim d = Date.MinValue.AddDays(ReadUnsigned(r, 3)).Add(time)
                If t.Type = &H2A Then Return d
                Dim offset = TimeSpan.FromMinutes(BitConverter.ToInt16(r.Bytes(2), 0))
                Return New DateTimeOffset(d.Add(offset), offset)
            Case Else
                Dim bytes As Byte()
                If t.Type = &H22 OrElse t.Type = &H23 OrElse t.Type = &H63 Then
                    Dim len = r.I32()
                    bytes = If(len = -1, Nothing, r.Bytes(len))
                ElseIf t.MaxLength = &HFFFF Then
                    bytes = ReadPlp(r)
                Else
                    Dim len = r.U16()
                    bytes = If(len = &HFFFF, Nothing, r.Bytes(len))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                If t.Type = &HA5 OrElse t.Type = &HAD OrElse t.Type = &H22 Then Return bytes
                ' Char, varchar and text values are decoded as Latin-1 whatever collation
                ' ReadTypeInfo skipped, whereas SQL Server uses the code page of that collation.
                Return If(t.Type = &HE7 OrElse t.Type = &HEF OrElse t.Type = &H63, Encoding.Unicode.GetString(bytes), Encoding.Latin1.GetString(bytes))
        End Select
    End Function

    Private Shared Function ReadUnsigned(r As TdsReader, count As Integer) As Long
        Dim n As Long = 0
        For i = 0 To count - 1
            n = n Or (CLng(r.U8()) << (8 * i))
        Next
        Return n
    End Function

    Private Shared Function ReadFixed(type As Integer, len As Integer, r As TdsReader) As Object
        Select Case type
            Case &H26
                Select Case len
                    Case 1 : Return r.U8()
                    Case 2 : Return BitConverter.ToInt16(r.Bytes(2), 0)
                    Case 4 : Return r.I32()
                    Case Else : Return r.I64()
                End Select
            Case &H68 : Return r.U8() <> 0
            Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(r.Bytes(4), 0)), BitConverter.ToDouble(r.Bytes(8), 0))
            Case &H6E
                If len = 4 Then Return r.I32() / 10000D
                Dim hi = CLng(r.I32())
                Dim lo = ReadUnsigned(r, 4)
                Return ((hi << 32) Or lo) / 10000D
            Case &H6F
                If len = 4 Then Return Epoch1900.AddDays(r.U16()).AddMinutes(r.U16())
                Dim days = r.I32()
                Return Epoch1900.AddDays(days).AddTicks(CLng(Math.Round(ReadUnsigned(r, 4) * TimeSpan.TicksPerSecond / 300.0)))
            Case Else
                Return New Guid(r.Bytes(16))
        End Select
    End Function

    Private Shared Function ReadPlp(r As TdsReader) As Byte()
        Dim total = r.I64()
        If total = -1 Then Return Nothing
        Dim result As New IO.MemoryStream()
        Do
            Dim chunk = r.I32()
            If chunk = 0 Then Exit Do
            result.Write(r.Bytes(chunk), 0, chunk)
        Loop
        Return result.ToArray()
    End Function
End Class

''' <summary>A value's TDS type as a client describes it.</summary>
Public Class WireType
    Public Type As Byte
    Public MaxLength As Integer
    Public Scale As Integer
End Class

''' <summary>An error that goes back to the client as an ERROR token with its number.</summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class
