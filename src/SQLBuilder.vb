' Stores the pieces of a query in fields and assembles the SELECT text only when it is asked for.
' Each fluent setter overwrites one piece and returns the same instance, so calls can be chained.
' ToTable sends the text, along with the parameters from the latest Where, to
' MSSQLDBHelperE.Table. Also defines a log-entry record and a cache item that pairs a DataTable
' with an expiry time.
Imports System.Data.Common
Imports System.Text

''' <summary>
''' SQL ログエントリ
''' </summary>
Public Class SqlLogEntry
    Public Property Sql As String
    Public Property Params As String
    Public Property DurationMs As Long
    Public Property Timestamp As DateTime
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property IsSlow As Boolean

    Public Overrides Function ToString() As String
        ' Shows only hours, minutes and seconds, so entries from different days look alike, e.g.
        ' "[14:05:09] (12ms) SELECT a FROM t".
        Return $"[{Timestamp:HH:mm:ss}] ({DurationMs}ms) {Sql}"
    End Function
End Class

''' <summary>
''' キャッシュアイテム
''' </summary>
Friend Class CacheItem
    Public Property Data As DataTable
    Public Property Expiry As DateTime
End Class

#Region "SQLBuilder"

''' <summary>
''' SQLBuilder - SQLクエリビルダー
''' </summary>
Public Class SQLBuilder

    ''' <summary>
    ''' Starts as "*" so a builder given only From yields "SELECT * FROM t".
    ''' </summary>
    Private _select As String = "*"
    Private _from As String = ""
    Private _where As String = ""
    Private _orderBy As String = ""
    Private _paramList As New List(Of DbParameter)

    Public Function [Select](cols As String) As SQLBuilder
        _select = cols
        Return Me
    End Function

    Public Function From(tableName As String) As SQLBuilder
        _from = tableName
        Return Me
    End Function

    Public Function Where(condition As String, ParamArray params As DbParameter()) As SQLBuilder
        ' Replaces the earlier condition rather than ANDing with it, so only the last Where call
        ' counts.
        _where = condition
        ' The new condition takes its own parameters in place of the old ones.
        _paramList.Clear()
        If params IsNot Nothing AndAlso params.Length > 0 Then
            _paramList.AddRange(params)
        End If
        Return Me
    End Function

    Public Function OrderBy(col As String) As SQLBuilder
        _orderBy = col
        Return Me
    End Function

    ''' <summary>
    ''' SQL文字列を構築
    ''' </summary>
    Private Function BuildSql() As String
        Dim sql As New StringBuilder()
        ' Select("a").From("t").OrderBy("a") builds "SELECT a FROM t ORDER BY a".
        sql.Append("SELECT ").Append(_select).Append(" FROM ").Append(_from)

        If Not String.IsNullOrEmpty(_where) Then
            sql.Append(" WHERE ").Append(_where)
        End If

        If Not String.IsNullOrEmpty(_orderBy) Then
            sql.Append(" ORDER BY ").Append(_orderBy)
        End If

        Return sql.ToString()
    End Function

    ''' <summary>
    ''' SQL文字列を返す（デバッグ用）
    ''' </summary>
    Public Function ToSqlString() As String
        Return BuildSql()
    End Function

    ''' <summary>
    ''' 実行してDataTable返却
    ''' </summary>
    Public Overloads Function ToTable() As DataTable
        ' Copies the parameters into an array at each call, so the builder can run again.
        Return MSSQLDBHelperE.Table(BuildSql(), _paramList.ToArray())
    End Function

    ''' <summary>
    ''' 実行してDataTable返却（エイリアス）
    ''' </summary>
    Public Function Execute() As DataTable
        Return ToTable()
    End Function

End Class

#End Region
