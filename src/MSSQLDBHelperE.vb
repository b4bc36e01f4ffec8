Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' MSSQLDBHelperE - ADO.NET Database Helper
''' 
''' Main Features:
'''   1. Values DbParameter se parameterized hain
'''   2. DML + Transaction support (Begin / Commit / RollBack)
'''   3. Object / Dictionary se INSERT / UPDATE / DELETE / Upsert
'''   4. Bulk Insert / Bulk Update / JSON / XML / CSV output
'''   5. Pagination, Stored Procedure, Script file execution
'''   6. Structured SQL logging with configurable threshold
'''   7. In-memory caching (Dictionary + lock)
'''   8. DbProviderFactory based (default: SQL Server)
''' </summary>
Partial Public NotInheritable Class MSSQLDBHelperE

#Region "STATIC PROPERTIES (Configuration)"

    ''' <summary>Database ConnectionString</summary>
    Public Shared Property ConnectionString As String

    ''' <summary>Default command timeout seconds mein (default: 30)</summary>
    Public Shared Property CommandTimeout As Integer = 30

    ''' <summary>Retry count for transient errors like deadlock (default: 3)</summary>
    Public Shared Property MaxRetryCount As Integer = 3

    ''' <summary>Retry delay milliseconds mein (default: 200)</summary>
    Public Shared Property RetryDelayMs As Integer = 200

    ''' <summary>Default: logging enabled</summary>
    Public Shared Property EnableLogging As Boolean = True

    ''' <summary>Slow query warning threshold in ms (default: 1000 ms)</summary>
    Public Shared Property SlowQueryThresholdMs As Integer = 1000

    ''' <summary>Pichle executed SQL (debugging ke liye)</summary>
    Public Shared Property LastSql As String

    ''' <summary>Pichle error message (agar koi error aaya ho)</summary>
    Public Shared Property LastError As String

    ''' <summary>
    ''' DbProviderFactory - SQL Server default.
    ''' DB.Factory = System.Data.SqlClient.SqlClientFactory.Instance   ' SQL Server
    ''' </summary>
    Public Shared Property Factory As DbProviderFactory = SqlClientFactory.Instance

#End Region

    Private Sub New()
    End Sub

#Region "TRANSACTION SUPPORT — Begin / Commit / RollBack"

    ' ThreadStatic - har thread ki apni transaction.
    ' <ThreadStatic()> Shared fields cannot have initializers - Begin() mein ConnectionString se connection banao.
    <ThreadStatic()> Private Shared _txConnection As DbConnection
    <ThreadStatic()> Private Shared _txTransaction As DbTransaction

    ''' <summary>
    ''' Transaction shuru karo. Multiple statements ko atomic banata hai.
    ''' Har Begin() ke liye zaroor ek Commit() ya RollBack() karein.
    ''' </summary>
    ''' <example>
    ''' DB.Begin()
    ''' Try
    '''     DB.Exec("UPDATE Stock SET Qty=Qty-10 WHERE ItemId=1")
    '''     DB.Exec("INSERT INTO Sale (ItemId,Qty) VALUES (1,10)")
    '''     DB.Commit()
    ''' Catch ex As Exception
    '''     DB.RollBack()
    '''     Throw
    ''' End Try
    ''' </example>
    Public Shared Sub Begin()
        If _txConnection IsNot Nothing Then
            Throw New InvalidOperationException("Transaction pehle se chal rahi hai is thread par. Pehle Commit/RollBack karein.")
        End If
        ' Pehle connection banao aur open karo, phir BeginTransaction() call karo
        _txConnection = CreateNewConnection()
        Try
            _txConnection.Open()
            _txTransaction = _txConnection.BeginTransaction()
        Catch
            ' Open ya BeginTransaction fail ho to thread par koi transaction na chhodo
            CleanupTransaction()
            Throw
        End Try
    End Sub

    ''' <summary>Transaction confirm karo aur database mein permanent karo</summary>
    Public Shared Sub Commit()
        Try
            If _txTransaction IsNot Nothing Then _txTransaction.Commit()
        Finally
            CleanupTransaction()
        End Try
    End Sub

    ''' <summary>Transaction cancel karo, koi bhi change nahi hoga</summary>
    Public Shared Sub RollBack()
        Try
            If _txTransaction IsNot Nothing Then _txTransaction.Rollback()
        Finally
            CleanupTransaction()
        End Try
    End Sub

    Private Shared Sub CleanupTransaction()
        Try
            If _txConnection IsNot Nothing Then
                _txConnection.Close()
                _txConnection.Dispose()
            End If
        Catch
            ' Ignore cleanup errors
        End Try
        _txConnection = Nothing
        _txTransaction = Nothing
    End Sub

#End Region

