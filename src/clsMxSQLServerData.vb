Imports System.Data.SqlClient

''' <summary>
''' One method per stored procedure, with parameters passed by name. Each parameter name here must
''' match the name the procedure declares. A String argument that is Nothing leaves the parameter
''' value null. ADO.NET treats a null value as not supplied, so the procedure's default applies, or
''' the call fails for a missing argument. Read methods return what the procedure selects in a
''' DataSet. Write methods run the procedure inside a transaction of their own.
''' </summary>
Public Class clsMxSQLServerData

#Region "LIVE"

    ''' <summary>
    ''' Connection string for every call in this class. It must be set before the first call. Each
    ''' method opens its own connection from it and releases that connection before returning, so no
    ''' connection or transaction is shared between calls.
    ''' </summary>
    Public MOSXMAAcsWACS As String

#End Region


    ''' <summary>
    ''' Runs prs_aipsGetSerialFromUserID for one user ID and returns every result set the procedure
    ''' selects. The read methods in this class share one shape. A connection, a command and an
    ''' adapter are built for the call alone, the command keeps the SqlClient default timeout of 30
    ''' seconds, and only the DataSet outlives the call. No access modifier is written, so this
    ''' method, like every Function in the class, is Public.
    ''' </summary>
    Function prs_aipsGetSerialFromUserID(ByVal BoundByUserID As String) As DataSet
        Try
            ' The Using ends with Dispose on every exit path, including the Return further in and
            ' an exception thrown by Fill, so a failing read does not leave a connection open.
            ' With pooling on, which is the SqlClient default, Dispose hands the physical
            ' connection back to the pool kept for this connection string.
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsGetSerialFromUserID", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        ' ToString on Nothing throws NullReferenceException before the database is
                        ' reached. A missing BoundByUserID therefore fails here rather than in the
                        ' procedure.
                        .Parameters.AddWithValue("@BoundByUserID", BoundByUserID.ToString)
                    End With
                    ' The adapter takes SqlComm as its SelectCommand. No insert, update or delete
                    ' commands are built for it and Update is never called, so changes a caller
                    ' makes to the returned tables are never written back through this adapter.
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            ' Fill opens the closed connection itself and closes it again
                            ' afterwards, so no Open call is needed before it. Each result set
                            ' from the procedure becomes a table named Table, Table1 and so on. A
                            ' procedure that returns no result set leaves the DataSet with no
                            ' tables, and Tables(0) then throws.
                            SqlDA.Fill(ds)
                            ' Returning from inside the nested Using blocks still disposes ds, the
                            ' adapter, the command and the connection before control reaches the
                            ' caller. Disposing a DataSet does not remove its tables or rows, so
                            ' the caller can still read everything Fill loaded.
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            ' Rethrows the exception unchanged. Exceptions other than SqlException propagate as
            ' well, so nothing is swallowed in this method.
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Sends five text values to prs_aipsSerialsInformation and returns its result sets. Each
    ''' String is sent as NVarChar, the type AddWithValue infers for it, and the server converts it
    ''' to whatever type the procedure declares. If a parameter is declared as a number and receives
    ''' text such as abc, the conversion fails on the server and the call ends with a SqlException
    ''' rather than an empty result.
    ''' </summary>
    Function prs_aipsSerialsInformation(ByVal Provider As String, ByVal Product As String, ByVal AG As String, ByVal S As String, ByVal K As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsInformation", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Provider", Provider)
                        .Parameters.AddWithValue("@Product", Product)
                        .Parameters.AddWithValue("@AG", AG)
                        .Parameters.AddWithValue("@S", S)
                        .Parameters.AddWithValue("@K", K)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            ' None of the five inputs is checked before this call. Empty strings,
                            ' padded strings and mixed case all reach the procedure exactly as the
                            ' caller passed them.
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    Function prs_aipsSerialsInformation_guru(ByVal S As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsInformation_guru", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@S", S)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    ''' <summary>
    ''' The password is passed exactly as given. Any matching rule belongs to the procedure, and the
    ''' returned rows are whatever the procedure selects for the role, email and password.
    ''' </summary>
    Function prs_aipsMailsLogin(ByVal LoginRole As String, ByVal Email As String, ByVal Password As String) As DataSet
        ' Three text values go in and the procedure's result sets come out. This method makes no
        ' decision about success: it counts no rows and raises nothing when nothing matches. The
        ' caller has to inspect the returned tables to tell a match from no match.
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsMailsLogin", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@LoginRole", LoginRole)
                        .Parameters.AddWithValue("@Email", Email)
                        .Parameters.AddWithValue("@Password", Password)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            ' The password travels as a parameter value and not as part of the
                            ' command text. Characters such as a single quote therefore reach the
                            ' procedure as data.
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Asks prs_aipsMailsIfExistsPhone about one phone number and returns what it selects. Whether
    ''' the number exists is carried in those rows, not in the return type, so the caller reads the
    ''' answer from the tables. The phone text is sent unchanged. No digits are stripped and no
    ''' format is imposed here, so two spellings of one number are two different values to the
    ''' procedure.
    ''' </summary>
    Function prs_aipsMailsIfExistsPhone(ByVal Phone As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsMailsIfExistsPhone", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Phone ", Phone)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows prs_aipsAdminMyMails selects for one admin email. The email is sent without
    ''' trimming or case folding. Any case-insensitive matching comes from the server side, for
    ''' example from the collation of the column the procedure compares against.
    ''' </summary>
    Function prs_aipsAdminMyMails(ByVal AdminEmail As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsAdminMyMails", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@AdminEmail", AdminEmail)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    Function prs_aipsMailsFindByPK(ByVal PK_aipsMails As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsMailsFindByPK", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@PK_aipsMails", PK_aipsMails)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Looks up by email through prs_aipsMailsFindByEmail. Every read method opens its own
    ''' connection, so two reads called one after the other each see the data as it stands at their
    ''' own moment. Nothing ties them to one snapshot.
    ''' </summary>
    Function prs_aipsMailsFindByEmail(ByVal Email As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsMailsFindByEmail", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up serials by session ID. This class keeps no session state of its own, so the value
    ''' has to come from the caller on every call and is sent exactly as given.
    ''' </summary>
    Function prs_aipsSerialsFindBySessionID(ByVal SessionID As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsFindBySessionID", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@SessionID", SessionID)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The return value is Nothing on success. Failure surfaces only as an exception.
    ''' </summary>
    Function prs_aipsMailsStatusUpd(ByVal PK_aipsMails As String, ByVal Status As String, ByVal Comments As String) As String
        Dim ErrDesc As String

        Try
            ' Writing the name as [dbo].[...] makes SQL Server resolve it in the dbo schema,
            ' whatever the login's default schema is. The brackets quote each part as an
            ' identifier.
            Dim Proc As String = "[dbo].[prs_aipsMailsStatusUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                ' Opened by hand because BeginTransaction needs an open connection. On a closed
                ' connection BeginTransaction throws InvalidOperationException.
                SqlConn.Open()

                ' The transaction covers this single procedure call only. Two write methods called
                ' in sequence are never atomic together.
                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            ' A timeout of 0 removes the client-side limit, so the call waits for
                            ' as long as the server takes.
                            .CommandTimeout = 0
                            ' The key travels as text. If the procedure declares a
                            ' uniqueidentifier, a string that does not parse as a GUID fails the
                            ' call, and the transaction is rolled back.
                            .Parameters.AddWithValue("@PK_aipsMails", PK_aipsMails)
                            .Parameters.AddWithValue("@Status", Status)
                            .Parameters.AddWithValue("@Comments", Comments)

                            ' If this throws, Commit is skipped. Disposing the uncommitted
                            ' transaction then rolls it back, so none of the procedure's changes
                            ' are kept.
                            SqlComm.ExecuteNonQuery()
                            ' The command was bound to SqlTran when it was created. SqlClient
                            ' requires this while a local transaction is open on the connection;
                            ' otherwise executing the command raises InvalidOperationException.
                            SqlTran.Commit()
                            ' By this point the transaction is committed, so the later disposal of
                            ' SqlTran has nothing left to roll back. The Using on SqlConn would
                            ' also close the connection; this Close only does it a step earlier.
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            ' Only a SqlException passes through this handler. Other failures, such as
            ' InvalidOperationException from Open or BeginTransaction, leave the method directly.
            ' In both cases the Using blocks have already disposed the command, the transaction
            ' and the connection.
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Same flow as prs_aipsMailsStatusUpd, but it calls prs_aipsMailsKYCStatusUpd. ErrDesc is
    ''' never assigned, so the method returns Nothing when the call and Commit succeed and throws
    ''' otherwise.
    ''' </summary>
    Function prs_aipsMailsKYCStatusUpd(ByVal PK_aipsMails As String, ByVal Status As String, ByVal Comments As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsMailsKYCStatusUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsMails", PK_aipsMails)
                            ' The method's Status and Comments arguments are bound to @KYCStatus
                            ' and @KYCComments. Only the quoted names have to match the procedure;
                            ' the Visual Basic parameter names never reach the server.
                            .Parameters.AddWithValue("@KYCStatus", Status)
                            .Parameters.AddWithValue("@KYCComments", Comments)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Returns what prs_aipsAdminMySerials selects for one admin email. The email goes through
    ''' unchanged. Every successful call returns a DataSet, never Nothing, even when the procedure
    ''' finds nothing to list.
    ''' </summary>
    Function prs_aipsAdminMySerials(ByVal AdminEmail As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsAdminMySerials", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@AdminEmail", AdminEmail)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The return value is Nothing on success. Failure surfaces only as an exception, and the
    ''' transaction is then rolled back.
    ''' </summary>
    Function prs_aipsSerialsStatusUpd(ByVal PK_aipsSerials As String, ByVal Status As String, ByVal Comments As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsStatusUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            .Parameters.AddWithValue("@Status", Status)
                            .Parameters.AddWithValue("@Comments", Comments)

                            ' The row count from ExecuteNonQuery is discarded. An update that
                            ' matches no row therefore commits and returns exactly like one that
                            ' changes a row. Only an error raised by the server tells the caller
                            ' that something went wrong.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function


    ''' <summary>
    ''' Looks the serial up by the Serial value itself, not by PK_aipsSerials. The return value is
    ''' Nothing on success.
    ''' </summary>
    Function prs_aipsSerialsDeActivatedUpd(ByVal Serial As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsDeActivatedUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                ' The connection must be open before the next line. BeginTransaction on a closed
                ' connection throws InvalidOperationException, which the SqlException handler at
                ' the end does not catch.
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Serial", Serial)

                            ' If the procedure raises an error, Commit is never reached. Leaving
                            ' the Using blocks rolls the transaction back, so a failed call keeps
                            ' none of the changes the procedure made.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function


    ''' <summary>
    ''' The return value is Nothing on success. Failure surfaces only as an exception.
    ''' </summary>
    Function prs_aipsSerialsValidityUpd(ByVal PK_aipsSerials As String, ByVal BeginDate As Date, ByVal EndDate As Date) As String
        ' Updates the validity window of one serial. A Date cannot be Nothing, so a caller who
        ' passes Nothing for either date sends Date.MinValue, the first day of year 1. That value
        ' lies below the start of SQL datetime in 1753 and fails as described at @BeginDate.
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsValidityUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            ' BeginDate and EndDate are inferred as SQL datetime. A value below
                            ' that type's range, such as Date.MinValue, raises SqlTypeException
                            ' when the command runs. The SqlException handler does not catch it.
                            .Parameters.AddWithValue("@BeginDate", BeginDate)
                            ' The time of day is sent too. SQL datetime stores time only in steps
                            ' of about 3.33 milliseconds, so a value such as 23:59:59.999 rounds
                            ' up to 00:00:00.000 of the next day. Nothing here checks that EndDate
                            ' is later than BeginDate; any such rule is the procedure's.
                            .Parameters.AddWithValue("@EndDate", EndDate)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function


    Function prs_aipsSerialsPlanUpd(ByVal Serial As String, ByVal PlanName As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsPlanUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            ' An output parameter has to be added with an explicit type, because
                            ' there is no input value to infer one from. Its value is filled in
                            ' only after the call completes.
                            .Parameters.Add("@PK_aipsSerialsPlans", SqlDbType.UniqueIdentifier).Direction = ParameterDirection.Output
                            .Parameters.AddWithValue("@Serial", Serial)
                            .Parameters.AddWithValue("@PlanName", PlanName)

                            SqlComm.ExecuteNonQuery()
                            ' Read after the call and before Commit. A Guid comes back in its
                            ' standard text form. A NULL output becomes an empty string, because
                            ' DBNull.ToString returns an empty string.
                            ErrDesc = SqlComm.Parameters("@PK_aipsSerialsPlans").Value.ToString()
                            ' If Commit throws, the key already held in ErrDesc is never returned,
                            ' because the exception leaves the method. The caller never receives a
                            ' key from a call whose commit failed.
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    Function prs_aipsSerialsSerialInfoUpd(ByVal PK_aipsSerials As String, ByVal SerialInfo As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsSerialInfoUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            .Parameters.AddWithValue("@SerialInfo", SerialInfo)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text.
    ''' </summary>
    Function prs_aipsCustomerMySerialInfo(ByVal PK_aipsSerials As String) As String
        ' Reads one value through ExecuteScalar instead of a DataSet. Rst is assigned only after
        ' ExecuteScalar and ToString both succeed, and every failure before that throws. The
        ' Return at the end therefore only ever hands back a converted value.
        Dim Rst As String
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                ' The command sits outside any Using block. The Using on SqlConn still closes the
                ' connection on every exit path, including a NullReferenceException from a Nothing
                ' argument or an empty result.
                Dim SqlComm As New SqlCommand("prs_aipsCustomerMySerialInfo", SqlConn)
                With SqlComm
                    .CommandType = CommandType.StoredProcedure
                    ' ToString on a Nothing argument throws NullReferenceException before anything
                    ' is sent to the server.
                    .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials.ToString)
                    ' Opened explicitly because ExecuteScalar, unlike Fill, needs an open
                    ' connection.
                    SqlConn.Open()
                    ' A NULL in that column comes back as an empty string. No row at all makes
                    ' ExecuteScalar return Nothing, and the ToString call then throws
                    ' NullReferenceException. The SqlException handler does not catch that.
                    Rst = .ExecuteScalar.ToString
                    ' This closes the connection before End Using. When an exception skips this
                    ' line, the Using still closes it.
                    SqlConn.Close()
                End With
            End Using
        Catch ex As SqlException
            Throw
        End Try
        Return Rst
    End Function

    ''' <summary>
    ''' The connection string is stored as a plain parameter value. MOSXMAAcsWACS is not changed by
    ''' this call.
    ''' </summary>
    Function prs_aipsSerialsConnectionStringUpd(ByVal PK_aipsSerials As String, ByVal ConnectionString As String) As String
        ' Stores a connection string for one serial inside its own transaction and returns Nothing
        ' on success. The text is not parsed or checked here, so a malformed connection string is
        ' stored exactly as given.
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsConnectionStringUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            .Parameters.AddWithValue("@ConnectionString", ConnectionString)

                            ' As in the other write methods, the affected-row count is ignored. An
                            ' unknown PK_aipsSerials still commits and returns Nothing, unless the
                            ' procedure itself raises an error for it.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function


    ''' <summary>
    ''' Replaces the picture stored for an email with the given bytes, in one transaction. The whole
    ''' array travels as one parameter. A zero-length array is a real value and is sent as empty
    ''' binary. That differs from a Nothing array and from the NULL sent by
    ''' prs_aipsMailsProfilePicDefaultUpd.
    ''' </summary>
    Function prs_aipsMailsProfilePicUpd(ByVal Email As String, ByVal ProfilePic() As Byte) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsMailsProfilePicUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Email", Email)
                            ' A Byte() value is sent as VarBinary. A Nothing array leaves the
                            ' value null, which ADO.NET sends as not supplied rather than as NULL.
                            ' prs_aipsMailsProfilePicDefaultUpd is the path that sends an actual
                            ' NULL.
                            .Parameters.AddWithValue("@ProfilePic", ProfilePic)

                            ' A failure here rolls the transaction back, so the picture stored
                            ' before the call is left as it was.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Calls the same procedure as prs_aipsMailsProfilePicUpd, but passes NULL for the picture.
    ''' </summary>
    Function prs_aipsMailsProfilePicDefaultUpd(ByVal Email As String) As String

        ' Resets the picture for an email by sending NULL. ErrDesc is never assigned, so a
        ' successful call returns Nothing.
        Dim ErrDesc As String

        Try
            ' This is the same procedure as the upload path. The two methods differ only in what
            ' goes into @ProfilePic, so a change to that procedure's parameters has to be made in
            ' both.
            Dim Proc As String = "[dbo].[prs_aipsMailsProfilePicUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0

                            .Parameters.AddWithValue("@Email", Email)
                            ' The parameter is typed explicitly as image. A DBNull value carries
                            ' no type for AddWithValue to infer, and SQL Server will not convert
                            ' the NVarChar it would default to into image.
                            Dim ImgParameter As New SqlParameter("@ProfilePic", SqlDbType.Image)
                            ImgParameter.Value = DBNull.Value
                            ' Both the value and the type are fixed here, so this parameter is
                            ' sent as a typed NULL. SQL Server converts it to the type the
                            ' procedure declares.
                            .Parameters.Add(ImgParameter)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Returns what prs_aipsProfilePic selects for an email. A binary column arrives in the
    ''' DataTable as a Byte() array, and a NULL picture arrives as DBNull.Value. A caller has to
    ''' test for DBNull before casting the cell to Byte().
    ''' </summary>
    Function prs_aipsProfilePic(ByVal Email As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsProfilePic", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            ' Each call loads the whole result into memory, including any picture
                            ' bytes, before returning. Nothing is streamed.
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    ''' <summary>
    ''' The upload path for prs_aipsAdminProfilePicUpd, built the same way as
    ''' prs_aipsMailsProfilePicUpd. It returns Nothing on success because ErrDesc is never assigned.
    ''' A failed call rolls back and throws.
    ''' </summary>
    Function prs_aipsAdminProfilePicUpd(ByVal Email As String, ByVal ProfilePic() As Byte) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsAdminProfilePicUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Email", Email)
                            ' A Byte() value is sent as VarBinary. A Nothing array is sent as not
                            ' supplied, not as NULL; prs_aipsAdminProfilePicDefaultUpd sends NULL.
                            .Parameters.AddWithValue("@ProfilePic", ProfilePic)

                            ' If ExecuteNonQuery fails, the transaction is rolled back as the
                            ' Using blocks unwind, so the picture stored before the call stays in
                            ' place.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Calls the same procedure as prs_aipsAdminProfilePicUpd, but passes NULL for the picture.
    ''' </summary>
    Function prs_aipsAdminProfilePicDefaultUpd(ByVal Email As String) As String

        ' Clears the picture through the same procedure as prs_aipsAdminProfilePicUpd. A
        ' successful call returns Nothing.
        Dim ErrDesc As String

        Try
            ' This method shares the procedure name with the upload method. If
            ' prs_aipsAdminProfilePicUpd changes its parameter names, both paths break together.
            Dim Proc As String = "[dbo].[prs_aipsAdminProfilePicUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0

                            .Parameters.AddWithValue("@Email", Email)
                            ' Explicit image type for the same reason as in
                            ' prs_aipsMailsProfilePicDefaultUpd: a DBNull value gives AddWithValue
                            ' no type to infer.
                            Dim ImgParameter As New SqlParameter("@ProfilePic", SqlDbType.Image)
                            ImgParameter.Value = DBNull.Value
                            .Parameters.Add(ImgParameter)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Reads through prs_aipsAdminProfilePic. As with prs_aipsProfilePic, a stored picture comes
    ''' back in the cell as Byte() and a NULL one as DBNull.Value.
    ''' </summary>
    Function prs_aipsAdminProfilePic(ByVal Email As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsAdminProfilePic", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends a role and an email to prs_aipsMailsOnlineStatusIns in a transaction of its own. It
    ''' takes the same two values as prs_aipsMailsOnlineStatusDel. This class remembers nothing
    ''' between calls, so any order between the two, or a second insert for the same pair, is
    ''' handled only by the procedures and the caller.
    ''' </summary>
    Function prs_aipsMailsOnlineStatusIns(ByVal LoginRole As String, ByVal Email As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsMailsOnlineStatusIns]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@LoginRole", LoginRole)
                            .Parameters.AddWithValue("@Email", Email)

                            ' A repeated call for the same role and email may add a second row,
                            ' update one or raise an error; that is up to the procedure. A raised
                            ' error rolls back and surfaces as SqlException.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Counterpart call with the same parameters, sent to prs_aipsMailsOnlineStatusDel, and
    ''' returning Nothing on success. If nothing matches, the outcome depends on the procedure,
    ''' because the affected-row count is not read here.
    ''' </summary>
    Function prs_aipsMailsOnlineStatusDel(ByVal LoginRole As String, ByVal Email As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsMailsOnlineStatusDel]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@LoginRole", LoginRole)
                            .Parameters.AddWithValue("@Email", Email)

                            ' Commit follows at once, so the change is visible to other
                            ' connections as soon as this method returns.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' These parameters have no declared type, so each arrives as Object. AddWithValue picks the
    ''' SQL type from the runtime type of each value, so an Integer passed for a text field is sent
    ''' as int. A Nothing argument is sent as not supplied.
    ''' </summary>
    Function prs_aipsCustomerMyProfileAuthPersonUpd(ByVal Email, ByVal AuthPersonName, ByVal AuthPersonDesignation, ByVal AuthPersonDocType, ByVal AuthPersonDocNum, ByVal AuthPersonEmail, ByVal AuthPersonPhone) As String
        ' Sends seven untyped values to prs_aipsCustomerMyProfileAuthPersonUpd in one transaction
        ' and returns Nothing on success. Parameters declared without an As clause compile only
        ' with Option Strict Off; under Option Strict On this signature is a compile error.
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsCustomerMyProfileAuthPersonUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0

                            ' Passing DBNull.Value rather than Nothing for any of these sends a
                            ' real NULL, because the parameter then has a value. Nothing leaves it
                            ' unset.
                            .Parameters.AddWithValue("@Email", Email)
                            .Parameters.AddWithValue("@AuthPersonName", AuthPersonName)
                            .Parameters.AddWithValue("@AuthPersonDesignation", AuthPersonDesignation)
                            .Parameters.AddWithValue("@AuthPersonDocType", AuthPersonDocType)
                            .Parameters.AddWithValue("@AuthPersonDocNum", AuthPersonDocNum)
                            .Parameters.AddWithValue("@AuthPersonEmail", AuthPersonEmail)
                            .Parameters.AddWithValue("@AuthPersonPhone", AuthPersonPhone)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' DND is sent as bit.
    ''' </summary>
    Function prs_aipsMailsDNDUpd(ByVal Email As String, ByVal DND As Boolean) As String
        ' Sets the DND flag for one email inside its own transaction. ErrDesc is never assigned,
        ' so a successful call returns Nothing.
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsMailsDNDUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Email", Email)
                            ' True goes out as 1 and False as 0. A Boolean argument cannot be
                            ' Nothing; a caller who passes Nothing gets False, so @DND always
                            ' carries a value.
                            .Parameters.AddWithValue("@DND", DND)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' IsBlockadmin is sent as bit. The return value is Nothing on success.
    ''' </summary>
    Function prs_aipsSerialsBlockAdmin(ByVal PK_aipsSerials As String, ByVal IsBlockadmin As Boolean) As String
        ' Sets the IsBlockadmin flag for one serial by key, in its own transaction.
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsBlockAdmin]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            ' This flag is separate from the one prs_aipsSerialsBlock writes
                            ' through @IsBlock. Setting both takes two calls and two transactions,
                            ' and a failure in the second leaves the first committed.
                            .Parameters.AddWithValue("@IsBlockadmin", IsBlockadmin)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function


    Function prs_aipsLoginTrackInsert(ByVal LoginRole As String, ByVal LoginMode As String, ByVal Email As String, ByVal IPA As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsLoginTrackInsert]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.Add("@PK_aipsLoginTrack", SqlDbType.UniqueIdentifier).Direction = ParameterDirection.Output
                            .Parameters.AddWithValue("@LoginRole", LoginRole)
                            .Parameters.AddWithValue("@LoginMode", LoginMode)
                            .Parameters.AddWithValue("@Email", Email)
                            ' The key is produced by the procedure, not by this code; no Guid is
                            ' created on the client.
                            .Parameters.AddWithValue("@IPA", IPA)

                            SqlComm.ExecuteNonQuery()
                            ' Must come after ExecuteNonQuery, because output values exist only
                            ' once the call has finished.
                            ErrDesc = SqlComm.Parameters("@PK_aipsLoginTrack").Value.ToString()
                            ' A key read before a failed Commit is lost with the exception. A
                            ' returned key therefore always belongs to a call whose Commit
                            ' succeeded.
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' The password is passed exactly as given. Any matching rule belongs to the procedure.
    ''' </summary>
    Function prs_aipsAdminLogin(ByVal Email As String, ByVal Password As String) As DataSet
        ' Sends an email and a password to prs_aipsAdminLogin and returns its result sets. The
        ' default 30-second timeout applies. A procedure that runs longer ends the call with a
        ' SqlException for the timeout rather than waiting.
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsAdminLogin", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                        .Parameters.AddWithValue("@Password", Password)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            ' A login with no match still returns a DataSet. A successful call
                            ' never returns Nothing, so testing the result for Nothing does not
                            ' detect a failed login.
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    ''' <summary>
    ''' The password is passed exactly as given. Any matching rule belongs to the procedure.
    ''' </summary>
    Function prs_aipsCustomerLogin(ByVal Email As String, ByVal Password As String) As DataSet
        ' Same shape as prs_aipsAdminLogin, but it calls prs_aipsCustomerLogin. The two methods
        ' share no code, so a parameter change in one procedure has to be mirrored in its own
        ' method.
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsCustomerLogin", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                        .Parameters.AddWithValue("@Password", Password)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks prs_aipsMailsIfExistsUserName about one user name and returns what it selects. The name
    ''' is not trimmed or case-folded here.
    ''' </summary>
    Function prs_aipsMailsIfExistsUserName(ByVal UserName As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsMailsIfExistsUserName", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@UserName ", UserName)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Checks an email through prs_aipsMailsIfExistsEmailAddress. The answer holds only at the
    ''' moment of the call. This class takes no lock, so a write made later through another method
    ''' may find the situation changed.
    ''' </summary>
    Function prs_aipsMailsIfExistsEmailAddress(ByVal Email As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsMailsIfExistsEmailAddress", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The password is passed exactly as given. The return value is Nothing on success.
    ''' </summary>
    Function prs_aipsCustomerChangePassword(ByVal Email As String, ByVal Password As String) As String
        ' The old password is not asked for or compared here. Any such check sits with the caller
        ' or the procedure.
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsCustomerChangePassword]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Email", Email)
                            .Parameters.AddWithValue("@Password", Password)

                            ' The affected-row count is not read. Through the return value, an
                            ' email with no matching row cannot be told apart from a real change.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' The password is passed exactly as given. The return value is Nothing on success.
    ''' </summary>
    Function prs_aipsAdminChangePassword(ByVal Email As String, ByVal Password As String) As String
        ' Counterpart that calls prs_aipsAdminChangePassword with the same two values. As in the
        ' customer version, no previous password is compared in this code.
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsAdminChangePassword]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Email", Email)
                            .Parameters.AddWithValue("@Password", Password)

                            ' If ExecuteNonQuery fails, leaving the Using blocks rolls the
                            ' transaction back, so the old password stays in effect.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Returns the serials prs_aipsCustomerMySerials selects for one email. Three methods take the
    ''' same single Email value: this one, prs_aipsCustomerMySerials_Activated and
    ''' prs_aipsCustomerMySerials_DeActivated. They differ only in the procedure they call, so any
    ''' filtering between them lives in those procedures.
    ''' </summary>
    Function prs_aipsCustomerMySerials(ByVal Email As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsCustomerMySerials", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calls prs_aipsCustomerMySerials_Activated with one Email and is otherwise identical to
    ''' prs_aipsCustomerMySerials.
    ''' </summary>
    Function prs_aipsCustomerMySerials_Activated(ByVal Email As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsCustomerMySerials_Activated", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calls prs_aipsCustomerMySerials_DeActivated with one Email. Each of the three lists is read
    ''' by its own call on its own connection.
    ''' </summary>
    Function prs_aipsCustomerMySerials_DeActivated(ByVal Email As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsCustomerMySerials_DeActivated", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Email", Email)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text. An empty result behaves as in
    ''' prs_aipsCustomerMySerialInfo: NULL gives an empty string, and no row throws
    ''' NullReferenceException.
    ''' </summary>
    Function prs_aipsCustomerMyPlanInfo(ByVal MxP As String, ByVal MxPP As String, ByVal SPN As String, ByVal PlanName As String) As String
        Dim Rst As String
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Dim SqlComm As New SqlCommand("prs_aipsCustomerMyPlanInfo", SqlConn)
                With SqlComm
                    .CommandType = CommandType.StoredProcedure
                    ' Each ToString here throws NullReferenceException for a Nothing argument, so
                    ' all four values must be supplied.
                    .Parameters.AddWithValue("@MxP", MxP.ToString)
                    .Parameters.AddWithValue("@MxPP", MxPP.ToString)
                    .Parameters.AddWithValue("@SPN", SPN.ToString)
                    .Parameters.AddWithValue("@PlanName", PlanName.ToString)
                    ' Opened only after all four parameters are built. A NullReferenceException
                    ' from a ToString call therefore happens while the connection is still closed.
                    SqlConn.Open()
                    ' ExecuteScalar keeps only the first column of the first row of the first
                    ' result set. Any further rows, columns or result sets the procedure produces
                    ' are dropped.
                    Rst = .ExecuteScalar.ToString
                    SqlConn.Close()
                End With
            End Using
        Catch ex As SqlException
            Throw
        End Try
        Return Rst
    End Function

    ''' <summary>
    ''' Fill-based read; see prs_aipsGetSerialFromUserID for what an empty or multi-set result looks
    ''' like.
    ''' </summary>
    Function prs_aipsSerialsSelectBySerial(ByVal S As String) As DataSet
        ' Reads by the serial value S. If the procedure returns several rows for one serial, all
        ' of them land in the first table; nothing here insists on a single match.
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsSelectBySerial", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@S", S)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up rows by file name. The name is sent exactly as given, with no path handling or case
    ''' change. A caller who passes a full path instead of a bare name is matching a different
    ''' string.
    ''' </summary>
    Function prs_aipsElrivikAPIGetAPIFromFileName(ByVal FileName As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsElrivikAPIGetAPIFromFileName", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@FileName", FileName)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes a new key value for one serial by PK_aipsSerials, in its own transaction, and returns
    ''' Nothing on success. For this method, GetCurrentMethod().Name below yields the text
    ''' prs_aipsSerialsSerialKeyUpd, with no brackets and no schema.
    ''' </summary>
    Function prs_aipsSerialsSerialKeyUpd(ByVal PK_aipsSerials As String, ByVal SerialKey As String) As String
        Dim ErrDesc As String

        Try
            ' The procedure name is taken from this method's own name at run time. Renaming the
            ' method therefore changes which procedure is called. The name is also unqualified, so
            ' SQL Server resolves its schema, unlike the calls that spell out [dbo].
            Dim Proc As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            ' A procedure name that does not exist on the server fails at ExecuteNonQuery with a
            ' SqlException. By then the connection and transaction are already open, and both are
            ' released as the Using blocks unwind.
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            .Parameters.AddWithValue("@SerialKey", SerialKey)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Binds a user ID to one serial through prs_aipsSerialsBoundByUserIDUpd, in one transaction.
    ''' ErrDesc is never assigned, so a successful call returns Nothing.
    ''' </summary>
    Function prs_aipsSerialsBoundByUserIDUpd(ByVal PK_aipsSerials As String, ByVal BoundByUserID As String) As String
        Dim ErrDesc As String

        Try
            ' The procedure name comes from the method name, as in prs_aipsSerialsSerialKeyUpd. A
            ' rename here renames the procedure this calls.
            Dim Proc As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            ' No ToString is called here. A Nothing BoundByUserID is sent with no
                            ' value, whereas prs_aipsGetSerialFromUserID throws before reaching
                            ' the server for the same input.
                            .Parameters.AddWithValue("@BoundByUserID", BoundByUserID)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Returns True only when the procedure's scalar result converts to exactly 1.
    ''' </summary>
    Function prs_aipsSerialsBoundByUserIDExists(ByVal BoundByUserID As String) As Boolean
        ' Returns a Boolean instead of rows, using ExecuteScalar. The inner Try holds all the
        ' database work and closes the connection in its Finally. The outer Try only surrounds
        ' that block.
        Try
            Dim Result As Boolean = False
            Using sqlcon As New SqlConnection(MOSXMAAcsWACS)

                Try
                    ' Opened explicitly because ExecuteScalar, unlike Fill, needs an open
                    ' connection.
                    sqlcon.Open()

                    ' The command is built after Open here, the reverse of the order in the
                    ' Fill-based methods. ExecuteScalar only needs the connection to be open by
                    ' the time it runs.
                    Using sqlcomm As New SqlCommand("prs_aipsSerialsBoundByUserIDExists", sqlcon)

                        sqlcomm.CommandType = System.Data.CommandType.StoredProcedure
                        ' The SqlParameter(name, value) constructor infers the type from the
                        ' value, as AddWithValue does. A String goes out as NVarChar, and a
                        ' Nothing value is sent as not supplied.
                        sqlcomm.Parameters.Add(New SqlParameter("@BoundByUserID", BoundByUserID))

                        ' ExecuteScalar gives Nothing when the procedure returns no row, and
                        ' Convert.ToInt32 turns Nothing into 0, so an empty result reads as False.
                        ' A NULL in the first column arrives as DBNull instead. Convert.ToInt32
                        ' rejects DBNull with InvalidCastException, which the handler below wraps.
                        Dim ValidityStatus As Integer = Convert.ToInt32(sqlcomm.ExecuteScalar())
                        ' Only exactly 1 yields True. 0, 2 or any other integer yields False.
                        If ValidityStatus = 1 Then
                            ' A bit column that is set arrives as True, Convert.ToInt32(True)
                            ' gives 1, and this branch runs. A decimal 1.0 also converts to 1. A
                            ' value of 1.5 rounds to 2 and yields False.
                            Result = True
                        Else
                            Result = False
                        End If
                    End Using
                Catch ex As Exception
                    ' Every failure inside this block leaves the method as ApplicationException,
                    ' with the original in InnerException. That includes SqlException, so a caller
                    ' catching SqlException will not catch errors raised here.
                    Throw New ApplicationException("An error occurred while checking BoundByUserID", ex)
                Finally
                    ' Runs whether the check succeeded or threw, before the wrapped exception
                    ' leaves the block. The Using on sqlcon then disposes the already closed
                    ' connection.
                    sqlcon.Close()
                End Try
            End Using

            ' Reached only when the inner Try completed, so Result holds the value set by one of
            ' the two branches above.
            Return Result
        Catch ex As SqlException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Sends Serial, Email and Phone to the procedure named after this method,
    ''' prs_aipsSerialsCommandsSEP, and returns its result sets. The name is unqualified. The
    ''' command has no transaction and keeps the 30-second default timeout.
    ''' </summary>
    Function prs_aipsSerialsCommandsSEP(ByVal Serial As String, ByVal Email As String, ByVal Phone As String) As DataSet
        Try
            ' The procedure name is read from this method's name, so the method and the procedure
            ' must keep the same name.
            Dim Proc As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            ' No client transaction is opened. If the procedure changes data, those changes are
            ' committed on the server as it runs.
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)

                Using SqlComm As New SqlCommand(Proc, SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Serial", Serial)
                        .Parameters.AddWithValue("@Email", Email)
                        .Parameters.AddWithValue("@Phone", Phone)
                    End With

                    Using SqlDA As New SqlDataAdapter(SqlComm)

                        Using ds As New DataSet

                            SqlDA.Fill(ds)
                            Return ds

                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Compare prs_aipsSerialsBoundByUserIDExists, which takes the same single value but calls a
    ''' different procedure, returns a Boolean and wraps every error in ApplicationException. This
    ''' method returns the rows and lets SqlException through unchanged.
    ''' </summary>
    Function prs_aipsBoundByUserIDIfExists(ByVal BoundByUserID As String) As DataSet
        Try
            ' The procedure name is read from this method's name, so the method and the procedure
            ' must keep the same name.
            Dim Proc As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)

                Using SqlComm As New SqlCommand(Proc, SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        ' Unlike prs_aipsGetSerialFromUserID, no ToString is called. A Nothing
                        ' BoundByUserID reaches the server as an unsupplied value instead of
                        ' throwing here.
                        .Parameters.AddWithValue("@BoundByUserID", BoundByUserID)
                    End With

                    Using SqlDA As New SqlDataAdapter(SqlComm)

                        Using ds As New DataSet

                            SqlDA.Fill(ds)
                            Return ds

                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Stores a location address for one serial in its own transaction and returns Nothing on
    ''' success. The address text is sent unchanged, so line breaks or commas inside it reach the
    ''' procedure as part of one value.
    ''' </summary>
    Function prs_aipsSerialsLocAddressUpd(ByVal PK_aipsSerials As String, ByVal LocAddress As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsLocAddressUpd]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            .Parameters.AddWithValue("@LocAddress", LocAddress)

                            ' As elsewhere, the affected-row count is discarded. An unknown
                            ' PK_aipsSerials is reported only if the procedure raises an error for
                            ' it.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' IsBlock is sent as bit. The return value is Nothing on success.
    ''' </summary>
    Function prs_aipsSerialsBlock(ByVal PK_aipsSerials As String, ByVal IsBlock As Boolean) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsBlock]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                            ' The same procedure receives both states. This method does not treat
                            ' True and False differently beyond sending 1 or 0.
                            .Parameters.AddWithValue("@IsBlock", IsBlock)

                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Returns full rows for one serial key through prs_aipsCustomerMySerialInfoFullByPK. Unlike
    ''' prs_aipsCustomerMySerialInfo, it uses Fill. A Nothing key is sent as unsupplied rather than
    ''' throwing, and an empty result comes back as a DataSet rather than as a
    ''' NullReferenceException.
    ''' </summary>
    Function prs_aipsCustomerMySerialInfoFullByPK(ByVal PK_aipsSerials As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsCustomerMySerialInfoFullByPK", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text. NULL gives an empty string, and no row
    ''' throws NullReferenceException from the ToString call.
    ''' </summary>
    Function prs_aipsCustomerMySerialInfoFullByPKShare(ByVal PK_aipsSerials As String) As String
        Dim Rst As String
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Dim SqlComm As New SqlCommand("prs_aipsCustomerMySerialInfoFullByPKShare", SqlConn)
                With SqlComm
                    .CommandType = CommandType.StoredProcedure
                    ' ToString throws NullReferenceException for a Nothing argument before the
                    ' call is made.
                    .Parameters.AddWithValue("@PK_aipsSerials", PK_aipsSerials.ToString)
                    ' Opened after the parameter is built, so the NullReferenceException for a
                    ' Nothing argument is raised while the connection is still closed.
                    SqlConn.Open()
                    ' Only the first column of the first row is kept. Any other rows or result
                    ' sets from the procedure are dropped.
                    Rst = .ExecuteScalar.ToString
                    SqlConn.Close()
                End With
            End Using
        Catch ex As SqlException
            Throw
        End Try
        Return Rst
    End Function

    ''' <summary>
    ''' Returns rows for one key from prs_aipsAdminMyServerInfoFullByPK. The key is text. If the
    ''' procedure declares it as uniqueidentifier, a malformed string fails on the server with a
    ''' SqlException.
    ''' </summary>
    Function prs_aipsAdminMyServerInfoFullByPK(ByVal PK_aipsSerialsActiveServers As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsAdminMyServerInfoFullByPK", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@PK_aipsSerialsActiveServers", PK_aipsSerialsActiveServers)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as prs_aipsAdminMyServerInfoFullByPK, keyed by PK_aipsSerialsActiveUsers and
    ''' calling prs_aipsAdminMyUserInfoFullByPK.
    ''' </summary>
    Function prs_aipsAdminMyUserInfoFullByPK(ByVal PK_aipsSerialsActiveUsers As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsAdminMyUserInfoFullByPK", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@PK_aipsSerialsActiveUsers", PK_aipsSerialsActiveUsers)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends MxP, MxPP and PlanName, three of the four values prs_aipsCustomerMyPlanInfo takes. No
    ''' ToString is called on them, so a Nothing value is sent as unsupplied instead of throwing.
    ''' The rows come back as a DataSet rather than as one scalar.
    ''' </summary>
    Function prs_aipsSelectForProviderProductPlan(ByVal MxP As String, ByVal MxPP As String, ByVal PlanName As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSelectForProviderProductPlan", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@MxP", MxP)
                        .Parameters.AddWithValue("@MxPP", MxPP)
                        .Parameters.AddWithValue("@PlanName", PlanName)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Records online status for one serial in its own transaction and returns Nothing on success.
    ''' It takes the same single Serial value as prs_aipsSerialsOnlineStatusDel. This class does not
    ''' track which of the two ran last.
    ''' </summary>
    Function prs_aipsSerialsOnlineStatusIns(ByVal Serial As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsOnlineStatusIns]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Serial", Serial)

                            ' A repeated call for the same serial behaves however the procedure
                            ' decides. An error it raises rolls back and surfaces as SqlException.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

    ''' <summary>
    ''' Counterpart to prs_aipsSerialsOnlineStatusIns. It takes the same Serial value and returns
    ''' Nothing on success.
    ''' </summary>
    Function prs_aipsSerialsOnlineStatusDel(ByVal Serial As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsSerialsOnlineStatusDel]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.AddWithValue("@Serial", Serial)

                            ' The affected-row count is not read. For a serial that has no status
                            ' to remove, the call returns the same as a real removal, unless the
                            ' procedure raises an error.
                            SqlComm.ExecuteNonQuery()
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function
    ''' <summary>
    ''' Despite the Upd name, this runs through Fill with no client transaction. Whatever the
    ''' procedure changes is kept under the server's own commit rules. The rows it selects come back
    ''' in the DataSet.
    ''' </summary>
    Function prs_aipsSerialsActivatedUpd(ByVal AG As String, ByVal A As String, ByVal S As String, ByVal ID As String, ByVal IDT As String, ByVal PC As String,
                                     ByVal US As String, ByVal SYSFAM As String, ByVal SYSMFR As String, ByVal SYSPRO As String, ByVal SYSSKU As String, ByVal SYSVER As String,
                                     ByVal OSF As String, ByVal OSP As String, ByVal OSV As String, ByVal LCDN As String, ByVal Latitude As Double,
                                     ByVal Longitude As Double, ByVal Altitude As Double, ByVal LocAddress As String, ByVal LocAddressUserName As String,
                                     ByVal LocAddressUserPhone As String, ByVal LocType As String) As DataSet
        ' Sends all 23 values in one call. The three Double arguments always carry a number: a
        ' caller who passes Nothing for Latitude gets 0.0, which is sent as 0. Any of the 20
        ' String arguments left Nothing is sent as unsupplied.
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsActivatedUpd", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@AG", AG)
                        .Parameters.AddWithValue("@A", A)
                        .Parameters.AddWithValue("@S", S)
                        .Parameters.AddWithValue("@ID", ID)
                        .Parameters.AddWithValue("@IDT", IDT)
                        .Parameters.AddWithValue("@PC", PC)
                        .Parameters.AddWithValue("@US", US)
                        .Parameters.AddWithValue("@SYSFAM", SYSFAM)
                        .Parameters.AddWithValue("@SYSMFR", SYSMFR)
                        .Parameters.AddWithValue("@SYSPRO", SYSPRO)
                        .Parameters.AddWithValue("@SYSSKU", SYSSKU)
                        .Parameters.AddWithValue("@SYSVER", SYSVER)
                        .Parameters.AddWithValue("@OSF", OSF)
                        .Parameters.AddWithValue("@OSP", OSP)
                        .Parameters.AddWithValue("@OSV", OSV)
                        .Parameters.AddWithValue("@LCDN", LCDN)
                        ' Latitude, Longitude and Altitude are Double and are sent as SQL float.
                        .Parameters.AddWithValue("@Latitude", Latitude)
                        .Parameters.AddWithValue("@Longitude", Longitude)
                        ' Altitude follows the same rule. SQL float is double precision, so the
                        ' three values arrive without loss unless the procedure declares a
                        ' narrower type.
                        .Parameters.AddWithValue("@Altitude", Altitude)
                        .Parameters.AddWithValue("@LocAddress", LocAddress)
                        .Parameters.AddWithValue("@LocAddressUserName", LocAddressUserName)
                        .Parameters.AddWithValue("@LocAddressUserPhone", LocAddressUserPhone)
                        .Parameters.AddWithValue("@LocType", LocType)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            ' With no client transaction, SQL Server's autocommit mode commits
                            ' each statement as it finishes, unless the procedure opens its own
                            ' transaction. An error partway through can leave earlier statements'
                            ' changes in place while this method throws.
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same parameter list as prs_aipsSerialsActivatedUpd; only the procedure name differs.
    ''' </summary>
    Function prs_aipsSerialsActivatedUpd2(ByVal AG As String, ByVal A As String, ByVal S As String, ByVal ID As String, ByVal IDT As String, ByVal PC As String,
                                     ByVal US As String, ByVal SYSFAM As String, ByVal SYSMFR As String, ByVal SYSPRO As String, ByVal SYSSKU As String, ByVal SYSVER As String,
                                     ByVal OSF As String, ByVal OSP As String, ByVal OSV As String, ByVal LCDN As String, ByVal Latitude As Double,
                                     ByVal Longitude As Double, ByVal Altitude As Double, ByVal LocAddress As String, ByVal LocAddressUserName As String,
                                     ByVal LocAddressUserPhone As String, ByVal LocType As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                ' Only this literal differs from prs_aipsSerialsActivatedUpd. The two parameter
                ' lists are written out separately, so a parameter added to either procedure has
                ' to be added by hand to the method that calls it.
                Using SqlComm As New SqlCommand("prs_aipsSerialsActivatedUpd2", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@AG", AG)
                        .Parameters.AddWithValue("@A", A)
                        .Parameters.AddWithValue("@S", S)
                        .Parameters.AddWithValue("@ID", ID)
                        .Parameters.AddWithValue("@IDT", IDT)
                        .Parameters.AddWithValue("@PC", PC)
                        .Parameters.AddWithValue("@US", US)
                        .Parameters.AddWithValue("@SYSFAM", SYSFAM)
                        .Parameters.AddWithValue("@SYSMFR", SYSMFR)
                        .Parameters.AddWithValue("@SYSPRO", SYSPRO)
                        .Parameters.AddWithValue("@SYSSKU", SYSSKU)
                        .Parameters.AddWithValue("@SYSVER", SYSVER)
                        .Parameters.AddWithValue("@OSF", OSF)
                        .Parameters.AddWithValue("@OSP", OSP)
                        .Parameters.AddWithValue("@OSV", OSV)
                        .Parameters.AddWithValue("@LCDN", LCDN)
                        .Parameters.AddWithValue("@Latitude", Latitude)
                        .Parameters.AddWithValue("@Longitude", Longitude)
                        .Parameters.AddWithValue("@Altitude", Altitude)
                        .Parameters.AddWithValue("@LocAddress", LocAddress)
                        .Parameters.AddWithValue("@LocAddressUserName", LocAddressUserName)
                        .Parameters.AddWithValue("@LocAddressUserPhone", LocAddressUserPhone)
                        .Parameters.AddWithValue("@LocType", LocType)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Runs through Fill without a client transaction, like the other DataSet methods. The
    ''' procedure's result set is what comes back.
    ''' </summary>
    Function prs_aipsSerialsActiveUsersUpdateProfile(ByVal MxAU As String, ByVal MxAU_Name As String, ByVal sauPassword As String, ByVal sauPhone As String, ByVal sauEmail As String, ByVal DOB As Date, ByVal Gender As String) As DataSet
        ' The six String arguments follow the usual rule, but DOB is a Date and can never be
        ' Nothing. A caller who passes Nothing sends Date.MinValue, the first day of year 1. That
        ' value falls below SQL datetime's range and fails as described at @DOB.
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsActiveUsersUpdateProfile", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@MxAU", MxAU)
                        .Parameters.AddWithValue("@MxAU_Name", MxAU_Name)
                        ' The password is passed on untouched, as in the login methods. This code
                        ' does not transform or compare it.
                        .Parameters.AddWithValue("@sauPassword", sauPassword)
                        .Parameters.AddWithValue("@sauPhone", sauPhone)
                        .Parameters.AddWithValue("@sauEmail", sauEmail)
                        ' DOB is inferred as SQL datetime. A value below that range, such as
                        ' Date.MinValue, raises SqlTypeException, which the SqlException handler
                        ' does not catch.
                        .Parameters.AddWithValue("@DOB", DOB)
                        .Parameters.AddWithValue("@Gender", Gender)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    Function prs_aipsCaptureSMSInsert(ByVal SMSBody As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsCaptureSMSInsert]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.Add("@PK_aipsCaptureSMS", SqlDbType.UniqueIdentifier).Direction = ParameterDirection.Output
                            .Parameters.AddWithValue("@SMSBody", SMSBody)

                            SqlComm.ExecuteNonQuery()
                            ' Must come after ExecuteNonQuery, because output values exist only
                            ' once the call has finished.
                            ErrDesc = SqlComm.Parameters("@PK_aipsCaptureSMS").Value.ToString()
                            ' Commit comes after the key is read. A failed Commit throws, so no
                            ' key is returned for a body that was not stored.
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function


    ''' <summary>
    ''' Sends seven text values to prs_aipsSerialsActiveServers. The first five, Provider, Product,
    ''' AG, S and K, are the same set prs_aipsSerialsInformation sends, and MxM and MxPP are added.
    ''' The rows come back as a DataSet, with no client transaction.
    ''' </summary>
    Function prs_aipsSerialsActiveServers(ByVal Provider As String, ByVal Product As String, ByVal AG As String, ByVal S As String, ByVal K As String, ByVal MxM As String, ByVal MxPP As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsActiveServers", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Provider", Provider)
                        .Parameters.AddWithValue("@Product", Product)
                        .Parameters.AddWithValue("@AG", AG)
                        .Parameters.AddWithValue("@S", S)
                        .Parameters.AddWithValue("@K", K)
                        .Parameters.AddWithValue("@MxM", MxM)
                        .Parameters.AddWithValue("@MxPP", MxPP)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns what prs_aipsMobilesLinksSelect selects for one user ID. No ToString is called, so a
    ''' Nothing ID is sent as unsupplied rather than throwing as it would in
    ''' prs_aipsGetSerialFromUserID.
    ''' </summary>
    Function prs_aipsMobilesLinksSelect(ByVal BoundByUserID As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsMobilesLinksSelect", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@BoundByUserID", BoundByUserID)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' sauCustomisation is sent as bit. The other eight values are sent as text.
    ''' </summary>
    Function prs_aipsSerialsActiveFeatures(ByVal sauCustomisation As Boolean, ByVal ConnectPro As String, ByVal MxPP As String, ByVal SPN As String, ByVal PlanName As String, ByVal MxAU_Category As String, ByVal SerialClient As String, ByVal Culture_WithoutSign As String, ByVal OptionalCommands As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsActiveFeatures", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        ' A Boolean argument cannot be Nothing. A caller who passes Nothing sends
                        ' False, that is 0.
                        .Parameters.AddWithValue("@sauCustomisation", sauCustomisation)
                        .Parameters.AddWithValue("@ConnectPro", ConnectPro)
                        .Parameters.AddWithValue("@MxPP", MxPP)
                        .Parameters.AddWithValue("@SPN", SPN)
                        .Parameters.AddWithValue("@PlanName", PlanName)
                        .Parameters.AddWithValue("@MxAU_Category", MxAU_Category)
                        .Parameters.AddWithValue("@SerialClient", SerialClient)
                        .Parameters.AddWithValue("@Culture_WithoutSign", Culture_WithoutSign)
                        ' OptionalCommands is passed through as one text value. It is not split or
                        ' parsed here, so any structure inside it is interpreted only by the
                        ' procedure.
                        .Parameters.AddWithValue("@OptionalCommands", OptionalCommands)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Takes the same four values as prs_aipsCustomerMyPlanInfo but returns full result sets. No
    ''' ToString is called, so a Nothing argument is sent as unsupplied rather than throwing
    ''' NullReferenceException.
    ''' </summary>
    Function prs_aipsSerialsActiveModules(ByVal MxP As String, ByVal MxPP As String, ByVal SPN As String, ByVal PlanName As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsActiveModules", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@MxP", MxP)
                        .Parameters.AddWithValue("@MxPP", MxPP)
                        .Parameters.AddWithValue("@SPN", SPN)
                        .Parameters.AddWithValue("@PlanName", PlanName)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends AG, S and K, the last three of the values prs_aipsSerialsInformation sends, and
    ''' returns the rows prs_aipsSerialsLicense selects. All three are text and are sent unchanged.
    ''' </summary>
    Function prs_aipsSerialsLicense(ByVal AG As String, ByVal S As String, ByVal K As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsLicense", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@AG", AG)
                        .Parameters.AddWithValue("@S", S)
                        .Parameters.AddWithValue("@K", K)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes only S, like prs_aipsSerialsSelectBySerial and prs_aipsSerialsInformation_guru. Each
    ''' of these calls a different procedure, so sharing the parameter name does not make their
    ''' results interchangeable.
    ''' </summary>
    Function prs_aipsSerialsLicenseQR1(ByVal S As String) As DataSet
        Try
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                Using SqlComm As New SqlCommand("prs_aipsSerialsLicenseQR1", SqlConn)
                    With SqlComm
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@S", S)
                    End With
                    Using SqlDA As New SqlDataAdapter(SqlComm)
                        Using ds As New DataSet
                            SqlDA.Fill(ds)
                            Return ds
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As SqlException
            Throw
        End Try
    End Function

    Function prs_aipsUninstallTrack(ByVal Reason As String, ByVal Description As String, ByVal ProductName As String, ByVal ProductCode As String, ByVal ProductID As String, ByVal ProductVersion As String, ByVal ComputerName As String, ByVal UserName As String, ByVal ProductLanguage As String) As String
        Dim ErrDesc As String

        Try
            Dim Proc As String = "[dbo].[prs_aipsUninstallTrack]"
            Using SqlConn As New SqlConnection(MOSXMAAcsWACS)
                SqlConn.Open()

                Using SqlTran As SqlTransaction = SqlConn.BeginTransaction
                    Using SqlComm As New SqlCommand(Proc, SqlConn, SqlTran)
                        With SqlComm
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 0
                            .Parameters.Add("@PK_aipsUninstallTrack", SqlDbType.UniqueIdentifier).Direction = ParameterDirection.Output
                            .Parameters.AddWithValue("@Reason", Reason)
                            .Parameters.AddWithValue("@Description", Description)
                            .Parameters.AddWithValue("@ProductName", ProductName)
                            .Parameters.AddWithValue("@ProductCode", ProductCode)
                            .Parameters.AddWithValue("@ProductID ", ProductID)
                            .Parameters.AddWithValue("@ProductVersion", ProductVersion)
                            .Parameters.AddWithValue("@ComputerName", ComputerName)
                            .Parameters.AddWithValue("@UserName", UserName)
                            .Parameters.AddWithValue("@ProductLanguage", ProductLanguage)

                            ' Whether an unsupplied value fails the call depends on the
                            ' procedure's defaults. Either way, a failure rolls back before
                            ' anything is returned.
                            SqlComm.ExecuteNonQuery()
                            ' Read after the call and before Commit, as in the other methods with
                            ' output keys.
                            ErrDesc = SqlComm.Parameters("@PK_aipsUninstallTrack").Value.ToString()

                            ' Commit comes after the key is read, as in prs_aipsCaptureSMSInsert,
                            ' so a returned key always belongs to a committed insert.
                            SqlTran.Commit()
                            SqlConn.Close()
                        End With
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            Throw ex
        End Try

        Return ErrDesc
    End Function

End Class
