' Runs a mail send on one background worker while a second worker keeps rewriting a lock file in
' the application folder, and shows progress and status text. Load writes the lock file and starts
' both workers. MailSend.StartProcess does the sending and raises ChangeSendMailResult, which is
' marshalled to the UI thread. When sending ends, a result dialog is shown and the form closes.
' Closing cancels both workers and waits for them, deletes the lock file and disposes everything.
' _isClosing is shared between FormClosing and the send completion handler so the form is not
' closed twice.
Imports System.Text


Public Class frmEachSender

    Public Delegate Sub DeSendMailResult(ByVal result As String)
    Private WithEvents _bgwSend As New System.ComponentModel.BackgroundWorker()
    Private WithEvents _bgwLock As New System.ComponentModel.BackgroundWorker()
    Private WithEvents _send As New MailSend
    ''' <summary>
    ''' Set only when the user confirms aborting from FormClosing. The completion handler then skips
    ''' its own Close.
    ''' </summary>
    Private _isClosing As Boolean

    Private Sub frmEachSender_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These flags must be set before RunWorkerAsync. CancelAsync and ReportProgress throw
        ' InvalidOperationException when the matching flag is False.
        _bgwSend.WorkerSupportsCancellation = True
        _bgwSend.WorkerReportsProgress = True
        _bgwLock.WorkerSupportsCancellation = True


        'プログレスバーに件数を設定
        ProgressBar1.Maximum = SharedMailParameter.GetTotalSendCount
        lblCount.Text = "送信件数:" & SharedMailParameter.GetTotalSendCount & "件"

        ' Writes the lock file once up front, because the lock worker rewrites it only after about
        ' ten seconds.
        CreateLockFile()

        _bgwSend.RunWorkerAsync()
        _bgwLock.RunWorkerAsync()
    End Sub

    Private Sub frmEachSender_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        If (_bgwSend.IsBusy = True) Then
            '送信中
            If (System.Windows.Forms.MessageBox.Show("メール送信処理中です。" & vbCrLf & _
                                                     "送信処理を中止しますか？", "確認", _
                                                     System.Windows.Forms.MessageBoxButtons.OKCancel, _
                                                     System.Windows.Forms.MessageBoxIcon.Question) = _
                    System.Windows.Forms.DialogResult.OK) Then
                'スレッドの終了処理
                _bgwSend.CancelAsync()
                _isClosing = True

                Logger.LogWrite("送信用BackgroundWorker終了処理を実行", Logger.MessageType.Debug, Nothing)
                ' IsBusy clears only when the completion message is handled on the UI thread, so
                ' this wait must pump messages; a plain sleep loop would never end. The completion
                ' handler runs inside it and, with _isClosing set, leaves the closing to this handler.
                While (_bgwSend.IsBusy = True)
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(100)
                End While
            Else
                ' Declining keeps the form open and the send keeps running.
                e.Cancel = True
                Return
            End If
        End If
        If (_bgwLock.IsBusy = True) Then
            '排他ロックファイル更新スレッド
            'スレッドの終了処理
            _bgwLock.CancelAsync()

            Logger.LogWrite("ロック用BackgroundWorker終了処理を実行", Logger.MessageType.Debug, Nothing)
            ' The lock worker checks for cancellation every 100 ms, so this wait is short.
            While (_bgwLock.IsBusy = True)
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End While
        End If

        'ロックファイルの削除
        DeleteLockFile()

        ' Any error while disposing is ignored so that closing always completes.
        Try
            _bgwSend.Dispose()
            _bgwSend = Nothing
            _bgwLock.Dispose()
            _bgwLock = Nothing
            _send.Dispose()
            _send = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Only requests cancellation. The form then closes through _bgwSend_RunWorkerCompleted,
        ' which shows the result first.
        If (_bgwSend.IsBusy = True) Then
            '送信中
            If (System.Windows.Forms.MessageBox.Show("メール送信処理中です。" & vbCrLf & _
                                                     "送信処理を中止しますか？", "確認", _
                                                     System.Windows.Forms.MessageBoxButtons.OKCancel, _
                                                     System.Windows.Forms.MessageBoxIcon.Question) = _
                    System.Windows.Forms.DialogResult.OK) Then
                'スレッドの終了処理
                _bgwSend.CancelAsync()
            Else
                Return
            End If
        End If
    End Sub

    Private Sub ThSendMailResult(ByVal msg As String)
        lblResult.Text = msg
    End Sub

    Private Sub _send_ChangeSendMailResult(ByVal msg As String) Handles _send.ChangeSendMailResult
        Try
            Dim d As New DeSendMailResult(AddressOf ThSendMailResult)
            ' Invoke blocks the sending thread until the label is updated. Any exception from it,
            ' for example when the form handle is already destroyed, is ignored.
            Me.Invoke(d, msg)
        Catch ex As Exception
        End Try


    End Sub

    Private Sub _bgwSend_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _bgwSend.DoWork
        Try
            '送信開始
            'True:正常終了 、 False:異常終了
            If (_send.StartProcess(_bgwSend, e) = True) Then
                '正常終了
                e.Result = True
            Else
                '異常終了
                e.Result = False
            End If
        Catch ex As Exception
            '異常終了
            e.Result = False
        End Try
    End Sub

    Private Sub _bgwSend_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles _bgwSend.ProgressChanged
        ' ProgressPercentage carries the number of mails sent, not a percent, because the bar
        ' maximum is the total count. For example, 30 of 120 gives bar 30 and the label "30/120".
        ProgressBar1.Value = e.ProgressPercentage
        lblCount.Text = e.ProgressPercentage.ToString() & "/" & SharedMailParameter.GetTotalSendCount()

        ' The title shows the real percent. For 30 of 120: 30 / 120 = 0.25, times 100 gives "25%".
        Me.Text = CInt((e.ProgressPercentage / SharedMailParameter.GetTotalSendCount()) * 100) & "%"

    End Sub

    Private Sub _bgwSend_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bgwSend.RunWorkerCompleted
        Dim result As String

        ' Cancelled must be checked first, because reading e.Result on a cancelled run throws
        ' InvalidOperationException.
        If (e.Cancelled = True) Then
            Logger.LogWrite("送信スレッドを途中でキャンセル", Logger.MessageType.Debug, Nothing)
            result = "送信処理を中断しました。" & vbCrLf

        ElseIf (CBool(e.Result) = True) Then
            Logger.LogWrite("送信スレッドが終了", Logger.MessageType.Debug, Nothing)
            result = "送信処理が終了しました。" & vbCrLf
        Else
            ' A failure is logged at the Log level, but the user sees the same text as a normal
            ' end.
            Logger.LogWrite("送信スレッドが異常終了", Logger.MessageType.Log, Nothing)
            result = "送信処理が終了しました。" & vbCrLf
        End If

        'ResultをフォームにもたせてShowDialogメソッドで表示
        Using frm As New frmSendMailResult(result)
            ' Hides this form while the modal result dialog is shown. Using disposes the dialog
            ' afterwards.
            Me.Hide()
            frm.ShowDialog()
        End Using

        ' Inside FormClosing's DoEvents wait the form is already closing, so Close is skipped
        ' there.
        If Not _isClosing Then Me.Close()
    End Sub

    Private Sub _bgwLock_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _bgwLock.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        ' MEMO:ループ内で処理を行う
        Dim count As Integer = 0
        While (True)
            '0.1秒待ち
            System.Threading.Thread.Sleep(100)

            'キャンセル判定
            If (worker.CancellationPending = True) Then
                'キャンセルされた
                e.Cancel = True
                Exit While
            End If

            ' count reaches 101 after 101 sleeps of 100 ms, so the file is rewritten roughly every
            ' 10 seconds.
            If (count > 100) Then
                '10秒毎にロックファイルを作成
                CreateLockFile()
                count = 0
            End If

            count += 1
        End While

    End Sub

    Private Sub _bgwLock_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bgwLock.RunWorkerCompleted
        Logger.LogWrite("排他ロックスレッド終了", Logger.MessageType.Debug, Nothing)
    End Sub