#Region "PARAMETER HELPERS"

    ''' <summary>
    ''' Simple parameter helper - name aur value dein.
    ''' Agar value Nothing ho to DBNull.Value automatically bhar jaata hai.
    ''' </summary>
    ''' <example>
    ''' DB.P("@Id", 5), DB.P("@Name", "Ram"), DB.P("@Mob", DBNull.Value)
    ''' </example>
    Public Shared Function P(ByVal name As String, ByVal value As Object) As DbParameter
        Dim prm = Factory.CreateParameter()
        prm.ParameterName = name
        prm.Value = If(value Is Nothing, DBNull.Value, value)
        Return prm
    End Function

    ''' <summary>Type-specific parameter helper (NVarChar, Int, DateTime etc.)</summary>
    Public Shared Function P(ByVal name As String, ByVal dbType As DbType, ByVal size As Integer, ByVal direction As ParameterDirection) As DbParameter
        Dim prm = Factory.CreateParameter()
        prm.ParameterName = name
        prm.DbType = dbType
        prm.Size = size
        prm.Direction = direction
        Return prm
    End Function

#End Region

#Region "INTERNAL CORE — Repeated Connection Pattern Centralized"

    ''' <summary>Naya disposable connection banao</summary>
    Private Shared Function CreateNewConnection() As DbConnection
        Dim conn = Factory.CreateConnection()
        conn.ConnectionString = ConnectionString
        Return conn
    End Function

    ''' <summary>Transient (retryable) error check - SQL Server deadlock = error 1205</summary>
    Private Shared Function IsRetryable(ex As Exception) As Boolean
        Dim sqlEx = TryCast(ex, SqlException)
        If sqlEx IsNot Nothing Then
            ' 1205 = deadlock victim - retry karo
            Return sqlEx.Number = 1205
        End If
        Return False
    End Function

    ''' <summary>
    ''' Core method - sab commands yahan se guzarte hain.
    ''' Transaction support, connection management, parameter binding - sab ek jagah.
    ''' </summary>
    Private Shared Function WithCommand(Of T)(
        sql As String,
        params As DbParameter(),
        cmdType As CommandType,
        body As Func(Of DbCommand, T)
    ) As T
        Return ExecuteWithRetry(Of T)(Function()
                                          Dim sw As New Stopwatch()
                                          sw.Start()

                                          ' Agar transaction chal rahi hai to wahi connection reuse karo
                                          ' Warna fresh connection create karo
                                          Dim ownConn As Boolean = (_txConnection Is Nothing)
                                          Dim conn As DbConnection = If(ownConn, CreateNewConnection(), _txConnection)

                                          Try
                                              Using cmd As DbCommand = conn.CreateCommand()
                                                  cmd.CommandText = sql
                                                  cmd.CommandType = cmdType
                                                  cmd.CommandTimeout = CommandTimeout

                                                  ' Transaction active hai to command ko enlistment do
                                                  If Not ownConn Then cmd.Transaction = _txTransaction

                                                  ' Parameters add karo
                                                  If params IsNot Nothing AndAlso params.Length > 0 Then
                                                      For Each prm In params
                                                          cmd.Parameters.Add(prm)
                                                      Next
                                                  End If

                                                  If ownConn Then conn.Open()

                                                  Dim result As T
                                                  Try
                                                      result = body(cmd)
                                                  Finally
                                                      ' Parameters chhod do, taaki agla try ya agla run unhe phir add kar sake
                                                      cmd.Parameters.Clear()
                                                  End Try

                                                  sw.Stop()
                                                  LogSql(sql, params, sw.ElapsedMilliseconds, True, Nothing)
                                                  Return result
                                              End Using
                                          Catch ex As Exception
                                              sw.Stop()
                                              LogSql(sql, params, sw.ElapsedMilliseconds, False, ex.Message)
                                              Throw New Exception("DB Error: " & ex.Message & vbCrLf & "SQL: " & sql, ex)
                                          Finally
                                              If ownConn Then
                                                  Try : conn.Close() : conn.Dispose() : Catch : End Try
                                              End If
                                          End Try
                                      End Function)
    End Function

#End Region

