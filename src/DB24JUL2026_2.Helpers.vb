Imports System.Data
Imports System.Data.SqlClient

Partial Public Class DB24JUL2026_2

#Region "public shared functions - Synchronous"

#Region "ExecuteTable"
    ''' <summary>
    ''' Synchronous helpers that each run one SQL statement over a connection of their own and hand
    ''' back a table, a first row, a count, a flag or an affected-row count. Every call goes through
    ''' RunCommand, which builds the command with a 300-second timeout, opens the connection, runs
    ''' the given work and closes everything again, with no state kept between calls. ExecuteFirst
    ''' builds on ExecuteTable, ExecuteExists on ExecuteCount, and ExecuteUpdate and ExecuteDelete
    ''' on ExecuteInsert, so their errors carry the inner method's name. P and the To converters map
    ''' Nothing to DBNull.Value on the way in, and Nothing or DBNull.Value to fixed defaults on the
    ''' way out.
    ''' </summary>
    Public Shared Function ExecuteTable(sConnectionString As String, Sql As String, _
                                        ParamArray Values() As SqlParameter) As DataTable

        Return RunCommand(sConnectionString, Sql, Values, "ExecuteTable",
                          Function(cmd)
                              ' The table is filled while the connection is still open, and Load
                              ' reads every row of the first result set before the reader closes,
                              ' so the table stays usable after the connection is disposed.
                              Dim dt As New DataTable
                              Using dr As SqlDataReader = cmd.ExecuteReader
                                  dt.Load(dr)
                              End Using
                              Return dt
                          End Function)

    End Function

#End Region

#Region "ExecuteFirst"
    Public Shared Function ExecuteFirst(sConnectionString As String, Sql As String, _
                                        ParamArray Values() As SqlParameter) As DataRow

        Dim dt As DataTable = ExecuteTable(sConnectionString, Sql, Values)
        ' An empty result gives Nothing rather than an error, so callers must check before reading
        ' columns.
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)

    End Function

#End Region

#Region "ExecuteCount"
    Public Shared Function ExecuteCount(sConnectionString As String, Sql As String, _
                                        ParamArray Values() As SqlParameter) As Integer

        ' A missing row and a NULL scalar both become 0 through ToInt, so they read the same as a
        ' stored count of 0.
        Return RunCommand(sConnectionString, Sql, Values, "ExecuteCount", Function(cmd) ToInt(cmd.ExecuteScalar))

    End Function

#End Region

#Region "ExecuteExists"
    Public Shared Function ExecuteExists(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As Boolean

        ' True when the scalar, such as a COUNT(*), is above 0.
        Return ExecuteCount(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteInsert"
    Public Shared Function ExecuteInsert(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As Integer

        ' The number of rows affected.
        Return RunCommand(sConnectionString, Sql, Values, "ExecuteInsert", Function(cmd) cmd.ExecuteNonQuery)

    End Function

#End Region

#Region "ExecuteUpdate"
    Public Shared Function ExecuteUpdate(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As Boolean

        ' True only when at least one row was changed.
        Return ExecuteInsert(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteDelete"
    Public Shared Function ExecuteDelete(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As Boolean

        ' Under SET NOCOUNT ON the count is -1, which also reads as False.
        Return ExecuteInsert(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#End Region

#Region "public shared functions - Helpers"

    ''' <summary>
    ''' Runs work on a command of Sql and Values over a connection of its own, opened for it and
    ''' closed after it; an error names sMethodName.
    ''' </summary>
    Private Shared Function RunCommand(Of T)(sConnectionString As String, Sql As String, Values() As SqlParameter,
                                            sMethodName As String, work As Func(Of SqlCommand, T)) As T

        Try

            Using c As New SqlConnection(sConnectionString)

                Using cmd As New SqlCommand(Sql, c)

                    ' The timeout is counted in seconds and applies to this one command.
                    cmd.CommandTimeout = 300
                    If Values IsNot Nothing Then cmd.Parameters.AddRange(Values)

                    ' The connection is opened only after the command and its parameters are set
                    ' up; the Using blocks close it whether work returns or throws.
                    c.Open()

                    Return work(cmd)

                End Using

            End Using

        Catch ex As Exception
            ' ThrowError always throws, so this path never returns a value.
            ThrowError(ex, sMethodName)
        End Try

    End Function

    ''' <summary>
    ''' Throws an exception that names the method and keeps ex inside it.
    ''' </summary>
    Public Shared Sub ThrowError(ex As Exception, sMethodName As String)
        ' A failure in ExecuteCount surfaces as "ExecuteCount: " followed by the original message,
        ' with the original exception kept as InnerException.
        Throw New Exception(sMethodName & ": " & ex.Message, ex)
    End Sub

    ''' <summary>
    ''' Nothing becomes DBNull.Value, which SqlClient sends as NULL.
    ''' </summary>
    Public Shared Function P(sName As String, oValue As Object) As SqlParameter
        ' P("@E", Nothing) sends NULL. A non-null value is passed on unchanged.
        Return New SqlParameter(sName, If(oValue, DBNull.Value))
    End Function

    ' Nothing (no row) and DBNull.Value (NULL) become 0, "", Date.MinValue and False.

    Public Shared Function ToInt(x As Object) As Integer
        If x Is Nothing OrElse IsDBNull(x) Then Return 0
        ' Convert.ToInt32 rounds a fractional scalar to the nearest even number, so 2.5 becomes 2
        ' and 3.5 becomes 4.
        Return Convert.ToInt32(x)
    End Function

    Public Shared Function ToDecimal(x As Object) As Decimal
        If x Is Nothing OrElse IsDBNull(x) Then Return 0D
        Return Convert.ToDecimal(x)
    End Function

    Public Shared Function ToStringValue(x As Object) As String
        If x Is Nothing OrElse IsDBNull(x) Then Return ""
        Return x.ToString
    End Function

    Public Shared Function ToDate(x As Object) As Date
        If x Is Nothing OrElse IsDBNull(x) Then Return Date.MinValue
        Return Convert.ToDateTime(x)
    End Function

    Public Shared Function ToBool(x As Object) As Boolean
        If x Is Nothing OrElse IsDBNull(x) Then Return False
        ' CBool maps nonzero numbers to True, and the strings "True" and "False" to their values.
        ' Other strings throw.
        Return CBool(x)
    End Function

#End Region

End Class
