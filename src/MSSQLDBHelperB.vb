' Runs SQL Server commands asynchronously, either as text statements or as stored procedures named
' by the caller, and returns a DataTable, an affected-row count, a typed scalar or one joined
' string. Every public method opens its own SqlConnection from the stored connection string and
' closes it when its Using block ends, so calls share no connection or transaction. The JSON and
' XML methods run through SelectText or SelectSP and then Joined, which puts the first column of
' the rows back together. P builds parameters that turn Nothing into a database NULL.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading.Tasks

' 
' SQL Server async wrapper with statement and procedure methods.
Partial Public Class MSSQLDBHelperB
    Private ReadOnly _cs As String
    ''' <summary>
    ''' The connection string is stored as given, without a check; a bad one only fails when a
    ''' method opens its connection.
    ''' </summary>
    Public Sub New(connectionString As String)
        _cs = connectionString
    End Sub

    ''' <summary>
    ''' If(value, DBNull.Value) swaps Nothing for DBNull.Value, which ADO.NET sends as SQL NULL.
    ''' </summary>
    Public Shared Function P(name As String, value As Object) As SqlParameter
        Return New SqlParameter(name, If(value, DBNull.Value))
    End Function

#Region "SQL Statement (text)"

    Public Async Function SelectText(sql As String, ParamArray p As SqlParameter()) As Task(Of DataTable)
        Using cn = New SqlConnection(_cs)
            ' CommandTimeout is in seconds, so a statement running past one minute fails with a
            ' timeout exception.
            Dim cmd = New SqlCommand(sql, cn) With {.CommandType = CommandType.Text, .CommandTimeout = 60}
            ' The check covers a caller passing Nothing explicitly for the ParamArray as well as
            ' passing no parameters.
            If p IsNot Nothing AndAlso p.Length > 0 Then cmd.Parameters.AddRange(p)
            Await cn.OpenAsync()
            Using da = New SqlDataAdapter(cmd), dt = New DataTable()
                ' Fill loads only the first result set, and because the connection is already open
                ' it leaves it open for the Using block to close.
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    Public Async Function ExecuteText(sql As String, ParamArray p As SqlParameter()) As Task(Of Integer)
        Using cn = New SqlConnection(_cs)
            Dim cmd = New SqlCommand(sql, cn) With {.CommandType = CommandType.Text, .CommandTimeout = 60}
            If p IsNot Nothing AndAlso p.Length > 0 Then cmd.Parameters.AddRange(p)
            Await cn.OpenAsync()
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' ExecuteScalar yields the first column of the first row; no row gives Nothing and a NULL cell
    ''' gives DBNull, and both become the default of T, e.g. 0 for Integer.
    ''' </summary>
    Public Async Function ScalarText(Of T)(sql As String, ParamArray p As SqlParameter()) As Task(Of T)
        Using cn = New SqlConnection(_cs)
            Dim cmd = New SqlCommand(sql, cn) With {.CommandType = CommandType.Text, .CommandTimeout = 60}
            If p IsNot Nothing AndAlso p.Length > 0 Then cmd.Parameters.AddRange(p)
            Await cn.OpenAsync()
            Dim o = Await cmd.ExecuteScalarAsync()
            If o Is Nothing OrElse o Is DBNull.Value Then Return Nothing
            ' Convert.ChangeType needs a type reachable through IConvertible, e.g. a bigint 5
            ' arrives as Long and becomes Integer 5 when T is Integer.
            Return CType(Convert.ChangeType(o, GetType(T)), T)
        End Using
    End Function

#End Region

#Region "Stored Procedures (by name)"

    ''' <summary>
    ''' Same path as SelectText, except the text is a procedure name and CommandType.StoredProcedure
    ''' makes the parameters bind by name to the procedure's arguments.
    ''' </summary>
    Public Async Function SelectSP(procedureName As String, ParamArray p As SqlParameter()) As Task(Of DataTable)
        Using cn = New SqlConnection(_cs)
            Dim cmd = New SqlCommand(procedureName, cn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 60}
            If p IsNot Nothing AndAlso p.Length > 0 Then cmd.Parameters.AddRange(p)
            Await cn.OpenAsync()
            Using da = New SqlDataAdapter(cmd), dt = New DataTable()
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    Public Async Function ExecuteSP(procedureName As String, ParamArray p As SqlParameter()) As Task(Of Integer)
        Using cn = New SqlConnection(_cs)
            Dim cmd = New SqlCommand(procedureName, cn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 60}
            If p IsNot Nothing AndAlso p.Length > 0 Then cmd.Parameters.AddRange(p)
            Await cn.OpenAsync()
            Return Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    Public Async Function ScalarSP(Of T)(procedureName As String, ParamArray p As SqlParameter()) As Task(Of T)
        Using cn = New SqlConnection(_cs)
            Dim cmd = New SqlCommand(procedureName, cn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 60}
            If p IsNot Nothing AndAlso p.Length > 0 Then cmd.Parameters.AddRange(p)
            Await cn.OpenAsync()
            Dim o = Await cmd.ExecuteScalarAsync()
            If o Is Nothing OrElse o Is DBNull.Value Then Return Nothing
            Return CType(Convert.ChangeType(o, GetType(T)), T)
        End Using
    End Function

#End Region

#Region "JSON / XML (SQL Server FOR JSON / FOR XML)"

    Public Async Function JsonText(sql As String, ParamArray p As SqlParameter()) As Task(Of String)
        ' The first column of every row is read, because SQL Server sends output longer than 2,033
        ' characters in several rows; a NULL or missing result comes back as Nothing.
        ' may already be JSON
        Return Joined(Await SelectText(sql, p))
    End Function

    ''' <summary>
    ''' FOR XML output is split over rows the same way as FOR JSON, so XmlText uses the same
    ''' SelectText-then-Joined path.
    ''' </summary>
    Public Async Function XmlText(sql As String, ParamArray p As SqlParameter()) As Task(Of String)
        Return Joined(Await SelectText(sql, p))
    End Function

    Public Async Function JsonSP(procedureName As String, ParamArray p As SqlParameter()) As Task(Of String)
        Return Joined(Await SelectSP(procedureName, p))
    End Function

    Public Async Function XmlSP(procedureName As String, ParamArray p As SqlParameter()) As Task(Of String)
        Return Joined(Await SelectSP(procedureName, p))
    End Function

    ''' <summary>
    ''' The first column of all rows joined in order; Nothing when there is no row or the first is
    ''' NULL.
    ''' </summary>
    Private Shared Function Joined(dt As DataTable) As String
        ' Only the first row is tested for NULL; a NULL in a later row adds an empty string,
        ' because DBNull.ToString returns "".
        If dt.Rows.Count = 0 OrElse dt.Rows(0)(0) Is DBNull.Value Then Return Nothing
        ' Rows holding "{\"a\":" and "1}" are joined in row order into "{\"a\":1}".
        Return String.Concat(dt.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Function

#End Region

End Class
