' Wraps SQL Server access in shared async helpers that each open their own SqlConnection, run one
' command with a 300-second timeout and close the connection before returning. The core helpers
' are the table readers, the scalar readers and the non-query runners, each with a text form and a
' stored-procedure form. Every other method funnels into one of these and then converts, tests or
' picks from the result. The schema and server lookups build fixed query text and pass it through
' the same helpers, so they inherit the same connection handling, timeout and error handling. None
' of these methods keeps state between calls.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Xml.Linq
Imports System.Security.Cryptography

Partial Public Class DB24JUL2026_2

#Region "public shared functions - Setup"

#Region "ExecuteTableAsync"
    ''' <summary>
    ''' Runs Sql as plain text and buffers the whole result into a DataTable, so the caller gets
    ''' data that stays usable after the connection is closed. Values are attached as they are. A
    ''' SqlParameter can belong to only one command's parameter collection, so the same instances
    ''' cannot be passed to a second call. An empty ParamArray arrives as a zero-length array, not
    ''' Nothing, so the null check only matters when a caller passes Nothing explicitly.
    ''' </summary>
    Public Shared Async Function ExecuteTableAsync(sConnectionString As String, Sql As String, _
                                          ParamArray Values() As SqlParameter) As Task(Of DataTable)

        Try

            ' Created outside the Using blocks so it outlives the connection and reader that fill
            ' it.
            Dim dt As New DataTable

            Using c As New SqlConnection(sConnectionString)

                Using cmd As New SqlCommand(Sql, c)

                    cmd.CommandType = CommandType.Text
                    ' Measured in seconds; a command running longer fails with a timeout
                    ' exception, which the Catch below receives.
                    cmd.CommandTimeout = 300
                    If Values IsNot Nothing Then cmd.Parameters.AddRange(Values)

                    ' Opened only after the command and its parameters are ready; the Using blocks
                    ' close it on every exit path, including exceptions.
                    Await c.OpenAsync()

                    Using dr As SqlDataReader = Await cmd.ExecuteReaderAsync
                        ' Load reads the reader through its first result set and builds the
                        ' columns from the reader's schema, so a query matching no rows still
                        ' yields the columns with zero rows.
                        dt.Load(dr)
                    End Using

                End Using

            End Using

            Return dt

        Catch ex As Exception
            ' Hands the exception to ThrowError with the method name. If ThrowError returns
            ' instead of throwing, execution falls off the end and the caller receives Nothing.
            ThrowError(ex, "ExecuteTableAsync")
        End Try

    End Function

#End Region

#Region "ExecuteTableSPAsync"
    ''' <summary>
    ''' Same flow as ExecuteTableAsync, but Sql is the name of a stored procedure and Values are
    ''' bound to its parameters by name.
    ''' </summary>
    Public Shared Async Function ExecuteTableSPAsync(sConnectionString As String, Sql As String, _
                                          ParamArray Values() As SqlParameter) As Task(Of DataTable)

        Try

            Dim dt As New DataTable

            Using c As New SqlConnection(sConnectionString)

                Using cmd As New SqlCommand(Sql, c)

                    ' With StoredProcedure, Sql must be only the procedure name, not an EXEC
                    ' statement.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 300
                    If Values IsNot Nothing Then cmd.Parameters.AddRange(Values)

                    Await c.OpenAsync()

                    Using dr As SqlDataReader = Await cmd.ExecuteReaderAsync
                        dt.Load(dr)
                    End Using

                End Using

            End Using

            Return dt

        Catch ex As Exception
            ThrowError(ex, "ExecuteTableSPAsync")
        End Try

    End Function

#End Region

#Region "ExecuteFirstAsync"
    ''' <summary>
    ''' Reads the whole result through ExecuteTableAsync and keeps only the first row, so later rows
    ''' are fetched and then discarded. The query should limit and order its rows if more than one
    ''' can match. Example: a query matching 3 rows returns the row at index 0, and one matching
    ''' none returns Nothing.
    ''' </summary>
    Public Shared Async Function ExecuteFirstAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As Task(Of DataRow)

        Try
            Dim dt As DataTable = Await ExecuteTableAsync(sConnectionString, Sql, Values)
            ' Callers must test for Nothing before reading columns.
            If dt.Rows.Count = 0 Then
                Return Nothing
            Else
                ' The returned row still belongs to dt, so its Table property gives access to the
                ' column set.
                Return dt.Rows(0)
            End If

        Catch ex As Exception
            ' If ExecuteTableAsync's handler rethrows, the same failure lands here too and is
            ' passed to ThrowError a second time, now tagged with this method's name.
            ThrowError(ex, "ExecuteFirstAsync")
        End Try

    End Function

#End Region

#Region "ExecuteFirstSPAsync"
    ''' <summary>
    ''' Stored-procedure counterpart of ExecuteFirstAsync, with the same rule of returning Nothing
    ''' when there are no rows.
    ''' </summary>
    Public Shared Async Function ExecuteFirstSPAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As Task(Of DataRow)

        Try
            Dim dt As DataTable = Await ExecuteTableSPAsync(sConnectionString, Sql, Values)
            If dt.Rows.Count = 0 Then
                Return Nothing
            Else
                Return dt.Rows(0)
            End If

        Catch ex As Exception
            ThrowError(ex, "ExecuteFirstSPAsync")
        End Try

    End Function

#End Region

#Region "ExecuteScalarAsync"
    ''' <summary>
    ''' Returns the first column of the first row of the first result set and ignores everything
    ''' else. ADO.NET gives Nothing when there are no rows and DBNull.Value when that cell is SQL
    ''' NULL. The typed wrappers below therefore receive either of these as well as real values.
    ''' </summary>
    Public Shared Async Function ExecuteScalarAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Object)

        Try

            Using c As New SqlConnection(sConnectionString)

                Using cmd As New SqlCommand(Sql, c)

                    ' CommandType keeps its default, Text, so Sql runs as a batch.
                    cmd.CommandTimeout = 300
                    If Values IsNot Nothing Then cmd.Parameters.AddRange(Values)

                    Await c.OpenAsync()

                    ' The Await completes before the Using blocks end, so the connection closes
                    ' only after the value has arrived.
                    Return Await cmd.ExecuteScalarAsync

                End Using

            End Using

        Catch ex As Exception
            ' For Task(Of Object), a fall-through after ThrowError yields Nothing, which looks the
            ' same as an empty result.
            ThrowError(ex, "ExecuteScalarAsync")
        End Try

    End Function

