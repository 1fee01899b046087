'送信状況画面: 顧客の進捗、送信中の顧客名、メール1通の進捗、キャンセル
Public Class frmProgress
    Inherits Form

    Private WithEvents MailCreate As clsMailCreate
    ''' <summary>
    ''' WorkerSupportsCancellation must be True, because BackgroundWorker.CancelAsync throws
    ''' InvalidOperationException when cancellation is not supported.
    ''' </summary>
    Private WithEvents Worker As New BackgroundWorker With {.WorkerSupportsCancellation = True}
    Private ReadOnly CustBar As New ProgressBar With {.Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(360, 20)}
    Private ReadOnly CustLabel As New Label With {.Location = New Drawing.Point(12, 40), .Size = New Drawing.Size(360, 20)}
    Private ReadOnly MailBar As New ProgressBar With {.Location = New Drawing.Point(12, 64), .Size = New Drawing.Size(360, 20)}
    Private WithEvents btnCancel As New Button With {.Location = New Drawing.Point(272, 96), .Size = New Drawing.Size(100, 26), .Text = "キャンセル"}

    '送信処理 (StartProc) の結果
    Public Property Result As Boolean

    Public Sub New(ByVal cMailCreate As clsMailCreate)
        MailCreate = cMailCreate
        Text = "自動送信"
        ClientSize = New Drawing.Size(384, 134)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Controls.AddRange(New Control() {CustBar, CustLabel, MailBar, btnCancel})
    End Sub

    ''' <summary>
    ''' The worker starts only once the form is shown, so the window handle already exists when the
    ''' progress handlers below call Invoke from the sending thread.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        Worker.RunWorkerAsync()
    End Sub

    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles Worker.DoWork
        ' This runs on a thread-pool thread. StartProc gets the worker and the event args so it
        ' can read CancellationPending itself. If it throws, Result stays False and
        ' RunWorkerCompleted still runs.
        Result = MailCreate.StartProc(Worker, e)
    End Sub

    Private Sub Worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles Worker.RunWorkerCompleted
        ' Closing the form ends Application.Run in Main, which then reads Result.
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' This only sets CancellationPending. The form stays open until StartProc returns.
        Worker.CancelAsync()
    End Sub

    '以下は送信スレッドから呼ばれるため画面スレッドへ渡す
    Private Sub MailCreate_ProgressZero(ByVal CustCnt As Integer) Handles MailCreate.ProgressZero
        ' Invoke is synchronous, so the sending thread waits until the bar has been redrawn.
        Invoke(Sub() SetBar(CustBar, 0, CustCnt, 0))
    End Sub

    Private Sub MailCreate_ProgressChange(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer) Handles MailCreate.ProgressChange
        Invoke(Sub() SetBar(CustBar, min, max, value))
    End Sub

    Private Sub MailCreate_CustSendChange(ByVal CustName As String) Handles MailCreate.CustSendChange
        Invoke(Sub() CustLabel.Text = CustName)
    End Sub

    Private Sub MailCreate_OneMailProgressZero() Handles MailCreate.OneMailProgressZero
        ' With a maximum and value of 0, the bar shows as empty.
        Invoke(Sub() SetBar(MailBar, 0, 0, 0))
    End Sub

    Private Sub MailCreate_OneMailProgressChange(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer) Handles MailCreate.OneMailProgressChange
        Invoke(Sub() SetBar(MailBar, min, max, value))
    End Sub

    Private Shared Sub SetBar(ByVal Bar As ProgressBar, ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
        Bar.Minimum = min
        Bar.Maximum = max
        ' A value outside Minimum..Maximum throws ArgumentOutOfRangeException, which Invoke passes
        ' back to the sending thread.
        Bar.Value = value
    End Sub

End Class
