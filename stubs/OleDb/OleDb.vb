' Stand-in for System.Data.OleDb and the Jet (Access) engine behind it, which Mono does not
' implement. It is compiled into AutoSender.exe, where its types take the place of the
' framework's, and hands every statement on to SQLite through Mono.Data.Sqlite: the .mdb file
' named by "Data Source" is an SQLite database file. Of Access SQL it rewrites only what SQLite
' lacks: SELECT TOP n, #date# literals and @@IDENTITY. Only the members AutoSender calls are here.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim source As Match = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase)
            Inner = New SqliteConnection("Data Source=" & source.Groups(1).Value.Replace("\", "/") & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ' OLE DB parameters are positional ("?"): the name is not used.
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly connection As OleDbConnection
        Private inner As SqliteCommand

        Public Property CommandText As String = ""
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Friend Sub New(ByVal connection As OleDbConnection)
            Me.connection = connection
        End Sub

        Friend Function ToSqlite() As SqliteCommand
            If inner IsNot Nothing Then inner.Dispose()
            inner = connection.Inner.CreateCommand()
            inner.CommandText = Rewrite(CommandText)
            For Each value As Object In Parameters.Values
                inner.Parameters.Add(New SqliteParameter() With {.Value = value})
            Next
            Return inner
        End Function

        Private Shared Function Rewrite(ByVal sql As String) As String
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If top.Success Then sql = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
            sql = Regex.Replace(sql, "#(\d{4}/\d{1,2}/\d{1,2}( \d{1,2}:\d{2}:\d{2})?)#", "'$1'")
            Return Regex.Replace(sql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ToSqlite().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return ToSqlite().ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If inner IsNot Nothing Then inner.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits Common.DbDataAdapter

        Public Sub New(ByVal selectCommand As OleDbCommand)
            DirectCast(Me, IDbDataAdapter).SelectCommand = selectCommand.ToSqlite()
        End Sub
    End Class

End Namespace