#Region "SELECT FUNCTIONS"

    ''' <summary>
    ''' SELECT - DataTable wapas karo.
    ''' </summary>
    ''' <example>
    ''' Dim dt As DataTable = DB.Table("SELECT * FROM Stock WHERE ItemId=@Id AND MRPId=@M", DB.P("@Id", 1), DB.P("@M", 2))
    ''' </example>
    Public Shared Function Table(sql As String, ParamArray params As DbParameter()) As DataTable
        Return WithCommand(sql, params, CommandType.Text,
                           Function(cmd)
                               Dim dt = New DataTable()
                               Using adp = Factory.CreateDataAdapter()
                                   adp.SelectCommand = cmd
                                   adp.Fill(dt)
                               End Using
                               Return dt
                           End Function)
    End Function

    ''' <summary>Multiple SELECT statements ek saath - DataSet wapas karein</summary>
    Public Shared Function GetDataSet(sql As String, ParamArray params As DbParameter()) As DataSet
        Return WithCommand(sql, params, CommandType.Text,
                           Function(cmd)
                               Dim ds = New DataSet()
                               Using adp = Factory.CreateDataAdapter()
                                   adp.SelectCommand = cmd
                                   adp.Fill(ds)
                               End Using
                               Return ds
                           End Function)
    End Function

    ''' <summary>
    ''' Large datasets ke liye - DataReader directly wapas karein (memory efficient).
    ''' Kaam khatam hone ke baad zaroor Dispose() karein; connection reader ke saath band hota hai.
    ''' </summary>
    ''' <example>
    ''' Using reader = DB.Reader("SELECT Id, Name FROM BIG_TABLE")
    '''     While reader.Read()
    '''         Dim id = reader("Id")
    '''     End While
    ''' End Using
    ''' </example>
    Public Shared Function Reader(sql As String, ParamArray params As DbParameter()) As DbDataReader
        Dim conn = CreateNewConnection()
        Try
            Dim cmd = conn.CreateCommand()
            cmd.CommandText = sql
            cmd.CommandTimeout = CommandTimeout
            If params IsNot Nothing AndAlso params.Length > 0 Then
                For Each prm In params
                    cmd.Parameters.Add(prm)
                Next
            End If
            conn.Open()
            LastSql = sql
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            conn.Dispose()
            LastError = ex.Message
            Throw New Exception("DB.Reader Error: " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "ACTION FUNCTIONS (INSERT / UPDATE / DELETE)"

    ''' <summary>
    ''' INSERT / UPDATE / DELETE - affected rows count wapas.
    ''' </summary>
    ''' <example>
    ''' DB.Exec("INSERT INTO Sale (ItemId, Qty) VALUES (@Id, @Q)", DB.P("@Id", 1), DB.P("@Q", 10))
    ''' </example>
    Public Shared Function Execute(sql As String, ParamArray params As DbParameter()) As Integer
        Return WithCommand(sql, params, CommandType.Text, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>Alias for Execute - shorter syntax</summary>
    Public Shared Function Exec(sql As String, ParamArray params As DbParameter()) As Integer
        Return Execute(sql, params)
    End Function

#End Region

#Region "SCALAR FUNCTIONS"

    ''' <summary>Ek hi value lautao - COUNT, SUM, MAX, IDENTITY etc.</summary>
    ''' <example>
    ''' Dim cnt = DB.Scalar("SELECT COUNT(*) FROM Stock")
    ''' Dim maxId = DB.Scalar("SELECT ISNULL(MAX(Id),0) FROM Stock")
    ''' </example>
    Public Shared Function Scalar(sql As String, ParamArray params As DbParameter()) As Object
        Return WithCommand(sql, params, CommandType.Text, Function(cmd) cmd.ExecuteScalar())
    End Function

    ''' <summary>Generic scalar - type cast automatically hoti hai</summary>
    ''' <example>
    ''' Dim count = DB.Value(Of Integer)("SELECT COUNT(*) FROM Users WHERE Active=1")
    ''' Dim name  = DB.Value(Of String)("SELECT Name FROM Users WHERE Id=@Id", DB.P("@Id", 5))
    ''' </example>
    Public Shared Function Value(Of T)(sql As String, ParamArray params As DbParameter()) As T
        Dim result As Object = Scalar(sql, params)
        If result Is Nothing OrElse result Is DBNull.Value Then Return Nothing
        Return CType(Convert.ChangeType(result, GetType(T), CultureInfo.InvariantCulture), T)
    End Function

    ''' <summary>Record exist karta hai? Fast existence check</summary>
    ''' <example>
    ''' If DB.Exists("SELECT 1 FROM Users WHERE Email=@E", DB.P("@E", email)) Then ...
    ''' </example>
    Public Shared Function Exists(sql As String, ParamArray params As DbParameter()) As Boolean
        Dim result = Scalar(sql, params)
        Return result IsNot Nothing AndAlso result IsNot DBNull.Value
    End Function

#End Region

#Region "STORED PROCEDURE"

    ''' <summary>SP ko table rows ke saath call karein - DataTable aata hai</summary>
    Public Shared Function SP(procName As String, ParamArray params As DbParameter()) As DataTable
        Return WithCommand(procName, params, CommandType.StoredProcedure,
                           Function(cmd)
                               Dim dt = New DataTable()
                               Using adp = Factory.CreateDataAdapter()
                                   adp.SelectCommand = cmd
                                   adp.Fill(dt)
                               End Using
                               Return dt
                           End Function)
    End Function

    ''' <summary>SP bina rows ke - affected count aata hai. INSERT/UPDATE/DELETE SPs ke liye.</summary>
    ''' <example>
    ''' DB.SPExec("sp_AdjustStock", DB.P("@ItemId", 1), DB.P("@NewQty", 50))
    ''' </example>
    Public Shared Function SPExec(procName As String, ParamArray params As DbParameter()) As Integer
        Return WithCommand(procName, params, CommandType.StoredProcedure,
                           Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>SP se single value wapas lao - scalar SP ke liye</summary>
    Public Shared Function SPScalar(procName As String, ParamArray params As DbParameter()) As Object
        Return WithCommand(procName, params, CommandType.StoredProcedure,
                           Function(cmd) cmd.ExecuteScalar())
    End Function

#End Region

#Region "BULK OPERATIONS"

    ''' <summary>
    ''' Lakhs of rows ek saath insert karo - performance ke liye best.
    ''' </summary>
    ''' <param name="tableName">Target table name</param>
    ''' <param name="dt">DataTable jo insert karna hai (columns = table columns se match hone chahiye)</param>
    ''' <param name="batchSize">Ek baar mein kitni rows (default: 1000)</param>
    ''' <example>
    ''' Dim dt = DB.Table("SELECT * FROM TempImportData")
    ''' DB.BulkInsert("Sale", dt)
    ''' </example>
    Public Shared Function BulkInsert(tableName As String, dt As DataTable, Optional batchSize As Integer = 1000) As Boolean
        If TypeOf Factory Is SqlClientFactory Then
            Return BulkInsertSqlServer(tableName, dt, batchSize)
        Else
            Return BulkInsertGeneric(tableName, dt, batchSize)
        End If
    End Function

    ''' <summary>SQL Server mein SqlBulkCopy - ADO.NET ka fastest method</summary>
    Private Shared Function BulkInsertSqlServer(tableName As String, dt As DataTable, batchSize As Integer) As Boolean
        ' Transaction chal rahi hai to usi connection aur transaction mein copy karo
        Dim ownConn As Boolean = (_txConnection Is Nothing)
        Dim conn As SqlConnection = If(ownConn, New SqlConnection(ConnectionString), CType(_txConnection, SqlConnection))
        Try
            If ownConn Then conn.Open()
            Using bulkCopy As New SqlBulkCopy(conn, SqlBulkCopyOptions.Default, If(ownConn, Nothing, CType(_txTransaction, SqlTransaction)))
                bulkCopy.DestinationTableName = tableName
                bulkCopy.BatchSize = batchSize
                bulkCopy.BulkCopyTimeout = CommandTimeout

                ' Column names match karo
                For Each col As DataColumn In dt.Columns
                    bulkCopy.ColumnMappings.Add(col.ColumnName, col.ColumnName)
                Next

                bulkCopy.WriteToServer(dt)
            End Using
            Return True
        Catch ex As Exception
            LastError = ex.Message
            Throw New Exception("DB.BulkInsert (SQL Server) Error: " & ex.Message, ex)
        Finally
            If ownConn Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>Generic bulk insert - parameterized inserts ek transaction mein</summary>
    Private Shared Function BulkInsertGeneric(tableName As String, dt As DataTable, batchSize As Integer) As Boolean
        Begin()
        Try
            For Each row As DataRow In dt.Rows
                ' Deleted row ki values padhi nahi ja sakti; SqlBulkCopy bhi use chhod deta hai
                If row.RowState = DataRowState.Deleted Then Continue For
                Dim cols = New StringBuilder()
                Dim vals = New StringBuilder()
                Dim ps As New List(Of DbParameter)

                For Each col As DataColumn In dt.Columns
                    cols.Append(col.ColumnName).Append(",")
                    vals.Append("@").Append(col.ColumnName).Append(",")
                    ps.Add(P("@" & col.ColumnName, row(col.ColumnName)))
                Next

                Dim sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})",
                                        tableName,
                                        cols.ToString().TrimEnd(","c),
                                        vals.ToString().TrimEnd(","c))
                Execute(sql, ps.ToArray())
            Next
            Commit()
            Return True
        Catch ex As Exception
            RollBack()
            Throw New Exception("DB.BulkInsert (Generic) Error: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Bulk Update - DataTable se rows update karo (PK column ki base par)
    ''' </summary>
    ''' <param name="tableName">Table name</param>
    ''' <param name="dt">Update karne wale rows (PK column zaroor hona chahiye)</param>
    ''' <param name="pkColumn">Primary Key column name (e.g. "Id")</param>
    ''' <returns>Total affected rows</returns>
    Public Shared Function BulkUpdate(tableName As String, dt As DataTable, pkColumn As String) As Integer
        Dim total = 0
        Begin()
        Try
            For Each row As DataRow In dt.Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                Dim sets = New StringBuilder()
                Dim ps As New List(Of DbParameter)

                For Each col As DataColumn In dt.Columns
                    If col.ColumnName <> pkColumn Then
                        sets.Append(col.ColumnName).Append("=@").Append(col.ColumnName).Append(",")
                    End If
                    ps.Add(P("@" & col.ColumnName, row(col.ColumnName)))
                Next

                Dim sql = String.Format("UPDATE {0} SET {1} WHERE {2}=@{2}",
                                        tableName,
                                        sets.ToString().TrimEnd(","c),
                                        pkColumn)
                total += Execute(sql, ps.ToArray())
            Next
            Commit()
        Catch ex As Exception
            RollBack()
            Throw New Exception("DB.BulkUpdate Error: " & ex.Message, ex)
        End Try
        Return total
    End Function

#End Region

#Region "JSON / XML / CSV OUTPUT"

    ''' <summary>SQL result ko JSON string mein convert karo - API responses ke liye</summary>
    ''' <example>
    ''' Dim json = DB.Json("SELECT Id, Name, Qty FROM Stock")
    ''' </example>
    Public Shared Function Json(sql As String, ParamArray params As DbParameter()) As String
        Return DataTableToJson(Table(sql, params))
    End Function

    ''' <summary>SQL result ko XML string mein convert karo</summary>
    Public Shared Function Xml(sql As String, ParamArray params As DbParameter()) As String
        Dim dt = Table(sql, params)
        dt.TableName = If(String.IsNullOrEmpty(dt.TableName), "Table", dt.TableName)
        Using sw As New StringWriter()
            dt.WriteXml(sw)
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>SQL result ko CSV string mein convert karo - Excel export ke liye</summary>
    Public Shared Function Csv(sql As String, ParamArray params As DbParameter()) As String
        Return DataTableToCsv(Table(sql, params))
    End Function

    ''' <summary>SQL result ko CSV file mein save karo</summary>
    Public Shared Sub SaveCsv(sql As String, filePath As String, ParamArray params As DbParameter())
        File.WriteAllText(filePath, Csv(sql, params))
    End Sub

    ''' <summary>DataTable ko JSON string mein convert karo - built-in, bina library</summary>
    Private Shared Function DataTableToJson(dt As DataTable) As String
        Dim sb = New StringBuilder()
        sb.Append("[")
        For i As Integer = 0 To dt.Rows.Count - 1
            sb.Append("{")
            For j As Integer = 0 To dt.Columns.Count - 1
                Dim colName = dt.Columns(j).ColumnName
                Dim val = dt.Rows(i)(j)
                sb.Append("""").Append(JsonEscape(colName)).Append(""":")
                If val Is DBNull.Value OrElse val Is Nothing Then
                    sb.Append("null")
                ElseIf IsNumericType(val) Then
                    sb.Append(Convert.ToString(val, CultureInfo.InvariantCulture))
                ElseIf TypeOf val Is Boolean Then
                    sb.Append(If(CBool(val), "true", "false"))
                Else
                    sb.Append("""").Append(JsonEscape(val.ToString())).Append("""")
                End If
                If j < dt.Columns.Count - 1 Then sb.Append(",")
            Next
            sb.Append("}")
            If i < dt.Rows.Count - 1 Then sb.Append(",")
        Next
        sb.Append("]")
        Return sb.ToString()
    End Function

    ''' <summary>JSON special characters escape karo</summary>
    Private Shared Function JsonEscape(s As String) As String
        s = s.Replace("\", "\\").Replace("""", "\""").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
        ' Baaki control characters (tab waghera) JSON string mein \u00XX ban kar hi aa sakte hain
        For c = 0 To 31
            s = s.Replace(ChrW(c), "\u" & c.ToString("x4"))
        Next
        Return s
    End Function

    ''' <summary>Object ka numeric type hai ya nahi</summary>
    Private Shared Function IsNumericType(val As Object) As Boolean
        Return TypeOf val Is Integer OrElse TypeOf val Is Long OrElse TypeOf val Is Double OrElse
               TypeOf val Is Decimal OrElse TypeOf val Is Single OrElse TypeOf val Is Short
    End Function

    ''' <summary>DataTable ko CSV string mein convert karo</summary>
    Private Shared Function DataTableToCsv(dt As DataTable) As String
        Dim sb = New StringBuilder()

        ' Header row
        Dim headers As New List(Of String)()
        For Each col As DataColumn In dt.Columns
            headers.Add(CsvEscape(col.ColumnName))
        Next
        sb.AppendLine(String.Join(",", headers))

        ' Data rows
        For Each row As DataRow In dt.Rows
            Dim vals As New List(Of String)()
            For Each col As DataColumn In dt.Columns
                vals.Add(CsvEscape(If(row(col) Is DBNull.Value, "", row(col).ToString())))
            Next
            sb.AppendLine(String.Join(",", vals))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>CSV field escape karo (agar comma, quote ya newline ho)</summary>
    Private Shared Function CsvEscape(value As String) As String
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCrLf) OrElse value.Contains(vbLf) Then
            Return """" & value.Replace("""", """""") & """"
        End If
        Return value
    End Function

#End Region

#Region "SQL LOGGING"

    Private Shared ReadOnly _historyLock As New Object()
    Private Shared _history As New List(Of SqlLogEntry)()

    ''' <summary>Internal SQL logger - LastSql/LastError update karo, slow query debug print karo</summary>
    Private Shared Sub LogSql(sql As String, params As DbParameter(), elapsedMs As Long, success As Boolean, errorMsg As String)
        LastSql = sql
        If Not success Then LastError = errorMsg

        If Not EnableLogging Then Return

        Dim entry = New SqlLogEntry() With {
            .Sql = sql,
            .Params = ParamsToString(params),
            .DurationMs = elapsedMs,
            .Timestamp = DateTime.Now,
            .Success = success,
            .ErrorMessage = errorMsg,
            .IsSlow = (elapsedMs >= SlowQueryThresholdMs)
        }

        SyncLock _historyLock
            _history.Add(entry)
            If _history.Count > 500 Then _history.RemoveAt(0) ' Max 500 entries
        End SyncLock

        If entry.IsSlow Then
            Debug.WriteLine($"[SLOW QUERY] {elapsedMs}ms => {sql}")
        End If
    End Sub

    ''' <summary>Params ko string format mein convert karo logging ke liye</summary>
    Private Shared Function ParamsToString(params As DbParameter()) As String
        If params Is Nothing OrElse params.Length = 0 Then Return ""
        Dim sb = New StringBuilder()
        For Each prm In params
            sb.Append(prm.ParameterName).Append("=").Append(If(prm.Value, "NULL").ToString()).Append("; ")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>In-memory structured SQL log ki copy</summary>
    Public Shared ReadOnly Property SqlHistory As List(Of SqlLogEntry)
        Get
            SyncLock _historyLock
                Return New List(Of SqlLogEntry)(_history)
            End SyncLock
        End Get
    End Property

    ''' <summary>SQL history clear karo</summary>
    Public Shared Sub ClearHistory()
        SyncLock _historyLock
            _history.Clear()
        End SyncLock
    End Sub

#End Region

#Region "ENTITY OPERATIONS (object/reflection based)"

    ''' <summary>Object se INSERT karo - properties = columns automatically</summary>
    Public Shared Function Save(entity As Object, Optional tableName As String = Nothing) As Integer
        Dim tbl = If(tableName IsNot Nothing, tableName, entity.GetType().Name)
        Dim props As PropertyInfo() = entity.GetType().GetProperties()
        Dim cols = New StringBuilder()
        Dim vals = New StringBuilder()
        Dim ps As New List(Of DbParameter)

        For Each prop As PropertyInfo In props
            cols.Append(prop.Name).Append(",")
            vals.Append("@").Append(prop.Name).Append(",")
            ps.Add(P("@" & prop.Name, prop.GetValue(entity)))
        Next

        Dim sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})",
                                tbl,
                                cols.ToString().TrimEnd(","c),
                                vals.ToString().TrimEnd(","c))
        Return Execute(sql, ps.ToArray())
    End Function

    ''' <summary>Object se UPDATE karo - PK column ki base par</summary>
    Public Shared Function Update(entity As Object, Optional tableName As String = Nothing, Optional pkColumn As String = "Id") As Integer
        Dim tbl = If(tableName IsNot Nothing, tableName, entity.GetType().Name)
        Dim props As PropertyInfo() = entity.GetType().GetProperties()
        Dim sets = New StringBuilder()
        Dim ps As New List(Of DbParameter)

        For Each prop As PropertyInfo In props
            Dim val = prop.GetValue(entity)
            If prop.Name <> pkColumn Then
                sets.Append(prop.Name).Append("=@").Append(prop.Name).Append(",")
            End If
            ps.Add(P("@" & prop.Name, val))
        Next

        Dim sql = String.Format("UPDATE {0} SET {1} WHERE {2}=@{2}",
                                tbl,
                                sets.ToString().TrimEnd(","c),
                                pkColumn)
        Return Execute(sql, ps.ToArray())
    End Function

    ''' <summary>Object se DELETE karo - PK value se</summary>
    Public Shared Function Delete(entity As Object, Optional tableName As String = Nothing, Optional pkColumn As String = "Id") As Integer
        Dim tbl = If(tableName IsNot Nothing, tableName, entity.GetType().Name)
        Dim pi = entity.GetType().GetProperty(pkColumn)
        If pi Is Nothing Then Throw New Exception("PK Column '" & pkColumn & "' entity mein nahi mila.")

        Dim sql = String.Format("DELETE FROM {0} WHERE {1}=@{1}", tbl, pkColumn)
        Return Execute(sql, P("@" & pkColumn, pi.GetValue(entity)))
    End Function

    ''' <summary>Dictionary(Of String, Object) se INSERT karo - object ke bina bhi</summary>
    Public Shared Function InsertDict(tableName As String, data As Dictionary(Of String, Object)) As Integer
        Dim cols = New StringBuilder()
        Dim vals = New StringBuilder()
        Dim ps As New List(Of DbParameter)

        For Each kvp In data
            cols.Append(kvp.Key).Append(",")
            vals.Append("@").Append(kvp.Key).Append(",")
            ps.Add(P("@" & kvp.Key, kvp.Value))
        Next

        Dim sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})",
                                tableName,
                                cols.ToString().TrimEnd(","c),
                                vals.ToString().TrimEnd(","c))
        Return Execute(sql, ps.ToArray())
    End Function

    ''' <summary>Dictionary(Of String, Object) se UPDATE karo - PK value se</summary>
    Public Shared Function UpdateDict(tableName As String, data As Dictionary(Of String, Object), pkColumn As String) As Integer
        Dim sets = New StringBuilder()
        Dim ps As New List(Of DbParameter)

        For Each kvp In data
            If kvp.Key <> pkColumn Then
                sets.Append(kvp.Key).Append("=@").Append(kvp.Key).Append(",")
            End If
            ps.Add(P("@" & kvp.Key, kvp.Value))
        Next

        Dim sql = String.Format("UPDATE {0} SET {1} WHERE {2}=@{2}",
                                tableName,
                                sets.ToString().TrimEnd(","c),
                                pkColumn)
        Return Execute(sql, ps.ToArray())
    End Function

    ''' <summary>Upsert - Insert if not exists, Update if exists (PK par base)</summary>
    Public Shared Function Upsert(tableName As String, data As Dictionary(Of String, Object), pkColumn As String) As Integer
        If Not data.ContainsKey(pkColumn) Then
            Throw New Exception("Upsert ke liye Dictionary mein PK column '" & pkColumn & "' hona chahiye.")
        End If

        Dim sqlCheck = String.Format("SELECT 1 FROM {0} WHERE {1}=@{1}", tableName, pkColumn)
        Dim found = Exists(sqlCheck, P("@" & pkColumn, data(pkColumn)))

        If found Then
            Return UpdateDict(tableName, data, pkColumn)
        Else
            Return InsertDict(tableName, data)
        End If
    End Function

    ''' <summary>PK value se single row DataRow mein le aao</summary>
    Public Shared Function GetById(tableName As String, pkColumn As String, pkValue As Object) As DataRow
        Dim sql = String.Format("SELECT * FROM {0} WHERE {1}=@{1}", tableName, pkColumn)
        Dim dt = Table(sql, P("@" & pkColumn, pkValue))
        Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
    End Function

#End Region

#Region "SCHEMA HELPERS"

    ''' <summary>Table database mein exist karti hai?</summary>
    Public Shared Function TableExists(tableName As String) As Boolean
        Dim sql = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME=@T"
        Dim dt = Table(sql, P("@T", tableName))
        Return dt.Rows.Count > 0
    End Function

    ''' <summary>Column exist karta hai table mein?</summary>
    Public Shared Function ColumnExists(tableName As String, columnName As String) As Boolean
        Dim sql = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME=@T AND COLUMN_NAME=@C"
        Dim dt = Table(sql, P("@T", tableName), P("@C", columnName))
        Return dt.Rows.Count > 0
    End Function

    ''' <summary>Database ki saari table names wapas karo</summary>
    Public Shared Function GetTables() As DataTable
        Dim sql = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE='BASE TABLE'"
        Return Table(sql)
    End Function

    ''' <summary>Kisi bhi table ke columns info do</summary>
    Public Shared Function GetColumns(tableName As String) As DataTable
        Dim sql = "SELECT COLUMN_NAME, DATA_TYPE, IS_NULLABLE, CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME=@T ORDER BY ORDINAL_POSITION"
        Return Table(sql, P("@T", tableName))
    End Function

#End Region

#Region "PAGINATION HELPER"

    ''' <summary>
    ''' SQL Server style pagination - OFFSET FETCH use karta hai
    ''' </summary>
    ''' <param name="baseSelectSql">ORDER BY ke bina full SELECT (e.g. "SELECT * FROM Stock WHERE Active=1")</param>
    ''' <param name="orderByColumn">Sorting column (e.g. "ItemId")</param>
    ''' <param name="pageNumber">Page number (1 se shuru)</param>
    ''' <param name="pageSize">Kitni rows per page</param>
    ''' <param name="params">Additional params</param>
    ''' <returns>Paginated DataTable</returns>
    ''' <example>
    ''' Dim page1 = DB.Page("SELECT * FROM Stock", "ItemId", 1, 20)
    ''' </example>
    Public Shared Function Page(baseSelectSql As String, orderByColumn As String, pageNumber As Integer, pageSize As Integer, ParamArray params As DbParameter()) As DataTable
        Dim offset = (Math.Max(pageNumber, 1) - 1) * pageSize
        Dim sql = String.Format("{0} ORDER BY {1} OFFSET {2} ROWS FETCH NEXT {3} ROWS ONLY",
                                baseSelectSql, orderByColumn, offset, pageSize)
        Return Table(sql, params)
    End Function

    ''' <summary>Simple LIMIT-OFFSET based pagination (MySQL / PostgreSQL style)</summary>
    Public Shared Function PageMySql(baseSelectSql As String, pageNumber As Integer, pageSize As Integer, ParamArray params As DbParameter()) As DataTable
        Dim offset = (Math.Max(pageNumber, 1) - 1) * pageSize
        Dim sql = String.Format("{0} LIMIT {1} OFFSET {2}", baseSelectSql, pageSize, offset)
        Return Table(sql, params)
    End Function

