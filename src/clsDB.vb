'データベース操作
'  OpenDB(False) : 本体データベース (Data.mdb)
'  OpenDB(True)  : メールデータベース (Mail.mdb: アカウント、メールフォルダ、テンプレート、署名)
Public Module clsDB

    ''' <summary>
    ''' Table that LogWrite inserts into. The name is concatenated into the INSERT text, so it must
    ''' be a plain table name that is valid in Jet SQL.
    ''' </summary>
    Private Const LOG_TABLE As String = "送信ログ"

    'データベース接続
    Public Function OpenDB(ByVal blnMail As Boolean) As OleDbConnection
        ' Builds a Jet 4.0 OLE DB connection string for a file in the executable's folder. True
        ' picks Mail.mdb and False picks Data.mdb. IIf returns Object, so ToString turns the
        ' chosen file name back into text.
        Dim Cn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _
                                      Application.StartupPath & IIf(blnMail, "\Mail.mdb", "\Data.mdb").ToString)
        ' The connection comes back already open. The caller owns it and must hand it to CloseDB,
        ' as LogWrite does in its Finally.
        Cn.Open()
        Return Cn
    End Function

    'データベース切断
    Public Sub CloseDB(ByVal Cn As OleDbConnection)
        ' Close comes before Dispose. The connection object must not be used after this call.
        Cn.Close()
        Cn.Dispose()
    End Sub

    'テーブル取得 (strTable には WHERE / ORDER BY / JOIN を含めてよい)
    Public Function GetData(ByVal Cn As OleDbConnection, ByVal strTable As String, Optional ByVal strField As String = "*") As DataTable
        ' strTable goes straight after FROM, so it can carry WHERE or JOIN text. For example,
        ' "T_取扱物件 WHERE 物件番号=1" gives "SELECT * FROM T_取扱物件 WHERE 物件番号=1". No parameters are
        ' passed in this path.
        Return GetDataFromSql(Cn, "SELECT " & strField & " FROM " & strTable)
    End Function

    'テーブル取得 (項目, テーブル, 条件)
    Public Function GetData(ByVal Cn As OleDbConnection, ByVal strField As String, ByVal strTable As String, ByVal strWhere As String) As DataTable
        ' strWhere is appended after one space, so it can begin with JOIN clauses as well as
        ' WHERE.
        Return GetDataFromSql(Cn, "SELECT " & strField & " FROM " & strTable & " " & strWhere)
    End Function

    'SQL から取得 (Values は ? の順に渡すパラメータ)
    Public Function GetDataFromSql(ByVal Cn As OleDbConnection, ByVal strSql As String, ByVal ParamArray Values() As Object) As DataTable
        Dim Dt As New DataTable
        Using Cmd As OleDbCommand = MakeCommand(Cn, strSql, Values)
            Using Da As New OleDbDataAdapter(Cmd)
                ' Fill loads every result row. A query with no matches still gives the table its
                ' columns but no rows, and callers test for that by row count.
                Da.Fill(Dt)
            End Using
        End Using
        Return Dt
    End Function

    '更新 (実行できたら True、失敗は例外で返す)
    Public Function UpdateData(ByVal Cn As OleDbConnection, ByVal strSql As String, ByVal ParamArray Values() As Object) As Boolean
        Using Cmd As OleDbCommand = MakeCommand(Cn, strSql, Values)
            Cmd.ExecuteNonQuery()
        End Using
        ' The result is True whenever this line is reached. Any failure throws from
        ' ExecuteNonQuery before the return, so False is never returned.
        Return True
    End Function

    Private Function MakeCommand(ByVal Cn As OleDbConnection, ByVal strSql As String, ByVal Values() As Object) As OleDbCommand
        Dim Cmd As OleDbCommand = Cn.CreateCommand
        Cmd.CommandType = CommandType.Text
        Cmd.CommandText = strSql
        ' OLE DB text commands use positional "?" markers. The name given here is ignored, so
        ' Values must be in the same order as the markers in strSql.
        For Each Value As Object In Values
            Cmd.Parameters.AddWithValue("?", Value)
        Next
        Return Cmd
    End Function

    'ログ書き込み (名前, 日時, 内容)
    Public Sub LogWrite(ByVal strName As String, ByVal strLog As String)
        Dim Cn As OleDbConnection = OpenDB(False)
        Try
            ' The timestamp is stored as formatted text (yyyy/MM/dd HH:mm:ss), not as a date
            ' value. Name, time and message go in as three positional parameters.
            UpdateData(Cn, "INSERT INTO " & LOG_TABLE & " (名前, 日時, 内容) VALUES (?, ?, ?)", strName, Format(Now, "yyyy/MM/dd HH:mm:ss"), strLog)
        Finally
            CloseDB(Cn)
        End Try
    End Sub

End Module
