' Shows an incoming-call dialog that displays the caller, blinks its title and loops a ringtone
' until the call is answered, rejected or closed from elsewhere. The constructor registers the
' form as CurrentInstance. Load starts the blink and cancel-check timers and then the ringtone.
' The ringtone runs on a background task: it either replays the given audio file through NAudio
' or, when the path is blank or missing, repeats the system Exclamation sound every 1.5 s, and
' both loops end when the shared CancellationTokenSource is cancelled. ForceCloseFromAnyThread
' stops the sound at once and sets a flag that the cancel-check timer turns into a Cancel close on
' the UI thread, while Answer and Reject close the dialog with Yes and No.
Imports System.IO
Imports System.Threading

Public Class IncomingCallForm
    Private _ringtonePath As String
    Private _waveOut As NAudio.Wave.IWavePlayer
    Private _audioFileReader As NAudio.Wave.AudioFileReader
    Private _loopTokenSource As Threading.CancellationTokenSource
    ''' <summary>
    ''' Held by the ringtone loop while it rewinds and by StopRingtone while it releases the
    ''' player, so the loop never restarts a player that is being stopped.
    ''' </summary>
    Private ReadOnly _ringtoneLock As New Object()
    ''' <summary>
    ''' Set only by ForceCloseFromAnyThread and read only by tmrCancelCheck_Tick, so the form itself
    ''' is closed from the UI thread.
    ''' </summary>
    Private _isClosed As Boolean = False
    ''' <summary>
    ''' Each new form overwrites this, and FormClosing clears it only while it still points at that
    ''' form.
    ''' </summary>
    Public Shared CurrentInstance As IncomingCallForm

    ''' <summary>
    ''' Остановка рингтона на любом инстансе
    ''' </summary>
    Public Shared Sub StopAnyRingtone()
        ' Swallows every error, so a caller on any thread needs no handling, and does nothing when
        ' no form is registered.
        Try
            If CurrentInstance IsNot Nothing Then
                CurrentInstance.ForceStopRingtone()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Принудительное закрытие диалога (вызывать из любого потока)
    ''' </summary>
    Public Sub ForceCloseFromAnyThread()
        Try
            ' Останавливаем рингтон в любом потоке
            ForceStopRingtone()
            _isClosed = True
        Catch
        End Try
    End Sub

    Public Sub New(callerId As String, ringtonePath As String)
        InitializeComponent()
        ' Set before Load starts the ringtone, so StopAnyRingtone reaches this form as soon as it
        ' exists.
        CurrentInstance = Me
        lblCaller.Text = callerId
        _ringtonePath = ringtonePath
    End Sub

    Private Sub IncomingCallForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblCaller.Cursor = Cursors.Hand
        tmrBlink.Start()
        tmrCancelCheck.Start()
        StartRingtone()
    End Sub

    ''' <summary>
    ''' Example: "+7 (912) 345-67-89" gives "+79123456789". Text with no digits, such as "Unknown",
    ''' is returned trimmed but otherwise unchanged, and null or blank input gives "".
    ''' </summary>
    Private Function NormalizeCallerForClipboard(rawCaller As String) As String
        Dim caller = If(rawCaller, "").Trim()
        If String.IsNullOrWhiteSpace(caller) Then Return ""

        ' A plus is kept only when it is the first character after trimming; a plus anywhere else
        ' is dropped with the other non-digits.
        Dim hasPlusPrefix As Boolean = caller.StartsWith("+")
        Dim builder As New System.Text.StringBuilder()
        For Each ch In caller
            If Char.IsDigit(ch) Then builder.Append(ch)
        Next

        If builder.Length = 0 Then Return caller
        Return If(hasPlusPrefix, "+" & builder.ToString(), builder.ToString())
    End Function

    Private Sub CopyCallerToClipboard()
        Try
            Dim normalized = NormalizeCallerForClipboard(lblCaller.Text)
            ' A blank result leaves the clipboard untouched, and clipboard errors are swallowed
            ' below.
            If String.IsNullOrWhiteSpace(normalized) Then Return
            Clipboard.SetText(normalized)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lblCaller_Click(sender As Object, e As EventArgs) Handles lblCaller.Click
        CopyCallerToClipboard()
    End Sub


    Private Sub tmrCancelCheck_Tick(sender As Object, e As EventArgs) Handles tmrCancelCheck.Tick
        ' Both timers stop before Close, so no further tick can run against a closing form.
        If _isClosed Then
            tmrCancelCheck.Stop()
            tmrBlink.Stop()
            StopRingtone()
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Return
        End If

    End Sub

    Private Sub tmrBlink_Tick(sender As Object, e As EventArgs) Handles tmrBlink.Tick
        ' Any starting colour other than red turns red on the first tick, and after that the title
        ' alternates each tick.
        If lblTitle.ForeColor = Color.Red Then
            lblTitle.ForeColor = Color.Black
        Else
            lblTitle.ForeColor = Color.Red
        End If
    End Sub

    Private Sub StartRingtone()
        Try
            If Not String.IsNullOrWhiteSpace(_ringtonePath) AndAlso IO.File.Exists(_ringtonePath) Then
                _waveOut = New NAudio.Wave.WaveOutEvent()
                _audioFileReader = New NAudio.Wave.AudioFileReader(_ringtonePath)
                _waveOut.Init(_audioFileReader)

                _loopTokenSource = New CancellationTokenSource()
                Dim token = _loopTokenSource.Token

                ' Because the token is passed to Task.Run, a cancellation that arrives before the
                ' task starts means the task never runs.
                Task.Run(Sub()
                             Try
                                 _waveOut.Play()

                                 ' The loop polls every 100 ms and rewinds to the start once
                                 ' playback ends. Cancellation is seen between polls and again
                                 ' under the lock, after which the player may already be gone.
                                 While Not token.IsCancellationRequested
                                     SyncLock _ringtoneLock
                                         If Not token.IsCancellationRequested AndAlso _waveOut.PlaybackState = NAudio.Wave.PlaybackState.Stopped Then
                                             _audioFileReader.Position = 0
                                             _waveOut.Play()
                                         End If
                                     End SyncLock
                                     Thread.Sleep(100)
                                 End While

                                 ' The null check is needed because StopRingtone may already have
                                 ' disposed the player and set the field to Nothing when the loop
                                 ' exits.
                                 _waveOut?.Stop()
                             Catch ex As Exception
                             End Try
                         End Sub, token)
            Else
                ' The fallback uses the same token source, so StopRingtone ends it in the same
                ' way.
                _loopTokenSource = New CancellationTokenSource()
                Dim token = _loopTokenSource.Token
                Task.Run(Sub()
                             While Not token.IsCancellationRequested
                                 System.Media.SystemSounds.Exclamation.Play()
                                 Try
                                     ' Waiting with the token ends the delay as soon as
                                     ' cancellation is requested. The resulting exception is
                                     ' swallowed, and the loop then sees the token and exits.
                                     Task.Delay(1500, token).Wait()
                                 Catch
                                 End Try
                             End While
                         End Sub, token)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StopRingtone()
        Try
            SyncLock _ringtoneLock
                ' Cancellation comes first, so the loop, which checks the token again under this
                ' lock, cannot restart the player that is about to be disposed.
                If _loopTokenSource IsNot Nothing Then
                    _loopTokenSource.Cancel()
                    _loopTokenSource.Dispose()
                    _loopTokenSource = Nothing
                End If

                If _waveOut IsNot Nothing Then
                    _waveOut.Stop()
                    _waveOut.Dispose()
                    _waveOut = Nothing
                End If

                If _audioFileReader IsNot Nothing Then
                    _audioFileReader.Dispose()
                    _audioFileReader = Nothing
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cancels and stops playback without taking the lock, so the sound halts before StopRingtone
    ''' waits on the lock for full teardown.
    ''' </summary>
    Public Sub ForceStopRingtone()
        Try
            If _loopTokenSource IsNot Nothing Then
                _loopTokenSource.Cancel()
            End If

            If _waveOut IsNot Nothing Then
                Try
                    _waveOut.Stop()
                Catch
                End Try
            End If
        Catch
        End Try

        ' Fields that are already Nothing are skipped, so repeated calls have no further effect.
        StopRingtone()
    End Sub

    Private Sub btnAnswer_Click(sender As Object, e As EventArgs) Handles btnAnswer.Click
        CopyCallerToClipboard()
        StopRingtone()
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub btnReject_Click(sender As Object, e As EventArgs) Handles btnReject.Click
        StopRingtone()
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub

    Private Sub IncomingCallForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Cleared before teardown so StopAnyRingtone no longer reaches this closing form; a newer
        ' form that took its place stays reachable.
        If CurrentInstance Is Me Then CurrentInstance = Nothing
        ' Runs on every close path, including the title-bar button. After Answer or Reject the
        ' fields are already Nothing and nothing happens.
        StopRingtone()
    End Sub
End Class