#End Region

#Region "CACHE LAYER (in memory)"

    ''' <summary>Static Dictionary cache - lock ke saath thread safe, expiry based</summary>
    Private Shared ReadOnly _cacheLock As New Object()
    Private Shared _cache As New Dictionary(Of String, CacheItem)()

    ''' <summary>SELECT result ko cache mein store karo - baar baar DB hit nahi hoga</summary>
    ''' <param name="sql">SQL query</param>
    ''' <param name="cacheKey">Unique cache key</param>
    ''' <param name="expireSeconds">Cache valid for kitne seconds</param>
    ''' <param name="params">Query params</param>
    ''' <example>
    ''' Dim dt = DB.CachedTable("SELECT * FROM Unit", "units_all", 120)
    ''' </example>
    Public Shared Function CachedTable(sql As String, cacheKey As String, expireSeconds As Integer, ParamArray params As DbParameter()) As DataTable
        SyncLock _cacheLock
            If _cache.ContainsKey(cacheKey) Then
                Dim item = _cache(cacheKey)
                If item.Expiry > DateTime.Now Then
                    Return item.Data
                Else
                    _cache.Remove(cacheKey)
                End If
            End If
        End SyncLock

        Dim dt = Table(sql, params)

        SyncLock _cacheLock
            _cache(cacheKey) = New CacheItem() With {
                .Data = dt,
                .Expiry = DateTime.Now.AddSeconds(expireSeconds)
            }
        End SyncLock

        Return dt
    End Function

    ''' <summary>Cache clear karo - ek key ya poora cache</summary>
    Public Shared Sub ClearCache(Optional cacheKey As String = Nothing)
        SyncLock _cacheLock
            If cacheKey Is Nothing Then
                _cache.Clear()
            Else
                _cache.Remove(cacheKey)
            End If
        End SyncLock
    End Sub