#Region "排他ロックファイル"

    ''' <summary>
    '''     排他ロックファイルを作成する
    ''' </summary>
    ''' <remarks>10秒毎に作成し続ける</remarks>
    Private Sub CreateLockFile()
        'ロックファイルのパスを取得
        Dim path As String = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemDefine.LOCK_FILE
        'ファイルに書き込む内容を取得
        Dim WriteText As String = Format(Now(), "yyyy/MM/dd HH:mm:ss") & vbCrLf & SystemProperty.UniqueName

        Try
            ' Overwrites the file each time with the current time and SystemProperty.UniqueName,
            ' using code page 932 (Shift_JIS). A write error is only logged, so sending continues.
            System.IO.File.WriteAllText(path, WriteText, System.Text.Encoding.GetEncoding(932))
        Catch ex As Exception
            Logger.LogWrite("【CreateLockFile】" & ex.Message, Logger.MessageType.Err, ex)
        End Try
    End Sub

    ''' <summary>
    '''     実行中のロックファイルを削除する
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteLockFile()
        'ロックファイルのパスを取得
        Dim path As String = Utils.AddBackslashEndsWith(SystemProperty.AppPath, "\") & SystemDefine.LOCK_FILE

        Try
            If (System.IO.File.Exists(path) = True) Then
                ' Deletes the file permanently instead of moving it to the Recycle Bin. The Exists
                ' check skips the delete when there is no file.
                My.Computer.FileSystem.DeleteFile(path, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
            End If
        Catch ex As Exception
            Logger.LogWrite("【DeleteLockFile】" & ex.Message, Logger.MessageType.Err, ex)
        End Try
    End Sub

#End Region

End Class
