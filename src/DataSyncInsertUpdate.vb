' Runs the class's prepared command on its shared SQL connection, opening the connection if it is
' closed and closing it afterwards, and returns whether any rows were affected.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Threading.Tasks
Imports modMOSXMAA

Partial Public Class DataSyncInsertUpdate
    Inherits MLClassInherit


    Public Async Function ExecUpdates() As Task(Of Boolean)
        Dim vUpdated As Boolean
        Try
            If DebugMode And My.Computer.Keyboard.ShiftKeyDown Then CheckParamExists()
            If _SqlConnection.State = ConnectionState.Closed Then
                Await _SqlConnection.OpenAsync
            End If
            Dim v = Await Cmd.ExecuteNonQueryAsync
            ' A statement that affects no rows returns 0, and one that reports no row count
            ' returns -1; both give False.
            vUpdated = (v > 0)
        Catch ex As SqlException
            Throw ex
        Finally
            ' This also runs when the command throws.
            If _SqlConnection.State = ConnectionState.Open Then _SqlConnection.Close()
        End Try

        Return vUpdated
    End Function

End Class