#End Region

#Region "SCRIPT FILE EXECUTION"

    ''' <summary>
    ''' SQL script execute karo - GO delimiter support, error aaye to rollback
    ''' </summary>
    ''' <param name="scriptText">Script ka full text (GO delimited)</param>
    ''' <param name="useTransaction">Transaction mein chalaao (default: True)</param>
    ''' <returns>Total affected rows</returns>
    Public Shared Function RunScript(scriptText As String, Optional useTransaction As Boolean = True) As Integer
        Dim stmts = SplitScriptByGo(scriptText)
        Dim total = 0

        If useTransaction Then Begin()
        Try
            For Each stmt In stmts
                If Not String.IsNullOrWhiteSpace(stmt) Then
                    total += Math.Max(Execute(stmt), 0)
                End If
            Next
            If useTransaction Then Commit()
        Catch ex As Exception
            If useTransaction Then RollBack()
            Throw New Exception("DB.RunScript Error: " & ex.Message, ex)
        End Try

        Return total
    End Function

    ''' <summary>SQL script file path se read karke run karo</summary>
    Public Shared Function RunScriptFile(filePath As String, Optional useTransaction As Boolean = True) As Integer
        Return RunScript(File.ReadAllText(filePath), useTransaction)
    End Function

    ''' <summary>GO delimiter se script ko individual statements mein split karo</summary>
    Private Shared Function SplitScriptByGo(scriptText As String) As String()
        Dim normalized = scriptText.Replace(vbCrLf, vbLf)
        Dim lines = normalized.Split(ControlChars.Lf)
        Dim stmts = New List(Of String)()
        Dim current = New StringBuilder()

        For Each line In lines
            If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                stmts.Add(current.ToString())
                current = New StringBuilder()
            Else
                current.AppendLine(line)
            End If
        Next

        If current.Length > 0 Then stmts.Add(current.ToString())

        Return stmts.ToArray()
    End Function

