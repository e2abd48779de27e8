' Plays one audio file in a small fixed dialog using NAudio, with a play/pause button, a stop
' button, a position label and a trackbar whose steps are whole seconds. OnShown opens the file
' through CreateReader, connects a WaveOutEvent to it and starts playing. Stop disposes both, and
' the next Play reopens the file from the start. A 300 ms timer copies the reader position into
' the label and trackbar unless a seek gesture is in progress; the trackbar handlers finish that
' gesture through PerformSeek. OnPlaybackStopped runs on the UI thread and uses
' _isDisposingPlayback to tell a deliberate stop from the end of the track.
Imports System.IO
Imports NAudio.Wave
Imports System.Drawing.Drawing2D

Public Class RecordingPlayerForm : Inherits Form
    Private ReadOnly _filePath As String
    Private ReadOnly _displayText As String
    ''' <summary>
    ''' Fallback length in seconds, used only when the reader reports less than one second.
    ''' </summary>
    Private ReadOnly _passedTotalSeconds As Integer?

    ''' <summary>
    ''' Reader and output are created together and disposed together. After Stop both are Nothing,
    ''' and PlayPause_Click takes that as the cue to reopen the file.
    ''' </summary>
    Private _reader As WaveStream
    Private _waveOut As WaveOutEvent
    ''' <summary>
    ''' Set once in OnShown and kept through Stop and every rebuild; the label, the trackbar range
    ''' and the end-of-track test all measure against it.
    ''' </summary>
    Private _totalTime As TimeSpan
    Private _timer As Timer

    Private _lblTitle As Label
    Private _lblTime As Label
    Private _btnPlayPause As Button
    Private _btnStop As Button
    Private _seekTrack As TrackBar

    ''' <summary>
    ''' True from a mouse-down or scroll until the seek is applied, so Timer_Tick does not pull the
    ''' thumb and label back to the playing position mid-gesture.
    ''' </summary>
    Private _isUserSeeking As Boolean = False
    ''' <summary>
    ''' Set before a deliberate stop so OnPlaybackStopped skips its end-of-track handling. That
    ''' handler clears it again, or Play does after Stop.
    ''' </summary>
    Private _isDisposingPlayback As Boolean = False

    ''' <summary>
    ''' Only builds the controls; the file is opened when the form is first shown.
    ''' </summary>
    Public Sub New(filePath As String, Optional displayText As String = "", Optional totalSeconds As Integer? = Nothing)
        _filePath = filePath
        _displayText = displayText
        _passedTotalSeconds = totalSeconds
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        Text = "Прослушивание записи"
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Width = 420
        Height = 250
        BackColor = Color.FromArgb(45, 55, 72)
        ForeColor = Color.White

        _lblTitle = New Label With {
            .Text = If(String.IsNullOrWhiteSpace(_displayText), "Аудиозапись", _displayText),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.White,
            .Location = New Point(20, 15),
            .Size = New Size(370, 25),
            .AutoEllipsis = True
        }
        Controls.Add(_lblTitle)

        _lblTime = New Label With {
            .Text = "00:00 / 00:00",
            .Font = New Font("Segoe UI", 10),
            .ForeColor = Color.LightGray,
            .Location = New Point(20, 42),
            .Size = New Size(370, 22),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(_lblTime)

        ' OnShown replaces Maximum with the length in whole seconds, so each trackbar step is one
        ' second of audio.
        _seekTrack = New TrackBar With {
            .Location = New Point(20, 68),
            .Size = New Size(370, 45),
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .TickStyle = TickStyle.None,
            .BackColor = Color.FromArgb(45, 55, 72),
            .Cursor = Cursors.Hand
        }

        ' MouseDown jumps the thumb to the click point, Scroll previews the time in the label, and
        ' the capture change on release applies the seek.
        AddHandler _seekTrack.Scroll, AddressOf SeekTrack_Scroll
        AddHandler _seekTrack.MouseDown, AddressOf SeekTrack_MouseDown
        AddHandler _seekTrack.MouseCaptureChanged, AddressOf SeekTrack_MouseCaptureChanged
        Controls.Add(_seekTrack)

        _btnPlayPause = New Button With {
            .Text = "▶ Play",
            .Size = New Size(130, 42),
            .Location = New Point(70, 135),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(72, 187, 120),
            .ForeColor = Color.White,
            .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        _btnPlayPause.FlatAppearance.BorderSize = 0
        AddHandler _btnPlayPause.Click, AddressOf PlayPause_Click
        Controls.Add(_btnPlayPause)

        _btnStop = New Button With {
            .Text = "⬛ Stop",
            .Size = New Size(130, 42),
            .Location = New Point(210, 135),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(245, 101, 101),
            .ForeColor = Color.White,
            .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }
        _btnStop.FlatAppearance.BorderSize = 0
        AddHandler _btnStop.Click, AddressOf Stop_Click
        Controls.Add(_btnStop)

        ' Not started here; OnShown, Play and PerformSeek start it, and Stop, OnPlaybackStopped
        ' and closing stop it.
        _timer = New Timer With {.Interval = 300}
        AddHandler _timer.Tick, AddressOf Timer_Tick
    End Sub

    ''' <summary>
    ''' Decodes FLAC and MP3 once through Media Foundation into an in-memory WAV that WaveFileReader
    ''' then reads. Other extensions go to AudioFileReader. If either path throws, a plain
    ''' MediaFoundationReader is tried, and an exception from that attempt reaches the caller.
    ''' </summary>
    Private Function CreateReader(file As String) As WaveStream
        ' Lower-cased so ".MP3" and ".mp3" take the same path.
        Dim ext = Path.GetExtension(file).ToLower()
        Try
            If ext = ".flac" OrElse ext = ".mp3" Then
                Dim ms As New MemoryStream()
                Using mf As New MediaFoundationReader(file)
                    WaveFileWriter.WriteWavFileToStream(ms, mf)
                End Using
                ' Writing left the buffer at its end, and the WAV reader parses its header from
                ' the current position.
                ms.Position = 0
                Return New WaveFileReader(ms)
            End If

            Return New AudioFileReader(file)
        Catch
            Dim readerSettings = New MediaFoundationReader.MediaFoundationReaderSettings() With {
                .SingleReaderObject = True,
                .RequestFloatOutput = False
            }
            Return New MediaFoundationReader(file, readerSettings)
        End Try
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            _reader = CreateReader(_filePath)
            _totalTime = _reader.TotalTime

            ' Example: the reader reports 0.4 s and the caller passed 95, so the form uses 95 s.
            If _totalTime.TotalSeconds < 1 AndAlso _passedTotalSeconds.HasValue Then _totalTime = TimeSpan.FromSeconds(_passedTotalSeconds.Value)

            _waveOut = New WaveOutEvent()
            _waveOut.Init(_reader)
            AddHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped

            ' The length is rounded up to whole seconds, with at least 1, so Maximum never equals
            ' Minimum. A 61.2 s file gives 62, and a zero length gives 1.
            _seekTrack.Maximum = Math.Max(1, CInt(Math.Ceiling(_totalTime.TotalSeconds)))
            _seekTrack.Value = 0
            UpdateTimeLabel()

            _waveOut.Play()
            _timer.Start()
            UpdatePlayButton(True)
        Catch ex As Exception
            MessageBox.Show("Ошибка: " & ex.Message)
            ' Closing runs OnFormClosing, which disposes whatever was created before the failure.
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Handles three states. With no output (after Stop), it reopens the file and plays from zero.
    ''' While playing, it pauses. When paused, or after the end has rewound the reader, it resumes
    ''' from the reader position. _totalTime is not recalculated on reopen.
    ''' </summary>
    Private Sub PlayPause_Click(sender As Object, e As EventArgs)
        If _waveOut Is Nothing Then
            Try
                _reader = CreateReader(_filePath)
                _waveOut = New WaveOutEvent()
                _waveOut.Init(_reader)
                AddHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped
                ' Stop detached the handler, so it never cleared the flag it set.
                _isDisposingPlayback = False
                _waveOut.Play()
                _timer.Start()
                UpdatePlayButton(True)
            Catch ex As Exception
                MessageBox.Show("Play Error: " & ex.Message)
            End Try
            Return
        End If

        If _waveOut.PlaybackState = PlaybackState.Playing Then
            _waveOut.Pause()
            UpdatePlayButton(False)
        Else
            _waveOut.Play()
            _timer.Start()
            UpdatePlayButton(True)
        End If
    End Sub

    ''' <summary>
    ''' Releases the output and reader rather than rewinding them, so the next Play starts from a
    ''' freshly opened file at zero.
    ''' </summary>
    Private Sub Stop_Click(sender As Object, e As EventArgs)
        _timer.Stop()
        _seekTrack.Value = 0
        UpdatePlayButton(False)
        _isDisposingPlayback = True

        If _waveOut IsNot Nothing Then
            ' Detached before stopping, so this output's stop event never reaches
            ' OnPlaybackStopped.
            RemoveHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped
            _waveOut.Stop()
            _waveOut.Dispose()
            _waveOut = Nothing
        End If

        If _reader IsNot Nothing Then
            _reader.Dispose()
            _reader = Nothing
        End If

        ' Written directly because UpdateTimeLabel does nothing once the reader is Nothing.
        _lblTime.Text = $"00:00 / {FormatTime(_totalTime)}"
    End Sub

    Private Sub SeekTrack_MouseDown(sender As Object, e As MouseEventArgs)
        _isUserSeeking = True
        ' Maps the click position to a value. On a 370 px bar with Maximum 62, a click at X=185
        ' gives 0.5 × 62 = 31.
        Dim fraction As Double = e.X / _seekTrack.Width
        Dim clickedValue As Double = fraction * (_seekTrack.Maximum - _seekTrack.Minimum)

        If clickedValue < _seekTrack.Minimum Then clickedValue = _seekTrack.Minimum
        If clickedValue > _seekTrack.Maximum Then clickedValue = _seekTrack.Maximum

        _seekTrack.Value = CInt(clickedValue)

        ' If the trackbar still holds mouse capture here, Scroll only previews the time, and the
        ' seek waits for the capture change on release.
        SeekTrack_Scroll(sender, EventArgs.Empty)
    End Sub

    Private Sub SeekTrack_MouseCaptureChanged(sender As Object, e As EventArgs)
        ' The flag limits this to one seek per gesture and skips capture changes that did not
        ' follow a seek gesture. Clearing it lets Timer_Tick resume.
        If _isUserSeeking Then
            PerformSeek()
            _isUserSeeking = False
        End If
    End Sub

    Private Sub SeekTrack_Scroll(sender As Object, e As EventArgs)
        _isUserSeeking = True
        Dim sec = _seekTrack.Value
        _lblTime.Text = $"{FormatTime(TimeSpan.FromSeconds(sec))} / {FormatTime(_totalTime)}"
        ' Keys and the wheel move the thumb without mouse capture, so no capture change follows
        ' to apply the seek; it is applied here.
        If Not _seekTrack.Capture Then SeekTrack_MouseCaptureChanged(sender, e)
    End Sub

    Private Sub PerformSeek()
        ' After Stop, a drag changes only the thumb and label, and the next Play still starts from
        ' zero.
        If _totalTime.TotalSeconds <= 0 OrElse _reader Is Nothing OrElse _waveOut Is Nothing Then Return
        _timer.Stop()
        ' Taken before the output is paused, so the fallback below sees it too.
        Dim wasPlaying = (_waveOut.PlaybackState = PlaybackState.Playing)
        Try
            If wasPlaying Then _waveOut.Pause()

            ' Clamped to the real length. With 61.2 s and Maximum 62, dragging to the end seeks to
            ' 61.2 s.
            Dim targetSec = Math.Min(_totalTime.TotalSeconds, Math.Max(0, _seekTrack.Value))
            ' If setting the position throws, the catch below reopens the file and positions the
            ' fresh reader instead.
            _reader.CurrentTime = TimeSpan.FromSeconds(targetSec)
            UpdateTimeLabel()

            If wasPlaying Then _waveOut.Play()
            ' Restarted even when paused so the label keeps following the reader.
            _timer.Start()
            UpdatePlayButton(wasPlaying)
        Catch ex As Exception
            Try
                If _waveOut IsNot Nothing Then
                    ' Detached first, so the old output's late stop does not stop the timer of the
                    ' new one.
                    RemoveHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped
                    _waveOut.Stop()
                    _waveOut.Dispose()
                    _waveOut = Nothing
                End If
                If _reader IsNot Nothing Then
                    _reader.Dispose()
                    _reader = Nothing
                End If

                _reader = CreateReader(_filePath)
                _reader.CurrentTime = TimeSpan.FromSeconds(_seekTrack.Value)

                _waveOut = New WaveOutEvent()
                _waveOut.Init(_reader)
                AddHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped

                UpdateTimeLabel()
                If wasPlaying Then _waveOut.Play()
                _timer.Start()
                UpdatePlayButton(wasPlaying)
            Catch e As Exception
                ' If reopening also fails, the fields may be left Nothing; Timer_Tick then returns
                ' at once.
                MessageBox.Show("Seek Error: " & e.Message)
                _timer.Start()
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Re-posted to the UI thread when it is raised elsewhere. A deliberate stop only consumes the
    ''' flag. Otherwise the track counts as finished when the position is within 200 ms of
    ''' _totalTime. For example, with a 61.2 s length, a position of 61.05 s is at or past 61.0 s,
    ''' so it counts as finished. An earlier stop leaves the position where it was.
    ''' </summary>
    Private Sub OnPlaybackStopped(sender As Object, e As StoppedEventArgs)
        If InvokeRequired Then
            BeginInvoke(Sub() OnPlaybackStopped(sender, e))
            Return
        End If

        _timer.Stop()
        UpdatePlayButton(False)
        If _isDisposingPlayback Then
            _isDisposingPlayback = False
            Return
        End If

        Dim isFinished = False
        Try
            If _reader IsNot Nothing Then
                isFinished = (_reader.CurrentTime >= _totalTime.Subtract(TimeSpan.FromMilliseconds(200)))
            End If
        Catch
            ' A position that cannot be read is treated as a stop before the end, so nothing is
            ' rewound.
            isFinished = False
        End Try

        If isFinished Then
            ' Rewound, so the next Play starts the recording again from the beginning.
            _reader.Position = 0
            _seekTrack.Value = 0
            UpdateTimeLabel()
        End If
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        If _reader Is Nothing OrElse _isUserSeeking Then Return
        Try
            UpdateTimeLabel()
            ' CInt rounds, so 30.6 s moves the thumb to 31. The range check leaves the thumb alone
            ' when the position lies outside the trackbar range, and a failed poll is ignored so
            ' ticking continues.
            Dim sec = CInt(_reader.CurrentTime.TotalSeconds)
            If sec >= _seekTrack.Minimum AndAlso sec <= _seekTrack.Maximum Then _seekTrack.Value = sec
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the label unchanged after Stop, when there is no reader.
    ''' </summary>
    Private Sub UpdateTimeLabel()
        If _reader Is Nothing Then Return
        Dim pos = _reader.CurrentTime
        _lblTime.Text = $"{FormatTime(pos)} / {FormatTime(_totalTime)}"
    End Sub

    ''' <summary>
    ''' Only changes how the button looks; PlayPause_Click decides from the output's PlaybackState.
    ''' </summary>
    Private Sub UpdatePlayButton(isPlaying As Boolean)
        If isPlaying Then
            _btnPlayPause.Text = "⏸ Pause"
            _btnPlayPause.BackColor = Color.FromArgb(66, 153, 225)
        Else
            _btnPlayPause.Text = "▶ Play"
            _btnPlayPause.BackColor = Color.FromArgb(72, 187, 120)
        End If
    End Sub

    Private Function FormatTime(t As TimeSpan) As String
        ' Minutes come from TotalMinutes, so an hour is not wrapped. For example, 4503 s gives 75
        ' minutes and 3 seconds, shown as "75:03".
        Return $"{CInt(Math.Floor(t.TotalMinutes)):00}:{t.Seconds:00}"
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' The flag and handler removal keep the stop below from running end-of-track handling. The
        ' null checks let this run after OnShown failed partway.
        _isDisposingPlayback = True
        _timer?.Stop()

        If _waveOut IsNot Nothing Then
            Try
                RemoveHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped
            Catch

            End Try
            _waveOut.Stop()
            _waveOut.Dispose()
            _waveOut = Nothing
        End If

        _reader?.Dispose()
        _reader = Nothing
    End Sub
End Class
