Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' Base of the data classes such as DataSyncInsertUpdate: one connection and one command on it,
''' which the caller fills with its statement and parameters before running it.
''' </summary>
Public Class MLClassInherit

    Protected _SqlConnection As SqlConnection

    ''' <summary>
    ''' The command on the connection; setting ConnectionString makes a new, empty one.
    ''' </summary>
    Public Property Cmd As SqlCommand

    ''' <summary>
    ''' Setting it makes the connection (closed) and a command on it.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return _SqlConnection?.ConnectionString
        End Get
        Set(value As String)
            _SqlConnection = New SqlConnection(value)
            Cmd = _SqlConnection.CreateCommand()
        End Set
    End Property

    ''' <summary>
    ''' Reports on the debug output each @name in Cmd.CommandText that Cmd.Parameters lacks, and
    ''' returns them.
    ''' </summary>
    Public Function CheckParamExists() As List(Of String)
        Dim missing As New List(Of String)
        For Each m As Match In Regex.Matches(Cmd.CommandText, "(?<!@)@\w+")
            If Not Cmd.Parameters.Contains(m.Value) AndAlso Not missing.Contains(m.Value) Then
                missing.Add(m.Value)
                Debug.WriteLine("Parameter missing: " & m.Value)
            End If
        Next
        Return missing
    End Function

End Class