#End Region

#Region "CONNECTION DIAGNOSTICS"

    ''' <summary>Database connectivity check karo - quick ping</summary>
    Public Shared Function Ping() As Boolean
        Try
            Scalar("SELECT 1")
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>SQL Server version string do</summary>
    Public Shared Function GetServerVersion() As String
        Return Value(Of String)("SELECT @@VERSION")
    End Function

    ''' <summary>Active user sessions (SQL Server specific)</summary>
    Public Shared Function GetActiveConnections() As DataTable
        Return Table("SELECT session_id, login_name, host_name, program_name, status FROM sys.dm_exec_sessions WHERE is_user_process = 1")
    End Function

    ''' <summary>Currently blocked requests (SQL Server specific)</summary>
    Public Shared Function GetBlockingSessions() As DataTable
        Return Table("SELECT session_id, blocking_session_id, wait_type, wait_time, wait_resource FROM sys.dm_exec_requests WHERE blocking_session_id <> 0")
    End Function

    ''' <summary>
    ''' @@IDENTITY value do (SQL Server) - connection par aakhri identity, kisi bhi scope ki; isliye
    ''' Begin() ke andar bulayein, jahan insert bhi usi connection par chala
    ''' </summary>
    Public Shared Function GetLastIdentity() As Object
        Return Scalar("SELECT @@IDENTITY")
    End Function

    ''' <summary>
    ''' INSERT ke baad naya Id wapas lao - insert aur SCOPE_IDENTITY ek hi batch mein
    ''' </summary>
    Public Shared Function InsertAndGetId(tableName As String, data As Dictionary(Of String, Object)) As Object
        Dim cols = New StringBuilder()
        Dim vals = New StringBuilder()
        Dim ps As New List(Of DbParameter)
        For Each kvp In data
            cols.Append(kvp.Key).Append(",")
            vals.Append("@").Append(kvp.Key).Append(",")
            ps.Add(P("@" & kvp.Key, kvp.Value))
        Next
        Dim sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2}); SELECT SCOPE_IDENTITY()",
                                tableName,
                                cols.ToString().TrimEnd(","c),
                                vals.ToString().TrimEnd(","c))
        Return Scalar(sql, ps.ToArray())
    End Function

#End Region

#Region "SQLBUILDER — Fluent Ad-Hoc Query Builder"

    ''' <summary>
    ''' Fluent ad-hoc query builder shuru karo
    ''' </summary>
    ''' <example>
    ''' Dim dt = DB.From("Stock").Where("CategoryId","=",2).OrderBy("Name").Take(20).ToTable()
    ''' </example>
    Public Shared Function From(tableName As String) As SQLBuilder
        Return New SQLBuilder().From(tableName)
    End Function

    ''' <summary>Naya SQLBuilder instance banao - table name baad mein denge</summary>
    Public Shared ReadOnly Property Query As SQLBuilder
        Get
            Return New SQLBuilder()
        End Get
    End Property

#End Region

#Region "ASYNC WRAPPERS"

    ''' <summary>Async table</summary>
    Public Shared Async Function TableAsync(sql As String, ParamArray params As DbParameter()) As Task(Of DataTable)
        Return Table(sql, params)
    End Function

#End Region

End Class
