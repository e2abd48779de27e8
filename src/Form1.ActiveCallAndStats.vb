' Handles three areas of the main form: playing call-history recordings, showing the live call
' state, and laying out the statistics view. For a history entry, the form first uses the entry's
' stored recording path; failing that, it looks in a per-day recordings folder and matches a file
' by the start time encoded in its name, caching each day's file list. RefreshActiveCallView fills
' the active-call labels and held-call card from the SIP service, then UpdateCallBanner derives
' the banner from those labels, so the banner must be refreshed after them. The statistics bars
' are panel pairs, a track with a fill inside it, that mirror the values of the matching progress
' bars.
Imports System.IO
Imports System.Media
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports OmniPhone.Services

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the recording player window that is currently open, so that opening another recording
    ''' closes the previous one first.
    ''' </summary>
    Private _recordingPlayer As RecordingPlayerForm

    ''' <summary>
    ''' Set on the first InitializeStatsBars call so that the size-change handlers are attached only
    ''' once.
    ''' </summary>
    Private _statsBarsInitialized As Boolean

    ''' <summary>
    ''' Shows a non-modal player owned by this form for the entry's recording, or a message box when
    ''' no file can be found on disk.
    ''' </summary>
    Private Sub PlayHistoryRecording(entry As CallLogEntry)
        Dim recordingPath As String = GetHistoryRecordingPath(entry)
        If String.IsNullOrWhiteSpace(recordingPath) OrElse Not File.Exists(recordingPath) Then
            MessageBox.Show("Запись не найдена.", "Запись", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Duration is optional here; null is passed to the player when the entry's duration text
        ' does not parse.
        Dim durationSeconds As Integer? = ParseDurationSeconds(entry?.Duration)
        Dim title As String = BuildHistoryRecordingTitle(entry)
        Try
            ' Only one player is kept open; a player that is still live is closed before a new one
            ' replaces the reference.
            If _recordingPlayer IsNot Nothing AndAlso Not _recordingPlayer.IsDisposed Then
                _recordingPlayer.Close()
            End If
            _recordingPlayer = New RecordingPlayerForm(recordingPath, title, durationSeconds)
            _recordingPlayer.Show(Me)
            _recordingPlayer.BringToFront()
        Catch ex As Exception
            MessageBox.Show($"Не удалось открыть запись: {ex.Message}", "Запись", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The title is the formatted time, followed by two spaces and the number when the entry has
    ''' one. A null entry gives a fixed fallback title.
    ''' </summary>
    Private Function BuildHistoryRecordingTitle(entry As CallLogEntry) As String
        If entry Is Nothing Then
            Return "Recording"
        End If

        Dim timeLabel As String = FormatHistoryTime(entry)
        Dim numberLabel As String = If(entry.Number, "")
        If String.IsNullOrWhiteSpace(numberLabel) Then
            Return timeLabel
        End If

        Return $"{timeLabel}  {numberLabel}"
    End Function

    ''' <summary>
    ''' Has a side effect: it writes back to the entry. A stored path whose file no longer exists is
    ''' cleared, and a path found by timestamp matching is stored. When neither is available, the
    ''' result is "" for a null entry and otherwise the cleared, empty RecordingPath.
    ''' </summary>
    Private Function GetHistoryRecordingPath(entry As CallLogEntry) As String
        If entry Is Nothing Then Return ""
        If Not String.IsNullOrWhiteSpace(entry.RecordingPath) Then
            If File.Exists(entry.RecordingPath) Then
                Return entry.RecordingPath
            End If

            entry.RecordingPath = ""
        End If

        Dim resolved As String = TryResolveRecordingPath(entry)
        If Not String.IsNullOrWhiteSpace(resolved) Then
            entry.RecordingPath = resolved
        End If

        Return entry.RecordingPath
    End Function

    ''' <summary>
    ''' Guesses the call's start time by subtracting the parsed duration from the entry's date. For
    ''' an entry at 14:05:30 with duration "02:15" (135 s), approxStart is 14:03:15. The day folder
    ''' comes from approxStart, so a call that ended just after midnight is looked up in the
    ''' previous day's folder.
    ''' </summary>
    Private Function TryResolveRecordingPath(entry As CallLogEntry) As String
        Dim callDate As DateTime = GetHistoryEntryDate(entry)
        Dim durationSeconds As Integer? = ParseDurationSeconds(entry?.Duration)
        Dim approxStart As DateTime = If(durationSeconds.HasValue, callDate.AddSeconds(-durationSeconds.Value), callDate)

        Dim dateKey As String = approxStart.ToString("yyyyMMdd")
        Dim recordings As List(Of RecordingInfo) = GetHistoryRecordingsForDate(dateKey)
        If recordings.Count = 0 Then Return ""

        Dim candidates As New List(Of RecordingInfo)
        For Each item In recordings
            Dim deltaSeconds As Double = Math.Abs((item.StartedAt - approxStart).TotalSeconds)
            ' Only recordings that started within two minutes of the estimated start are
            ' considered at all.
            If deltaSeconds <= 120 Then
                candidates.Add(item)
            End If
        Next

        ' A single candidate is accepted anywhere inside the 120 s window. When there are several,
        ' the closest one must also be within 10 s, otherwise no match is returned. Example:
        ' candidates at 4 s and 50 s pick the 4 s file, while candidates at 30 s and 50 s give "".
        If candidates.Count = 1 Then
            Return candidates(0).FilePath
        End If

        If candidates.Count > 1 Then
            Dim best = candidates.OrderBy(Function(item) Math.Abs((item.StartedAt - approxStart).TotalSeconds)).FirstOrDefault()
            If best IsNot Nothing AndAlso Math.Abs((best.StartedAt - approxStart).TotalSeconds) <= 10 Then
                Return best.FilePath
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Scans &lt;RecordingsRoot&gt;\&lt;yyyyMMdd&gt; for call_*.flac files whose names parse to a
    ''' start time. Files whose names do not parse are skipped.
    ''' </summary>
    Private Function GetHistoryRecordingsForDate(dateKey As String) As List(Of RecordingInfo)
        If String.IsNullOrWhiteSpace(dateKey) Then
            Return New List(Of RecordingInfo)
        End If

        Dim cached As List(Of RecordingInfo) = Nothing
        If _historyRecordingIndex.TryGetValue(dateKey, cached) Then
            Return cached
        End If

        Dim recordings As New List(Of RecordingInfo)()
        Dim folder As String = Path.Combine(AppSettings.RecordingsRoot, dateKey)
        If Directory.Exists(folder) Then
            For Each filePath In Directory.GetFiles(folder, "call_*.flac")
                Dim startTime = ParseRecordingStartTime(filePath)
                If startTime.HasValue Then
                    recordings.Add(New RecordingInfo() With {
                        .StartedAt = startTime.Value,
                        .FilePath = filePath
                    })
                End If
            Next
        End If

        ' The list is stored even when it is empty or the folder is missing, so later lookups for
        ' the same day return it without rescanning the folder.
        _historyRecordingIndex(dateKey) = recordings
        Return recordings
    End Function

    ''' <summary>
    ''' Expects a name such as call_&lt;8-digit date&gt;_&lt;6-digit time&gt;_&lt;3-digit
    ''' ms&gt;_..., where the underscore after the milliseconds is required. A time part of 093015
    ''' with ms 250 yields 09:30:15.250 on the encoded date. A date or time that is not valid, such
    ''' as hour 25, returns null.
    ''' </summary>
    Private Function ParseRecordingStartTime(filePath As String) As DateTime?
        If String.IsNullOrWhiteSpace(filePath) Then
            Return Nothing
        End If

        Dim fileName As String = Path.GetFileNameWithoutExtension(filePath)
        Dim fileMatch = Regex.Match(fileName, "^call_(\d{8})_(\d{6})_(\d{3})_", RegexOptions.IgnoreCase)
        If Not fileMatch.Success Then
            Return Nothing
        End If

        Dim datePart = fileMatch.Groups(1).Value
        Dim timePart = fileMatch.Groups(2).Value
        Dim msPart = fileMatch.Groups(3).Value

        Dim combined As DateTime
        If DateTime.TryParseExact($"{datePart}{timePart}", "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, combined) Then
            Dim ms As Integer
            If Integer.TryParse(msPart, ms) Then
                combined = combined.AddMilliseconds(ms)
            End If
            Return combined
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts "m:ss" or "h:mm:ss". Minutes are not capped at 59, so "75:10" gives 4510 and
    ''' "1:02:05" gives 3725. A negative total is clamped to 0. Any other shape, or a part that is
    ''' not numeric, returns null.
    ''' </summary>
    Private Function ParseDurationSeconds(value As String) As Integer?
        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        Dim parts As String() = value.Trim().Split(":"c)
        Dim minutes As Integer
        Dim seconds As Integer
        Dim hours As Integer
        If parts.Length = 2 Then
            If Integer.TryParse(parts(0), minutes) AndAlso Integer.TryParse(parts(1), seconds) Then
                Return Math.Max(0, minutes * 60 + seconds)
            End If
        ElseIf parts.Length = 3 Then
            If Integer.TryParse(parts(0), hours) AndAlso Integer.TryParse(parts(1), minutes) AndAlso Integer.TryParse(parts(2), seconds) Then
                Return Math.Max(0, hours * 3600 + minutes * 60 + seconds)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Only appends a line of the form "HH:mm  number  text" to the local message list and clears
    ''' the text box. The number field is not checked, and empty text is ignored.
    ''' </summary>
    Private Sub btnSendMsg_Click(sender As Object, e As EventArgs) Handles btnSendMsg.Click
        If Not String.IsNullOrWhiteSpace(txtMsgText.Text) Then
            Dim newMsg As String = $"{DateTime.Now:HH:mm}  {txtMsgNumber.Text}  {txtMsgText.Text}"
            lstMessages.Items.Add(New ListViewItem(newMsg))
            txtMsgText.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Called on every duration-timer tick while a call is active. It also sets the call controls
    ''' panel's visibility, so the layout update at the end sees the current state.
    ''' </summary>
    Private Sub RefreshActiveCallView()
        If lblActiveNumber Is Nothing Then Return

        InitializeCallCards()

        Dim hasActiveCall As Boolean = (_sipService IsNot Nothing AndAlso _sipService.HasActiveCall)
        ' The call buttons take the bottom of the Calls view only while a call is up; otherwise the
        ' queue list keeps that room.
        pnlCallControls.Visible = hasActiveCall

        If hasActiveCall Then
            ' With a call up, the SIP service's number wins over any text left in the dial box.
            lblActiveNumber.Text = NormalizeDisplayCallNumber(_sipService.CurrentCallNumber)
        Else
            Dim dialNum As String = GetDialNumberText()
            If Not String.IsNullOrWhiteSpace(dialNum) Then
                ' Во время DIAL-таймера на прошлом экране показываем исходящий номер
                ' в карточке номера, чтобы при переходе на Active сразу была видна цифра.
                lblActiveNumber.Text = NormalizeDisplayCallNumber(dialNum)
            Else
                lblActiveNumber.Text = "-"
            End If
        End If

        lblActiveStatus.Text = GetActiveCallStatusText()

        ' Duration counts from the service's call start time. Without an active call, or without a
        ' start time, it shows "00:00", which UpdateCallBanner treats as "no duration to show".
        If hasActiveCall AndAlso _sipService.CallStartTime.HasValue Then
            Dim duration = DateTime.Now - _sipService.CallStartTime.Value
            lblActiveDuration.Text = duration.ToString("mm\:ss")
        Else
            lblActiveDuration.Text = "00:00"
        End If

        Dim conferenceActive As Boolean = (_sipService IsNot Nothing AndAlso _sipService.IsConferenceActive)
        ' The held-call card is updated only when both the card and the service exist. During a
        ' conference the held leg is labelled as a participant, and the swap button is hidden
        ' because there is nothing separate to resume.
        If _heldCallCard IsNot Nothing AndAlso _sipService IsNot Nothing Then
            Dim hasHeldCall As Boolean = _sipService.HasHeldCall
            _heldCallCard.Visible = hasHeldCall
            If hasHeldCall Then
                Dim heldNumber As String = NormalizeDisplayCallNumber(_sipService.HeldCallNumber)
                If _heldCallNumber IsNot Nothing Then
                    _heldCallNumber.Text = heldNumber
                End If
                If _heldCallStatus IsNot Nothing Then
                    _heldCallStatus.Text = If(conferenceActive, "Конференция", "На удержании")
                End If
                If _heldCallDuration IsNot Nothing Then
                    If _sipService.HeldCallStartTime.HasValue Then
                        Dim heldDuration = DateTime.Now - _sipService.HeldCallStartTime.Value
                        _heldCallDuration.Text = heldDuration.ToString("mm\:ss")
                    Else
                        _heldCallDuration.Text = "00:00"
                    End If
                End If
                If _btnSwapCalls IsNot Nothing Then
                    _btnSwapCalls.Text = BuildResumeButtonText(heldNumber)
                    _btnSwapCalls.Visible = Not conferenceActive
                End If
            End If
        End If

        ' This order matters: UpdateCallBanner reads lblActiveNumber and lblActiveDuration, so it
        ' runs last, after they have been refreshed above.
        UpdateCallCardsLayout()
        UpdateConferenceButtonState()
        UpdateCallBanner()
    End Sub

    ''' <summary>
    ''' Keeps only digits and shows at most the last four. "+998 90 123 45 67" becomes "RESUME
    ''' 4567", a two-digit number shows both digits, and a number with no digits shows "RESUME "
    ''' followed by nothing.
    ''' </summary>
    Private Function BuildResumeButtonText(number As String) As String
        If String.IsNullOrWhiteSpace(number) Then Return "RESUME"
        Dim digits As String = New String((number).Where(Function(ch) Char.IsDigit(ch)).ToArray())
        If digits.Length <= 4 Then
            Return $"RESUME {digits}"
        End If
        Return $"RESUME {digits.Substring(digits.Length - 4)}"
    End Function

    ''' <summary>
    ''' Two rewrites are applied. For a "*88*" code with at least four star-separated parts, the
    ''' last part is kept: "*88*12*901234567" becomes "901234567". Then, when exactly 12 digits
    ''' begin with 998, those three digits are dropped: "+998 90 123-45-67" becomes "901234567". In
    ''' every other case the trimmed text is returned with its separators intact.
    ''' </summary>
    Private Function NormalizeDisplayCallNumber(rawNumber As String) As String
        Dim display As String = If(rawNumber, "").Trim()
        If String.IsNullOrWhiteSpace(display) Then Return display

        If display.StartsWith("*88*", StringComparison.Ordinal) Then
            Dim parts = display.Split("*"c)
            If parts.Length >= 4 Then
                Dim targetNumber As String = parts(parts.Length - 1).Trim()
                If Not String.IsNullOrWhiteSpace(targetNumber) Then
                    display = targetNumber
                End If
            End If
        End If

        Dim digitsOnly As String = New String(display.Where(Function(ch) Char.IsDigit(ch)).ToArray())
        If digitsOnly.Length = 12 AndAlso digitsOnly.StartsWith("998", StringComparison.Ordinal) Then
            Return digitsOnly.Substring(3)
        End If

        Return display
    End Function

    ''' <summary>
    ''' Shared click handler for number labels. Only a Label sender is acted on.
    ''' </summary>
    Private Sub CallNumberLabel_Click(sender As Object, e As EventArgs)
        Dim numberLabel As Label = TryCast(sender, Label)
        If numberLabel Is Nothing Then Return

        CopyCallNumberToClipboard(numberLabel.Text)
    End Sub

    ''' <summary>
    ''' The "-" placeholder and blank text are never copied. Clipboard exceptions are swallowed, so
    ''' a clipboard held by another process leaves the click without any visible effect.
    ''' </summary>
    Private Sub CopyCallNumberToClipboard(rawValue As String)
        Dim normalized As String = NormalizeDisplayCallNumber(rawValue)
        normalized = If(normalized, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) OrElse normalized = "-" Then Return

        Try
            Clipboard.SetText(normalized)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Priority is conference, then hold, then keywords in the main status label, matched
    ''' case-insensitively in the order calling, incoming, connected, ready. Text that matches none
    ''' of these is shown as it is.
    ''' </summary>
    Private Function GetActiveCallStatusText() As String
        If _sipService IsNot Nothing AndAlso _sipService.IsConferenceActive Then
            Return "Конференция"
        End If

        If _sipService IsNot Nothing AndAlso _sipService.IsHoldActive Then
            Return "На удержании"
        End If

        Dim currentText As String = If(lblStatus IsNot Nothing, lblStatus.Text, "")
        Dim normalized As String = currentText.ToLowerInvariant()

        If normalized.Contains("calling") Then
            Return "Исходящий"
        ElseIf normalized.Contains("incoming") Then
            Return "Входящий"
        ElseIf normalized.Contains("connected") Then
            Return "Разговор"
        ElseIf normalized.Contains("ready") Then
            Return "Готов"
        End If

        Return currentText
    End Function

    ''' <summary>
    ''' The banner counts as active when dialing, when the service holds any call slot, or when the
    ''' status text contains English or Russian call keywords. While it is active, the number entry
    ''' controls are hidden, and they come back when it is not.
    ''' </summary>
    Private Sub UpdateCallBanner()
        If _callBannerPanel Is Nothing OrElse _callBannerNumber Is Nothing OrElse _callBannerStatus Is Nothing Then Return
        Dim currentText As String = If(lblStatus IsNot Nothing, lblStatus.Text, "")
        Dim normalized As String = currentText.ToLower()
        Dim hasAnyCall As Boolean = (_sipService IsNot Nothing AndAlso _sipService.HasAnyCallSlot)
        Dim isActive As Boolean = _isDialing OrElse hasAnyCall OrElse
                                   normalized.Contains("calling") OrElse
                                   normalized.Contains("incoming") OrElse
                                   normalized.Contains("connected") OrElse
                                   normalized.Contains("вызов") OrElse
                                   normalized.Contains("вход")

        ' Visibility is captured before any change so the compact layout is recomputed only when
        ' something actually toggled, and only while the dialpad is collapsed.
        Dim wasBannerVisible As Boolean = _callBannerPanel.Visible
        Dim wasSecondLineVisible As Boolean = _secondLinePanel IsNot Nothing AndAlso _secondLinePanel.Visible
        Dim wasNumberPanelVisible As Boolean = _numberPanel IsNot Nothing AndAlso _numberPanel.Visible

        If _numberPanel IsNot Nothing Then _numberPanel.Visible = Not isActive
        If txtNumber IsNot Nothing Then txtNumber.Visible = Not isActive
        If pnlNumberLine IsNot Nothing Then pnlNumberLine.Visible = Not isActive

        Dim isNumberPanelVisible As Boolean = _numberPanel IsNot Nothing AndAlso _numberPanel.Visible

        ' When the banner is inactive it is hidden, the remembered dial number and the second-line
        ' input are cleared, and the method returns before any banner text is built.
        If Not isActive Then
            _callBannerPanel.Visible = False
            _lastDialNumberForBanner = ""
            If _secondLinePanel IsNot Nothing Then
                _secondLinePanel.Visible = False
            End If
            If _secondLineInput IsNot Nothing Then
                _secondLineInput.Clear()
            End If
            If _dialpadCollapsed AndAlso (wasBannerVisible <> _callBannerPanel.Visible OrElse
                                          wasNumberPanelVisible <> isNumberPanelVisible OrElse
                                          wasSecondLineVisible) Then
                UpdateCompactLayout(True)
            End If
            Return
        End If

        ' Fallback chain for the number: the service's current number, then the active-call label,
        ' then the dial box, then the remembered banner number. An empty value or "-" moves on to
        ' the next source.
        Dim numberText As String = ""
        If _sipService IsNot Nothing Then
            numberText = _sipService.CurrentCallNumber
        End If
        If String.IsNullOrWhiteSpace(numberText) OrElse numberText = "-" Then
            numberText = lblActiveNumber.Text
        End If
        If String.IsNullOrWhiteSpace(numberText) OrElse numberText = "-" Then
            numberText = GetDialNumberText()
        End If
        If String.IsNullOrWhiteSpace(numberText) OrElse numberText = "-" Then
            numberText = _lastDialNumberForBanner
        End If

        ' Conference overrides the status keywords. "hold" is tested last, so status text that
        ' also contains "connected" shows as a conversation.
        Dim statusText As String = currentText
        If _sipService IsNot Nothing AndAlso _sipService.IsConferenceActive Then
            statusText = "Конференция"
        ElseIf normalized.Contains("calling") Then
            statusText = "Вызывает"
        ElseIf normalized.Contains("incoming") Then
            statusText = "Входящий"
        ElseIf normalized.Contains("connected") Then
            statusText = "Разговор"
        ElseIf normalized.Contains("hold") Then
            statusText = "На удержании"
        End If

        Dim durationText As String = If(lblActiveDuration IsNot Nothing, lblActiveDuration.Text, "")
        ' The duration is appended only when it is shown and is not "00:00". For example,
        ' "Разговор" becomes "Разговор  01:23".
        If Not String.IsNullOrWhiteSpace(durationText) AndAlso durationText <> "00:00" Then
            statusText = $"{statusText}  {durationText}"
        End If

        numberText = NormalizeDisplayCallNumber(numberText)
        _callBannerNumber.Text = numberText
        _callBannerStatus.Text = statusText
        ' On this path the second-line panel is kept hidden, and its input is disabled and
        ' cleared.
        Dim showSecondLine As Boolean = False
        If _secondLinePanel IsNot Nothing Then
            _secondLinePanel.Visible = showSecondLine
            If _secondLineInput IsNot Nothing Then
                _secondLineInput.Enabled = showSecondLine
            End If
            If Not showSecondLine AndAlso _secondLineInput IsNot Nothing Then
                _secondLineInput.Clear()
            End If
        End If
        _callBannerPanel.Visible = True

        If _dialpadCollapsed AndAlso (wasBannerVisible <> _callBannerPanel.Visible OrElse
                                      wasNumberPanelVisible <> isNumberPanelVisible OrElse
                                      wasSecondLineVisible <> showSecondLine) Then
            UpdateCompactLayout(True)
        End If
    End Sub

    ''' <summary>
    ''' Ticks while no call is active do nothing, so the active-call labels keep their last values
    ''' until something else calls RefreshActiveCallView.
    ''' </summary>
    Private Sub tmrCallDuration_Tick(sender As Object, e As EventArgs) Handles tmrCallDuration.Tick
        If _sipService IsNot Nothing AndAlso _sipService.IsCallActive Then
            RefreshActiveCallView()
        End If
    End Sub

    ''' <summary>
    ''' Idempotent thanks to the flag. A second pass would stack another SizeChanged handler on
    ''' every panel. Layout runs before the fills are sized because UpdateStatsBar reads the widths
    ''' of the tracks.
    ''' </summary>
    Private Sub InitializeStatsBars()
        If _statsBarsInitialized Then Return
        _statsBarsInitialized = True

        ConfigureStatsBar(pnlStatsIncomingTrack, pnlStatsIncomingFill)
        ConfigureStatsBar(pnlStatsOutgoingTrack, pnlStatsOutgoingFill)
        ConfigureStatsBar(pnlStatsWorkTrack, pnlStatsWorkFill)

        AddHandler pnlViewStats.SizeChanged, Sub() LayoutStatsView()
        LayoutStatsView()
        UpdateStatsBarsFromProgress()
    End Sub

    ''' <summary>
    ''' The fill is parented inside the track at its origin, so only the fill's width has to change
    ''' to show progress.
    ''' </summary>
    Private Sub ConfigureStatsBar(track As Panel, fill As Panel)
        If track Is Nothing OrElse fill Is Nothing Then Return
        If Not track.Controls.Contains(fill) Then
            track.Controls.Add(fill)
        End If
        fill.Location = New Point(0, 0)
        fill.Height = track.Height

        ' Rounded regions are rebuilt on each resize because a region keeps the shape it was
        ' given. The radius is at least 2 px at any scale.
        Dim cornerRadius As Integer = Math.Max(2, ScalePx(3))
        AddHandler track.SizeChanged, Sub() ApplyRoundedRegion(track, cornerRadius)
        AddHandler fill.SizeChanged, Sub() ApplyRoundedRegion(fill, cornerRadius)

        ApplyRoundedRegion(track, cornerRadius)
        ApplyRoundedRegion(fill, cornerRadius)
    End Sub

    Private Sub LayoutStatsView()
        If pnlViewStats Is Nothing OrElse pnlViewStats.Width <= 0 Then Return

        ' Margins and gaps are unscaled pixel counts: left 20, row gap
        ' 10, top gap 12.
        Dim leftMargin As Integer = ScalePx(20)
        ' At scale 1 on a 400 px panel, bars are 400 - 20 - 30 = 350 px wide and separators 400 -
        ' 40 = 360 px. Both are floored at 60 px on narrow panels.
        Dim rightMargin As Integer = ScalePx(30)
        Dim barHeight As Integer = Math.Max(4, ScalePx(6))
        Dim barGap As Integer = ScalePx(6)
        Dim rowGap As Integer = ScalePx(10)
        Dim topGap As Integer = ScalePx(12)
        Dim barWidth As Integer = Math.Max(60, pnlViewStats.Width - leftMargin - rightMargin)
        Dim separatorWidth As Integer = Math.Max(60, pnlViewStats.Width - leftMargin * 2)

        If lblShiftStartLabel IsNot Nothing Then lblShiftStartLabel.Left = leftMargin
        If lblShiftStartTime IsNot Nothing Then lblShiftStartTime.Left = leftMargin
        If pnlStatSep1 IsNot Nothing Then
            pnlStatSep1.Left = leftMargin
            pnlStatSep1.Width = separatorWidth
        End If
        If pnlStatSep2 IsNot Nothing Then
            pnlStatSep2.Left = leftMargin
            pnlStatSep2.Width = separatorWidth
        End If
        If lblStatsCalls IsNot Nothing Then lblStatsCalls.Left = leftMargin
        AlignStatRow(lblStatsCalls, lblCallsTotal, lblStatsCalls.Top, leftMargin, pnlViewStats.Width, rightMargin)

        ' Rows are stacked top to bottom, each positioned from the Bottom of the control above it.
        ' When a control is missing, a scaled fixed offset is used instead.
        Dim currentTop As Integer = If(lblStatsCalls IsNot Nothing, lblStatsCalls.Bottom + rowGap, ScalePx(140))
        AlignStatRow(lblStatsIncoming, lblIncomingCount, currentTop, leftMargin, pnlViewStats.Width, rightMargin)
        LayoutStatBar(pnlStatsIncomingTrack, lblStatsIncoming, leftMargin, barWidth, barHeight, barGap)

        currentTop = If(pnlStatsIncomingTrack IsNot Nothing, pnlStatsIncomingTrack.Bottom + rowGap, currentTop + ScalePx(28))
        AlignStatRow(lblStatsOutgoing, lblOutgoingCount, currentTop, leftMargin, pnlViewStats.Width, rightMargin)
        LayoutStatBar(pnlStatsOutgoingTrack, lblStatsOutgoing, leftMargin, barWidth, barHeight, barGap)

        If pnlStatSep3 IsNot Nothing Then
            pnlStatSep3.Left = leftMargin
            pnlStatSep3.Width = separatorWidth
            pnlStatSep3.Top = If(pnlStatsOutgoingTrack IsNot Nothing, pnlStatsOutgoingTrack.Bottom + topGap, pnlStatSep3.Top)
        End If

        currentTop = If(pnlStatSep3 IsNot Nothing, pnlStatSep3.Bottom + rowGap, currentTop + ScalePx(38))
        AlignStatRow(lblStatsWork, lblWorkTotal, currentTop, leftMargin, pnlViewStats.Width, rightMargin)
        LayoutStatBar(pnlStatsWorkTrack, lblStatsWork, leftMargin, barWidth, barHeight, barGap)

        ' The pie host takes the height left between its top and the footer, minus 8 px. If
        ' nothing is left, it falls back to a scaled 230 px. Auto-scroll is turned off, so the
        ' view does not get scroll bars from this layout.
        If pnlPieHost IsNot Nothing Then
            pnlPieHost.Left = leftMargin
            pnlPieHost.Width = separatorWidth
            pnlPieHost.Top = If(pnlStatsWorkTrack IsNot Nothing, pnlStatsWorkTrack.Bottom + topGap, pnlPieHost.Top)

            Dim footerHeight As Integer = If(lblUpdatedFooter IsNot Nothing, lblUpdatedFooter.Height, 0)
            Dim availableHeight As Integer = pnlViewStats.Height - pnlPieHost.Top - footerHeight - ScalePx(8)

            pnlViewStats.AutoScroll = False
            pnlViewStats.AutoScrollMinSize = Drawing.Size.Empty

            If availableHeight > 0 Then
                pnlPieHost.Height = availableHeight
            Else
                pnlPieHost.Height = ScalePx(230)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The title sits at the row's left edge. The value label is centred vertically against it and
    ''' right-aligned to the margin, but never placed left of rowLeft. A 20 px title with a 14 px
    ''' value gives the value a 3 px downward offset.
    ''' </summary>
    Private Sub AlignStatRow(title As Label, valueLabel As Label, rowTop As Integer, rowLeft As Integer, parentWidth As Integer, rightMargin As Integer)
        If title IsNot Nothing Then
            title.Left = rowLeft
            title.Top = rowTop
        End If
        If valueLabel IsNot Nothing Then
            Dim valueTop As Integer = rowTop
            If title IsNot Nothing Then
                valueTop += Math.Max(0, (title.Height - valueLabel.Height) \ 2)
            End If
            valueLabel.Top = valueTop
            valueLabel.Left = Math.Max(rowLeft, parentWidth - valueLabel.Width - rightMargin)
        End If
    End Sub

    ''' <summary>
    ''' The bar goes `gap` pixels below its title. Without a title it keeps its current top and only
    ''' gets its left, width and height set.
    ''' </summary>
    Private Sub LayoutStatBar(track As Panel, title As Label, barLeft As Integer, barWidth As Integer, barHeight As Integer, gap As Integer)
        If track Is Nothing Then Return
        Dim barTop As Integer = If(title IsNot Nothing, title.Bottom + gap, track.Top)
        track.Left = barLeft
        track.Top = barTop
        track.Width = barWidth
        track.Height = barHeight
    End Sub

    ''' <summary>
    ''' The progress bars are the data source: each panel pair copies the Value and Maximum of its
    ''' progress bar.
    ''' </summary>
    Private Sub UpdateStatsBarsFromProgress()
        If pbStatsIncoming IsNot Nothing Then
            UpdateStatsBar(pnlStatsIncomingTrack, pnlStatsIncomingFill, pbStatsIncoming.Value, pbStatsIncoming.Maximum)
        End If
        If pbStatsOutgoing IsNot Nothing Then
            UpdateStatsBar(pnlStatsOutgoingTrack, pnlStatsOutgoingFill, pbStatsOutgoing.Value, pbStatsOutgoing.Maximum)
        End If
        If pbStatsWork IsNot Nothing Then
            UpdateStatsBar(pnlStatsWorkTrack, pnlStatsWorkFill, pbStatsWork.Value, pbStatsWork.Maximum)
        End If
    End Sub

    ''' <summary>
    ''' Value is clamped to 0..max, and max is at least 1, so a zero maximum cannot divide by zero.
    ''' For a 350 px track, 3 of 10 gives 105 px. 1 of 500 gives 0.7 px, which rounds to 1 and is
    ''' raised to 2 px so a non-zero value stays visible. A track with no size gets a zero-width
    ''' fill.
    ''' </summary>
    Private Sub UpdateStatsBar(track As Panel, fill As Panel, value As Integer, maximum As Integer)
        If track Is Nothing OrElse fill Is Nothing Then Return
        If track.Width <= 0 OrElse track.Height <= 0 Then
            fill.Width = 0
            Return
        End If

        Dim safeMax As Integer = Math.Max(1, maximum)
        Dim safeValue As Integer = Math.Max(0, Math.Min(value, safeMax))
        Dim fraction As Double = safeValue / safeMax
        Dim targetWidth As Integer = CInt(track.Width * fraction)
        If safeValue > 0 AndAlso targetWidth < 2 Then targetWidth = 2

        fill.Width = targetWidth
        fill.Height = track.Height
    End Sub

End Class