#End Region

#Region "ExecuteScalarSPAsync"
    ''' <summary>
    ''' Stored-procedure form of ExecuteScalarAsync. The value comes from the procedure's first
    ''' result set, not from its RETURN value or its output parameters.
    ''' </summary>
    Public Shared Async Function ExecuteScalarSPAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Object)

        Try

            Using c As New SqlConnection(sConnectionString)

                Using cmd As New SqlCommand(Sql, c)

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 300
                    If Values IsNot Nothing Then cmd.Parameters.AddRange(Values)

                    Await c.OpenAsync()

                    Return Await cmd.ExecuteScalarAsync

                End Using

            End Using

        Catch ex As Exception
            ThrowError(ex, "ExecuteScalarSPAsync")
        End Try

    End Function

#End Region

#Region "ExecuteIntegerAsync"

    ''' <summary>
    ''' Passes the scalar to ToInt, and ToInt decides what Nothing or DBNull becomes. There is no
    ''' Try block here, so failures surface from ExecuteScalarAsync's handler.
    ''' </summary>
    Public Shared Async Function ExecuteIntegerAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Integer)

        Return ToInt(Await ExecuteScalarAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteIntegerSPAsync"

    ''' <summary>
    ''' Stored-procedure variant of ExecuteIntegerAsync, with the conversion also left to ToInt.
    ''' </summary>
    Public Shared Async Function ExecuteIntegerSPAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Integer)

        Return ToInt(Await ExecuteScalarSPAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteDecimalAsync"

    ''' <summary>
    ''' Converts the scalar with ToDecimal. A SUM over no matching rows arrives as DBNull, so the
    ''' result for an empty set depends on ToDecimal.
    ''' </summary>
    Public Shared Async Function ExecuteDecimalAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Decimal)

        Return ToDecimal(Await ExecuteScalarAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteDecimalSPAsync"

    ''' <summary>
    ''' Stored-procedure variant of ExecuteDecimalAsync.
    ''' </summary>
    Public Shared Async Function ExecuteDecimalSPAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Decimal)

        Return ToDecimal(Await ExecuteScalarSPAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteStringAsync"

    ''' <summary>
    ''' Converts the scalar with ToStringValue; an absent row (Nothing) and a NULL cell (DBNull)
    ''' both reach it.
    ''' </summary>
    Public Shared Async Function ExecuteStringAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of String)

        Return ToStringValue(Await ExecuteScalarAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteStringSPAsync"

    Public Shared Async Function ExecuteStringSPAsync(sConnectionString As String, Sql As String, _
                                         ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of String)

        Return ToStringValue(Await ExecuteScalarSPAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteDateAsync"

    ''' <summary>
    ''' Converts the scalar with ToDate. The value is not converted between time zones here.
    ''' </summary>
    Public Shared Async Function ExecuteDateAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Date)

        Return ToDate(Await ExecuteScalarAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteDateSPAsync"

    Public Shared Async Function ExecuteDateSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Date)

        Return ToDate(Await ExecuteScalarSPAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteBooleanAsync"

    ''' <summary>
    ''' Converts the scalar with ToBool. A SQL bit column arrives as a Boolean; how other types are
    ''' read depends on ToBool.
    ''' </summary>
    Public Shared Async Function ExecuteBooleanAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return ToBool(Await ExecuteScalarAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteBooleanSPAsync"

    Public Shared Async Function ExecuteBooleanSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return ToBool(Await ExecuteScalarSPAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteNonQueryAsync"
    ''' <summary>
    ''' Returns ADO.NET's affected-row count, which adds up the rows touched by the INSERT, UPDATE
    ''' and DELETE statements in the batch. It is -1 when the batch runs none of these or runs under
    ''' SET NOCOUNT ON. Example: an UPDATE touching 3 rows gives 3, and one matching nothing gives
    ''' 0.
    ''' </summary>
    Public Shared Async Function ExecuteNonQueryAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Integer)

        Try

            Using c As New SqlConnection(sConnectionString)

                Using cmd As New SqlCommand(Sql, c)

                    cmd.CommandTimeout = 300
                    If Values IsNot Nothing Then cmd.Parameters.AddRange(Values)

                    Await c.OpenAsync()

                    ' Awaited inside the Using blocks so the connection is not disposed while the
                    ' command is still running.
                    Return Await cmd.ExecuteNonQueryAsync

                End Using

            End Using

        Catch ex As Exception
            ' A fall-through after ThrowError yields 0, which the > 0 tests below read as failure.
            ThrowError(ex, "ExecuteNonQueryAsync")
        End Try

    End Function

#End Region

#Region "ExecuteNonQuerySPAsync"
    ''' <summary>
    ''' Stored-procedure form. A procedure that sets NOCOUNT ON returns -1 here, whatever it
    ''' changed.
    ''' </summary>
    Public Shared Async Function ExecuteNonQuerySPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Integer)

        Try

            Using c As New SqlConnection(sConnectionString)

                Using cmd As New SqlCommand(Sql, c)

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 300
                    If Values IsNot Nothing Then cmd.Parameters.AddRange(Values)

                    Await c.OpenAsync()

                    Return Await cmd.ExecuteNonQueryAsync

                End Using

            End Using

        Catch ex As Exception
            ThrowError(ex, "ExecuteNonQuerySPAsync")
        End Try

    End Function

#End Region

#Region "ExecuteRowCountAsync"

    ''' <summary>
    ''' Returns exactly what ExecuteNonQueryAsync returns, including the -1 and 0 cases.
    ''' </summary>
    Public Shared Async Function ExecuteRowCountAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Integer)

        Return Await ExecuteNonQueryAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteRowCountSPAsync"

    Public Shared Async Function ExecuteRowCountSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Integer)

        Return Await ExecuteNonQuerySPAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteNonQueryTestAsync"

    ''' <summary>
    ''' True only when at least one row was affected: a count of 3 gives True, while 0 and -1 both
    ''' give False. A NOCOUNT ON batch that did change rows therefore still reports False.
    ''' </summary>
    Public Shared Async Function ExecuteNonQueryTestAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return Await ExecuteNonQueryAsync(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteNonQueryTestSPAsync"

    ''' <summary>
    ''' Stored-procedure form of the same greater-than-zero test.
    ''' </summary>
    Public Shared Async Function ExecuteNonQueryTestSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return Await ExecuteNonQuerySPAsync(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteSuccessAsync"

    ''' <summary>
    ''' Same computation as ExecuteNonQueryTestAsync under another name.
    ''' </summary>
    Public Shared Async Function ExecuteSuccessAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return Await ExecuteNonQueryAsync(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteSuccessSPAsync"

    ''' <summary>
    ''' Same computation as ExecuteNonQueryTestSPAsync under another name.
    ''' </summary>
    Public Shared Async Function ExecuteSuccessSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return Await ExecuteNonQuerySPAsync(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteTestAsync"
    ''' <summary>
    ''' Unlike the Success and NonQueryTest methods, this tests the scalar result rather than the
    ''' affected-row count. A SELECT COUNT(*) returning 2 gives True, and one returning 0 gives
    ''' False. A batch that produces no result set yields Nothing, and the outcome then depends on
    ''' how ToInt treats Nothing.
    ''' </summary>
    Public Shared Async Function ExecuteTestAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return Await ExecuteIntegerAsync(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteTestSPAsync"
    ''' <summary>
    ''' Stored-procedure form of ExecuteTestAsync, also testing the scalar rather than the row
    ''' count.
    ''' </summary>
    Public Shared Async Function ExecuteTestSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As System.Threading.Tasks.Task(Of Boolean)

        Return Await ExecuteIntegerSPAsync(sConnectionString, Sql, Values) > 0

    End Function

#End Region

#Region "ExecuteNonScalarAsync"
    ''' <summary>
    ''' Reads a scalar through ExecuteIntegerAsync and returns it; it does not return an
    ''' affected-row count.
    ''' </summary>
    Public Shared Async Function ExecuteNonScalarAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Integer)

        Return Await ExecuteIntegerAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteNonScalarSPAsync"
    ''' <summary>
    ''' Scalar integer from a stored procedure, the same as ExecuteIntegerSPAsync.
    ''' </summary>
    Public Shared Async Function ExecuteNonScalarSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Integer)

        Return Await ExecuteIntegerSPAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteObjectAsync"
    ''' <summary>
    ''' Untyped scalar passed straight through, so callers must handle Nothing and DBNull.Value
    ''' themselves.
    ''' </summary>
    Public Shared Async Function ExecuteObjectAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Object)

        Return Await ExecuteScalarAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteObjectSPAsync"
    Public Shared Async Function ExecuteObjectSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Object)

        Return Await ExecuteScalarSPAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteValueAsync"
    ''' <summary>
    ''' Same untyped passthrough as ExecuteObjectAsync.
    ''' </summary>
    Public Shared Async Function ExecuteValueAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Object)

        Return Await ExecuteScalarAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteValueSPAsync"
    Public Shared Async Function ExecuteValueSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Object)

        Return Await ExecuteScalarSPAsync(sConnectionString, Sql, Values)

    End Function

#End Region

#Region "ExecuteAmountAsync"
    ''' <summary>
    ''' Same computation as ExecuteDecimalAsync.
    ''' </summary>
    Public Shared Async Function ExecuteAmountAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Decimal)

        Return ToDecimal(Await ExecuteScalarAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteAmountSPAsync"
    Public Shared Async Function ExecuteAmountSPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Decimal)

        Return ToDecimal(Await ExecuteScalarSPAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteMoneyAsync"
    ''' <summary>
    ''' Same computation as ExecuteDecimalAsync.
    ''' </summary>
    Public Shared Async Function ExecuteMoneyAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Decimal)

        Return ToDecimal(Await ExecuteScalarAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "ExecuteMoneySPAsync"
    Public Shared Async Function ExecuteMoneySPAsync(sConnectionString As String, Sql As String, _
                                       ParamArray Values() As SqlParameter) As Task(Of Decimal)

        Return ToDecimal(Await ExecuteScalarSPAsync(sConnectionString, Sql, Values))

    End Function

#End Region

#Region "GetTablesAsync"
    ''' <summary>
    ''' Lists the base tables of the connected database, excluding views, sorted by name. Only
    ''' TABLE_NAME is returned, so tables with the same name in different schemas appear as separate
    ''' rows with nothing to tell them apart.
    ''' </summary>
    Public Shared Async Function GetTablesAsync(sConnectionString As String) As Task(Of DataTable)

        Try

            Dim sSQL As String

            ' The XElement only carries the multi-line literal as a text node, and x.Value reads
            ' that text back unchanged as the query.
            Dim x As New XElement("SQL")
            x.Add("
SELECT
    TABLE_NAME
FROM
    INFORMATION_SCHEMA.TABLES
WHERE
    TABLE_TYPE='BASE TABLE'
ORDER BY
    TABLE_NAME
")

            sSQL = x.Value
            ' No parameters are given, so ExecuteTableAsync receives an empty ParamArray.
            Return Await ExecuteTableAsync(sConnectionString, sSQL)

        Catch ex As Exception
            ThrowError(ex, "GetTablesAsync")
        End Try

    End Function

#End Region

#Region "GetViewsAsync"
    ''' <summary>
    ''' INFORMATION_SCHEMA views show only the objects the current login has permission to see, so
    ''' the list can be shorter than the database's full set.
    ''' </summary>
    Public Shared Async Function GetViewsAsync(sConnectionString As String) As Task(Of DataTable)

        Try

            Dim sSQL As String

            Dim x As New XElement("SQL")
            x.Add("
SELECT
    TABLE_NAME
FROM
    INFORMATION_SCHEMA.VIEWS
ORDER BY
    TABLE_NAME
")

            sSQL = x.Value
            Return Await ExecuteTableAsync(sConnectionString, sSQL)

        Catch ex As Exception
            ThrowError(ex, "GetViewsAsync")
        End Try

    End Function

#End Region

#Region "GetProceduresAsync"
    ''' <summary>
    ''' Stored procedures from INFORMATION_SCHEMA.ROUTINES, returned by name only and sorted.
    ''' </summary>
    Public Shared Async Function GetProceduresAsync(sConnectionString As String) As Task(Of DataTable)

        Try

            Dim sSQL As String

            Dim x As New XElement("SQL")
            x.Add("
SELECT
    ROUTINE_NAME
FROM
    INFORMATION_SCHEMA.ROUTINES
WHERE
    ROUTINE_TYPE='PROCEDURE'
ORDER BY
    ROUTINE_NAME
")

            sSQL = x.Value
            Return Await ExecuteTableAsync(sConnectionString, sSQL)

        Catch ex As Exception
            ThrowError(ex, "GetProceduresAsync")
        End Try

    End Function

#End Region

#Region "GetFunctionsAsync"
    ''' <summary>
    ''' The FUNCTION filter covers scalar and table-valued functions alike.
    ''' </summary>
    Public Shared Async Function GetFunctionsAsync(sConnectionString As String) As Task(Of DataTable)

        Try

            Dim sSQL As String

            Dim x As New XElement("SQL")
            x.Add("
SELECT
    ROUTINE_NAME
FROM
    INFORMATION_SCHEMA.ROUTINES
WHERE
    ROUTINE_TYPE='FUNCTION'
ORDER BY
    ROUTINE_NAME
")

            sSQL = x.Value
            Return Await ExecuteTableAsync(sConnectionString, sSQL)

        Catch ex As Exception
            ThrowError(ex, "GetFunctionsAsync")
        End Try

    End Function

#End Region

#Region "GetColumnsAsync"
    ''' <summary>
    ''' Returns one row per column in declared order. The table is matched by name only, so if two
    ''' schemas hold a table of that name, both tables' columns come back interleaved by
    ''' ORDINAL_POSITION. CHARACTER_MAXIMUM_LENGTH is NULL for non-character types and -1 for MAX
    ''' types, and IS_NULLABLE holds the text YES or NO.
    ''' </summary>
    Public Shared Async Function GetColumnsAsync(sConnectionString As String, sTableName As String) As Task(Of DataTable)

        Try

            Dim sSQL As String

            Dim x As New XElement("SQL")
            x.Add("
SELECT
    COLUMN_NAME,
    DATA_TYPE,
    CHARACTER_MAXIMUM_LENGTH,
    IS_NULLABLE
FROM
    INFORMATION_SCHEMA.COLUMNS
WHERE
    TABLE_NAME=@TableName
ORDER BY
    ORDINAL_POSITION
")

            sSQL = x.Value
            ' The table name travels as a parameter, so it is never spliced into the SQL text.
            Return Await ExecuteTableAsync(sConnectionString, sSQL, {P("@TableName", sTableName)})

        Catch ex As Exception
            ThrowError(ex, "GetColumnsAsync")
        End Try

    End Function

#End Region

#Region "GetPrimaryKeysAsync"
    ''' <summary>
    ''' Returns the columns of the table's primary key, found by asking OBJECTPROPERTY whether each
    ''' key constraint is a primary key. There is no ORDER BY, so the column order of a composite
    ''' key is not guaranteed. An empty table means either no primary key or no such table.
    ''' </summary>
    Public Shared Async Function GetPrimaryKeysAsync(sConnectionString As String, sTableName As String) As Task(Of DataTable)

        Try

            Dim sSQL As String

            Dim x As New XElement("SQL")
            x.Add("
SELECT
    COLUMN_NAME
FROM
    INFORMATION_SCHEMA.KEY_COLUMN_USAGE
WHERE
    OBJECTPROPERTY(
        OBJECT_ID(CONSTRAINT_SCHEMA + '.' + CONSTRAINT_NAME),
        'IsPrimaryKey') = 1
AND
    TABLE_NAME=@TableName
")

            sSQL = x.Value
            Return Await ExecuteTableAsync(sConnectionString, sSQL, {P("@TableName", sTableName)})

        Catch ex As Exception
            ThrowError(ex, "GetPrimaryKeysAsync")
        End Try

    End Function

#End Region

#Region "GetIdentityColumnAsync"
    ''' <summary>
    ''' Reads the identity column's name from sys.identity_columns, and a table has at most one such
    ''' column, so the scalar path is enough. With no identity column the scalar is Nothing, and
    ''' ToStringValue decides what comes back.
    ''' </summary>
    Public Shared Async Function GetIdentityColumnAsync(sConnectionString As String, sTableName As String) As Task(Of String)

        Try

            Dim sSQL As String

            Dim x As New XElement("SQL")
            x.Add("
SELECT
    name
FROM
    sys.identity_columns
WHERE
    OBJECT_NAME(object_id)=@TableName
")

            sSQL = x.Value
            Return Await ExecuteStringAsync(sConnectionString, sSQL, {P("@TableName", sTableName)})

        Catch ex As Exception
            ThrowError(ex, "GetIdentityColumnAsync")
        End Try

    End Function

#End Region

#Region "GetDatabaseNameAsync"
    Public Shared Async Function GetDatabaseNameAsync(sConnectionString As String) As Task(Of String)

        ' There is no Try here, so errors surface through ExecuteStringAsync's handler.
        Dim sSQL As String

        Dim x As New XElement("SQL")
        x.Add("
SELECT DB_NAME()
")

        sSQL = x.Value

        Return Await ExecuteStringAsync(sConnectionString, sSQL)

    End Function

#End Region

#Region "GetServerNameAsync"
    Public Shared Async Function GetServerNameAsync(sConnectionString As String) As Task(Of String)

        Dim sSQL As String

        Dim x As New XElement("SQL")
        x.Add("
SELECT @@SERVERNAME
")

        sSQL = x.Value

        Return Await ExecuteStringAsync(sConnectionString, sSQL)

    End Function

#End Region

#Region "GetServerVersionAsync"
    Public Shared Async Function GetServerVersionAsync(sConnectionString As String) As Task(Of String)

        Dim sSQL As String

        Dim x As New XElement("SQL")
        x.Add("
SELECT @@VERSION
")

        sSQL = x.Value

        Return Await ExecuteStringAsync(sConnectionString, sSQL)

    End Function

#End Region

#Region "GetUserNameAsync"
    ''' <summary>
    ''' SUSER_SNAME() returns the login name, which can differ from the database user name.
    ''' </summary>
    Public Shared Async Function GetUserNameAsync(sConnectionString As String) As Task(Of String)

        Dim sSQL As String

        Dim x As New XElement("SQL")
        x.Add("
SELECT SUSER_SNAME()
")

        sSQL = x.Value

        Return Await ExecuteStringAsync(sConnectionString, sSQL)

    End Function

#End Region

#Region "GetCurrentDateAsync"
    ''' <summary>
    ''' GETDATE() reads the server's local clock, so the value follows the server's time zone, not
    ''' the caller's.
    ''' </summary>
    Public Shared Async Function GetCurrentDateAsync(sConnectionString As String) As Task(Of Date)

        Dim sSQL As String

        Dim x As New XElement("SQL")
        x.Add("
SELECT GETDATE()
")

        sSQL = x.Value

        Return Await ExecuteDateAsync(sConnectionString, sSQL)

    End Function

#End Region

#End Region

#Region "public shared functions - Data Entry"

#Region "InsertRecordAsync"
    ''' <summary>
    ''' True when the statement affected at least one row. An INSERT ... SELECT that copied nothing
    ''' returns False, and so does a batch run under SET NOCOUNT ON.
    ''' </summary>
    Public Shared Async Function InsertRecordAsync(sConnectionString As String, sSQL As String, _
                                         ParamArray Values() As SqlParameter) As Task(Of Boolean)

        Try

            Return Await ExecuteNonQueryAsync(sConnectionString, sSQL, Values) > 0

        Catch ex As Exception
            ThrowError(ex, "InsertRecordAsync")
        End Try

    End Function

#End Region

#Region "UpdateRecordAsync"
    ''' <summary>
    ''' An UPDATE whose WHERE clause matches nothing returns False rather than raising an error.
    ''' </summary>
    Public Shared Async Function UpdateRecordAsync(sConnectionString As String, sSQL As String, _
                                         ParamArray Values() As SqlParameter) As Task(Of Boolean)

        Try

            Return Await ExecuteNonQueryAsync(sConnectionString, sSQL, Values) > 0

        Catch ex As Exception
            ThrowError(ex, "UpdateRecordAsync")
        End Try

    End Function

#End Region

#Region "DeleteRecordAsync"
    ''' <summary>
    ''' Deleting a row that is already gone returns False.
    ''' </summary>
    Public Shared Async Function DeleteRecordAsync(sConnectionString As String, sSQL As String, _
                                         ParamArray Values() As SqlParameter) As Task(Of Boolean)

        Try

            Return Await ExecuteNonQueryAsync(sConnectionString, sSQL, Values) > 0

        Catch ex As Exception
            ThrowError(ex, "DeleteRecordAsync")
        End Try

    End Function

#End Region

#Region "SaveRecordAsync"
    ''' <summary>
    ''' Uses the same greater-than-zero test, so an IF EXISTS UPDATE ELSE INSERT batch reports True
    ''' when either branch changed a row.
    ''' </summary>
    Public Shared Async Function SaveRecordAsync(sConnectionString As String, sSQL As String, _
                                         ParamArray Values() As SqlParameter) As Task(Of Boolean)

        Try

            Return Await ExecuteNonQueryAsync(sConnectionString, sSQL, Values) > 0

        Catch ex As Exception
            ThrowError(ex, "SaveRecordAsync")
        End Try

    End Function

#End Region

#End Region

End Class
