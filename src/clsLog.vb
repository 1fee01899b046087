Imports System.IO
Imports System.Text


'ログクラス
Public Class clsLog
    Implements IDisposable

#Region "変数定義"
    ''' <summary>
    ''' File name relative to the executable's folder.
    ''' </summary>
    Private LogFile As String                           'ログファイル名(定数)
    ''' <summary>
    ''' In-memory copy of the log file; WriteLog builds the next contents from this, not from the
    ''' file.
    ''' </summary>
    Public LogText As String                            'ログデータ
#End Region

#Region "LogFile操作"
    ''' <summary>
    ''' ログ生成操作呼び出し
    ''' </summary>
    ''' <param name="FileName">ファイル複数(複数の場合文字列結合で渡すこと)</param>
    ''' <param name="Delete">起動時の初期化処理[True or False(省略可能)]</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FileName As String, Optional ByVal Delete As Boolean = False)
        ' Creates the file if it is missing, or recreates it empty when Delete is True, then loads
        ' it into LogText. Any exception is swallowed; if the file could not be read, LogText
        ' stays Nothing, which WriteLog takes as an empty log.
        Try
            'パラメータ指定
            Me.LogFile = FileName

            'ファイルの存在確認
            If LogFileExists() = False Then
                'ファイル生成
                LogFileCreate()
            Else
                'ファイル初期化
                If Delete = True Then

                    'Log初期化
                    LogFileDelete()
                    'Log再生成
                    LogFileCreate()
                End If
            End If
            'ファイル読み込み
            LogFileRead()

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' ログ書き込み
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteLog(ByVal strLog As String)
        Dim strTemp As String
        Dim strWrite As String
        Dim LogArray() As String
        Dim intFor As Integer

        strTemp = Me.LogText

        ' The newest entry goes first and the text is capped: with 1000 or more pieces, only the
        ' first 999 lines are kept behind the new entry and the oldest are dropped.
        LogArray = Split(strTemp, vbCrLf)
        If LogArray.Length >= 1000 Then
            strWrite = strLog & vbCrLf
            For intFor = 0 To 998
                strWrite = strWrite & LogArray(intFor) & vbCrLf
            Next

        Else
            strWrite = strLog & vbCrLf & Me.LogText
        End If

        ' The timestamp uses the current culture's format and lands only on the new entry, because
        ' that entry is at the front.
        strWrite = Now & " " & strWrite
        ' Rewrites the whole file on each call rather than appending.
        LogFileWrite(strWrite)

        'ログ読み込み
        Me.LogText = strWrite

    End Sub

    'ログファイル存在確認
    Private Function LogFileExists() As Boolean
        Return File.Exists(System.Windows.Forms.Application.StartupPath & "\" & Me.LogFile)

    End Function

    'ログファイル生成
    Private Function LogFileCreate() As Boolean
        Dim fsLog As System.IO.FileStream
        LogFileCreate = True
        Try
            ' File.Create truncates an existing file; the stream is closed at once so later
            ' readers and writers can open it.
            fsLog = File.Create(System.Windows.Forms.Application.StartupPath & "\" & Me.LogFile)
            If Not fsLog Is Nothing Then
                fsLog.Close()
                fsLog.Dispose()
            End If
        Catch
            LogFileCreate = False
        End Try

    End Function

    'ログファイル読み込み
    Private Function LogFileRead() As Boolean
        Dim sr As StreamReader

        Try
            ' Shift_JIS is used for reading, writing and WriteResult alike; changing one without
            ' the others garbles existing entries.
            sr = New StreamReader(System.Windows.Forms.Application.StartupPath & "\" & Me.LogFile, System.Text.Encoding.GetEncoding("shift_jis"))
            Try
                Me.LogText = sr.ReadToEnd()
            Catch ex As Exception
                Return False
            Finally
                If Not sr Is Nothing Then
                    sr.Close()
                    sr.Dispose()
                End If
            End Try
            Return True

        Catch
            Return False
        Finally

        End Try

    End Function

    'ログファイル書き込み
    Private Function LogFileWrite(ByVal strWrite As String) As Boolean
        Dim sw As StreamWriter

        LogFileWrite = True

        Try
            'Append：追記判定
            sw = New StreamWriter(System.Windows.Forms.Application.StartupPath & "\" & Me.LogFile, False, System.Text.Encoding.GetEncoding("shift_jis"))
            Try
                sw.Write(strWrite)
            Catch ex As Exception
                LogFileWrite = False
            Finally
                If Not sw Is Nothing Then
                    sw.Close()
                    sw.Dispose()
                End If
            End Try
        Catch ex As Exception
            LogFileWrite = False
        End Try
    End Function

    'リザルトログ用
    'WriteResult(strResult)のみで呼び出し
    'Addオプションが省略形に書き込み行を追加(暫定)
    Public Function WriteResult(ByVal strWrite As String, Optional ByVal ClockingOn As Boolean = True) As Boolean
        ' Appends oldest-first with no size cap, unlike WriteLog. Use a separate instance and file
        ' for results, because WriteLog on the same file rewrites it from LogText and would drop
        ' appended result lines.
        Dim sw As StreamWriter
        WriteResult = True
        Try
            'Append：追記判定
            sw = New StreamWriter(System.Windows.Forms.Application.StartupPath & "\" & Me.LogFile, True, System.Text.Encoding.GetEncoding("shift_jis"))
            Try
                If ClockingOn Then
                    sw.Write(Now & " " & strWrite & vbCrLf)
                Else
                    sw.Write(strWrite & vbCrLf)
                End If
            Catch ex As Exception
                WriteResult = False
            Finally
                If Not sw Is Nothing Then
                    sw.Close()
                    sw.Dispose()
                End If
            End Try
        Catch ex As Exception
            WriteResult = False
        End Try

    End Function

    '内容ファイルの初期化(リザルトは対象外)
    Private Sub LogFileDelete()
        'ファイルを削除する
        Try
            ' A failed delete shows a message box, and the constructor then recreates the file
            ' anyway.
            System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "\" & Me.LogFile)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("ログ", "ログ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
#End Region

#Region " リソースの破棄を検知する "

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検知するには

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは Visual Basic によって正しく実装されたり Dispose パターン(後述)を実装です。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードをこのメソッドの 
        ' Dispose(ByVal disposing As Boolean) に入力してください。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
