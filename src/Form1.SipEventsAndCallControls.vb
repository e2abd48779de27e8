' Handles the form's side of the SIP service: status, registration, call start, end and cancel,
' error and audio-mute events. Handlers raised off the UI thread are marshalled with BeginInvoke,
' then refresh the status label, the main and banner buttons, the call-duration timer, history,
' stats and call tagging. The registration state and presence status are cached in fields and
' together pick the registration card text, dot colour and quick-register button. Alongside this
' it shows queue popups, launches an external URL or program with placeholder values escaped for
' that target, and runs a cancellable timeout while an incoming call rings.
Imports System.Threading
Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Waiting callers in display order; BuildWaitingRows turns each one into a four-cell row.
    ''' </summary>
    Private _queueWaitingItems As New List(Of QueueCaller)
    Private _queueMissedItems As New List(Of MissedCallEntry)
    ''' <summary>
    ''' Stays Nothing until ApplyQueueWaitingCount stores a count, which is always clamped to zero
    ''' or more.
    ''' </summary>
    Private _queueWaitingCountOverride As Integer?
    ''' <summary>
    ''' Last registration state received from the service; ApplyPresenceUi and
    ''' GetRegistrationUnavailableMessage both switch on it.
    ''' </summary>
    Private _registrationUiState As OmniPhone.Services.SipRegistrationState
    ''' <summary>
    ''' Changed only through UpdateTaggingEnabled, which acts only when the value actually flips.
    ''' </summary>
    Private _taggingEnabled As Boolean
    Private Const CallTagPopupWidth As Integer = 420
    Private Const CallTagPopupHeight As Integer = 520
    Private Const TaggingHangupPollMs As Integer = 200
    Private _audioService As OmniPhone.Services.AudioService
    Private _historyService As OmniPhone.Services.CallHistoryService
    ''' <summary>
    ''' Source for the pending ring timeout. StartIncomingRingTimeout replaces it, and
    ''' CancelIncomingRingTimeout cancels, disposes and clears it, so at most one timeout is
    ''' pending.
    ''' </summary>
    Private _incomingRingCts As CancellationTokenSource
    ''' <summary>
    ''' DoUnregister sets this to Offline, and UpdateRegistrationStatus moves it from Offline to
    ''' Online once registered; Away is kept as it is.
    ''' </summary>
    Private _presenceStatus As PresenceStatus
    Private _accountLabel As Label
    ''' <summary>
    ''' The banner buttons may be Nothing, so every style update checks each of them before touching
    ''' it.
    ''' </summary>
    Private _btnBannerMute As Button
    Private _btnBannerHold As Button
    Private _btnBannerConference As Button
    ''' <summary>
    ''' Reset to empty in OnSipCallEnded once the service reports no active call.
    ''' </summary>
    Private _lastDialNumberForBanner As String

    ''' <summary>
    ''' Started when a call starts, and stopped on call end only if no other call is still active;
    ''' callers use ?. because it may not be created.
    ''' </summary>
    Private WithEvents tmrCallDuration As System.Windows.Forms.Timer

    ''' <summary>
    ''' Negative input clamps to 0, and minutes are never wrapped into hours. For example, 125 gives
    ''' "02:05" and 3725 gives "62:05".
    ''' </summary>
    Private Function FormatSeconds(totalSeconds As Integer) As String
        Dim safe = Math.Max(0, totalSeconds)
        Dim minutes = safe \ 60
        Dim seconds = safe Mod 60
        Return $"{minutes:00}:{seconds:00}"
    End Function

    ''' <summary>
    ''' Cell order (position, number, wait, queue) matches the four-column layout ShowQueuePopup
    ''' picks for the queue title.
    ''' </summary>
    Private Function BuildWaitingRows() As List(Of String())
        Dim rows As New List(Of String())
        For Each item In _queueWaitingItems
            rows.Add({item.Position.ToString(), item.CallerNumber, FormatSeconds(item.WaitSeconds), item.QueueName})
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Three cells (time, number, wait) to match the three-column missed-call layout.
    ''' </summary>
    Private Function BuildMissedRows() As List(Of String())
        Dim rows As New List(Of String())
        For Each item In _queueMissedItems
            rows.Add({item.TimeLabel, item.Number, FormatSeconds(item.WaitSeconds)})
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Builds a modeless details list owned by this form. The title picks the column set, the first
    ''' cell of each row becomes the item text and the remaining cells become subitems.
    ''' </summary>
    Private Sub ShowQueuePopup(title As String, rows As List(Of String()))
        Dim popup As New Form With {
            .Text = title,
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(520, 420),
            .MaximizeBox = False,
            .MinimizeBox = False
        }
        Dim listView As New ListView With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .BorderStyle = BorderStyle.None
        }
        ' The comparison is ordinal and ignores case; any other title gets the three-column
        ' missed-call layout.
        If String.Equals(title, "Очередь", StringComparison.OrdinalIgnoreCase) Then
            listView.Columns.Add("Позиция", ScalePx(70), HorizontalAlignment.Left)
            listView.Columns.Add("Номер", ScalePx(180), HorizontalAlignment.Left)
            listView.Columns.Add("Ожидание", ScalePx(90), HorizontalAlignment.Left)
            listView.Columns.Add("Очередь", ScalePx(120), HorizontalAlignment.Left)
        Else
            listView.Columns.Add("Время", ScalePx(80), HorizontalAlignment.Left)
            listView.Columns.Add("Номер", ScalePx(200), HorizontalAlignment.Left)
            listView.Columns.Add("Ожидание", ScalePx(90), HorizontalAlignment.Left)
        End If
        If rows IsNot Nothing Then
            For Each row In rows
                ' A ListViewItem needs a first cell for its text, so rows that are null or empty
                ' are skipped rather than shown blank.
                If row Is Nothing OrElse row.Length = 0 Then Continue For
                Dim item As New ListViewItem(row(0))
                For i = 1 To row.Length - 1
                    item.SubItems.Add(row(i))
                Next
                listView.Items.Add(item)
            Next
        End If
        popup.Controls.Add(listView)
        ' Show(Me) makes this form the owner without blocking it; the popup is not disposed here
        ' and lives until the user closes it.
        popup.Show(Me)
    End Sub

    ''' <summary>
    ''' Clamps first so a negative count from the caller shows as zero in the summary.
    ''' </summary>
    Private Sub ApplyQueueWaitingCount(count As Integer)
        _queueWaitingCountOverride = Math.Max(0, count)
        UpdateQueueSummary()
    End Sub

    ''' <summary>
    ''' Does nothing when the feature is off or the path is blank, and swallows every exception, so
    ''' a bad setting never reaches call handling. A path with an http or https scheme is treated as
    ''' a URL; anything else is treated as a local program with a command line.
    ''' </summary>
    Private Sub LaunchExternalApp(callerDisplay As String, callId As String, evt As String)
        Try
            If Not _externalAppEnabled Then Exit Sub
            Dim path As String = _externalAppPath
            If String.IsNullOrWhiteSpace(path) Then Exit Sub

            Dim callTime As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
            ' Always inbound here, whatever the event is.
            Dim direction As String = "inbound"
            Dim args As String = If(_externalAppArgs, "")

            ' Placeholder names usable in the path or arguments, written as {caller}, {call_id},
            ' {account}, {server}, {event}, {time} and {direction}. Null inputs become empty
            ' strings.
            Dim values As New Dictionary(Of String, String) From {
                {"caller", If(callerDisplay, "")},
                {"call_id", If(callId, "")},
                {"account", If(_sipUser, "")},
                {"server", If(_sipServer, "")},
                {"event", If(evt, "")},
                {"time", callTime},
                {"direction", direction}
            }

            ' URL substitution percent-encodes each value with Uri.EscapeDataString, so a caller
            ' "a b" becomes "a%20b". Unknown braces are left as they are.
            Dim urlRepl As Func(Of String, String) =
                Function(v As String)
                    Dim out = v
                    For Each kvp In values
                        out = out.Replace("{" & kvp.Key & "}", Uri.EscapeDataString(kvp.Value))
                    Next
                    Return out
                End Function

            If path.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
               path.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                Dim url As String = urlRepl(path)
                If Not String.IsNullOrWhiteSpace(args) Then url &= urlRepl(args)
                ' Shell execute hands the URL to the system's default handler, normally the
                ' browser; the file-exists check below never applies to URLs.
                Process.Start(New ProcessStartInfo With {.FileName = url, .UseShellExecute = True})
                Exit Sub
            End If

            ' The command line uses quoting and backslash rules instead of percent-encoding,
            ' because the target program parses it as arguments.
            If Not String.IsNullOrWhiteSpace(args) Then args = ExpandArgumentTemplate(args, values)

            ' A missing executable exits quietly, after the arguments were already expanded.
            If Not File.Exists(path) Then Exit Sub

            Process.Start(New ProcessStartInfo With {
                .FileName = path,
                .Arguments = args,
                .UseShellExecute = True
            })
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Scans the template once and tracks whether the current position is inside double quotes,
    ''' toggled by each literal quote in the template. Substituted text is appended without being
    ''' rescanned, so quotes inside a value never flip that state. At a '{', the first key whose
    ''' full token matches wins; an unmatched '{' such as "{foo}" is copied literally. Example: "-n
    ''' {caller}" with caller "a b" gives -n "a b", while "\"{caller}\"" gives "a b" with no extra
    ''' quotes.
    ''' </summary>
    Private Shared Function ExpandArgumentTemplate(template As String, values As Dictionary(Of String, String)) As String
        Dim sb As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        While i < template.Length
            Dim c As Char = template(i)
            If c = "{"c Then
                Dim matched As Boolean = False
                For Each kvp In values
                    Dim token As String = "{" & kvp.Key & "}"
                    ' Bounds check first so a token running past the end of the template is never
                    ' compared.
                    If i + token.Length <= template.Length AndAlso String.CompareOrdinal(template, i, token, 0, token.Length) = 0 Then
                        sb.Append(EscapeArgumentValue(kvp.Value, inQuotes))
                        i += token.Length
                        matched = True
                        Exit For
                    End If
                Next
                ' The token has been consumed, so its opening brace must not be appended by the
                ' shared code below.
                If matched Then Continue While
            ElseIf c = """"c Then
                inQuotes = Not inQuotes
            End If
            sb.Append(c)
            i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Escapes a value using the usual Windows command-line rules: backslashes matter only before a
    ''' quote. A run of n backslashes followed by a quote becomes 2n+1 backslashes and the quote.
    ''' Outside quotes, a value is wrapped in quotes only if it has whitespace or a quote. Example:
    ''' a\"b becomes "a\\\"b". An empty value outside quotes yields nothing, so it adds no argument.
    ''' </summary>
    Private Shared Function EscapeArgumentValue(value As String, inQuotes As Boolean) As String
        Dim v As String = If(value, "")
        Dim needsQuotes As Boolean = Not inQuotes AndAlso v.Any(Function(ch) Char.IsWhiteSpace(ch) OrElse ch = """"c)
        Dim sb As New System.Text.StringBuilder()
        Dim backslashes As Integer = 0
        For Each ch As Char In v
            If ch = "\"c Then
                backslashes += 1
            ElseIf ch = """"c Then
                ' 2n backslashes keep the n literal ones, and the extra one escapes the quote so
                ' it stays part of the value.
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(ch)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(ch)
                backslashes = 0
            End If
        Next
        ' Trailing backslashes are doubled only when a closing quote follows them. For example,
        ' C:\dir\ stays as is when bare, but becomes C:\dir\\ when quoted, so the closing quote is
        ' not escaped.
        sb.Append("\"c, If(inQuotes OrElse needsQuotes, backslashes * 2, backslashes))
        If needsQuotes Then Return """" & sb.ToString() & """"
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Callable from any thread. It stops the ringtone and closes the current incoming form right
    ''' away, then on the UI thread cancels the ring timeout, closes any IncomingCallForm still
    ''' open, greys the status label and refreshes the call view. All errors are swallowed.
    ''' </summary>
    Private Sub StopIncomingRingingUI(statusText As String)
        Try
            IncomingCallForm.StopAnyRingtone()
            Dim form = IncomingCallForm.CurrentInstance
            If form IsNot Nothing Then
                Try
                    form.ForceCloseFromAnyThread()
                Catch
                End Try
            End If

            If InvokeRequired Then
                BeginInvoke(New Action(Sub()
                                           Try
                                               CancelIncomingRingTimeout()
                                               ' The open-forms lookup also catches an incoming
                                               ' form that CurrentInstance did not return.
                                               Dim f = Application.OpenForms.OfType(Of IncomingCallForm)().FirstOrDefault()
                                               If f IsNot Nothing Then f.ForceCloseFromAnyThread()
                                               lblStatus.Text = statusText
                                               lblStatus.BackColor = Color.Gray
                                               RefreshActiveCallView()
                                           Catch
                                           End Try
                                       End Sub))
                Return
            End If

            CancelIncomingRingTimeout()
            Dim incomingForm = Application.OpenForms.OfType(Of IncomingCallForm)().FirstOrDefault()
            If incomingForm IsNot Nothing Then incomingForm.ForceCloseFromAnyThread()
            lblStatus.Text = statusText
            lblStatus.BackColor = Color.Gray
            RefreshActiveCallView()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Cancels any earlier timeout first so only the newest ring can time out. After the delay, if
    ''' the ring was not cancelled and the service still reports an incoming call, the UI thread
    ''' stops ringing and marks the call unanswered, but only if no call became active in the
    ''' meantime.
    ''' </summary>
    Private Sub StartIncomingRingTimeout()
        CancelIncomingRingTimeout()
        _incomingRingCts = New CancellationTokenSource()
        ' Captured locally so the task keeps checking its own source even after the field is
        ' replaced or cleared.
        Dim token = _incomingRingCts.Token

        Task.Run(Async Function()
                     Try
                         ' Cancelling during the delay throws TaskCanceledException, which the
                         ' empty Catch absorbs, so a cancelled ring ends here silently.
                         Await Task.Delay(AppSettings.RingTimeoutMs, token)
                         If token.IsCancellationRequested Then Return

                         ' With no service the incoming-call check is skipped, but the UI action
                         ' then does nothing because its condition needs a service.
                         If _sipService IsNot Nothing Then
                             If _sipService.HasIncomingCall = False Then Return
                         End If

                         Me.BeginInvoke(New Action(Sub()
                                                       If (_sipService IsNot Nothing AndAlso _sipService.IsCallActive = False) Then
                                                           IncomingCallForm.StopAnyRingtone()
                                                           Dim f = Application.OpenForms.OfType(Of IncomingCallForm)().FirstOrDefault()
                                                           If f IsNot Nothing Then f.ForceCloseFromAnyThread()
                                                           Me.lblStatus.Text = "Nobody answering"
                                                           Me.lblStatus.BackColor = Color.IndianRed
                                                       End If
                                                   End Sub))
                     Catch
                     End Try
                 End Function, token)
    End Sub

    ''' <summary>
    ''' Dispose follows Cancel, and the field is then cleared, so repeated calls and calls with
    ''' nothing pending do nothing.
    ''' </summary>
    Private Sub CancelIncomingRingTimeout()
        Try
            If _incomingRingCts IsNot Nothing Then
                _incomingRingCts.Cancel()
                _incomingRingCts.Dispose()
                _incomingRingCts = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The clicked button's text is the digit. It is always appended to the dial number, and during
    ''' a call it is also sent as DTMF, so in-call tones stay visible in the field.
    ''' </summary>
    Private Sub BtnDialpad_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn1.Click, btn2.Click, btn3.Click, btn4.Click, btn5.Click, btn6.Click, btn7.Click, btn8.Click, btn9.Click, btnStar.Click, btn0.Click, btnHash.Click

        Dim clickedBtn As Button = CType(sender, Button)
        Dim digit As String = clickedBtn.Text
        Dim currentNum = GetDialNumberText()


        SetDialNumber(currentNum + digit)


        If _sipService IsNot Nothing AndAlso _sipService.HasActiveCall Then
            _sipService.SendDTMF(digit)
        End If


        ' Focuses the field only when it can take input, and puts the caret at the end so typing
        ' continues after the appended digit.
        If txtNumber IsNot Nothing AndAlso txtNumber.Visible AndAlso txtNumber.Enabled AndAlso Not txtNumber.ReadOnly Then
            txtNumber.Focus()
            txtNumber.SelectionStart = txtNumber.TextLength
            txtNumber.SelectionLength = 0
        End If
    End Sub

    ''' <summary>
    ''' A missing audio service counts as unmuted. The main button and the banner button use
    ''' different palettes for the same state.
    ''' </summary>
    Private Sub UpdateMuteButtonStyle()
        Dim normalColor As Color = AppTheme.BlueDark
        Dim muted = If(_audioService IsNot Nothing, _audioService.IsMuted, False)
        btnMute.BackColor = If(muted, Color.Red, normalColor)
        If _btnBannerMute IsNot Nothing Then
            _btnBannerMute.BackColor = If(muted, AppTheme.RedDanger, Color.FromArgb(245, 245, 245))
            _btnBannerMute.ForeColor = If(muted, Color.White, Color.FromArgb(80, 80, 80))
        End If
    End Sub

    ''' <summary>
    ''' Does nothing without an active call or while a conference is running, matching
    ''' UpdateHoldButtonStyle, which disables hold during a conference.
    ''' </summary>
    Public Sub ToggleHold()
        Try
            If _sipService Is Nothing OrElse Not _sipService.IsCallActive Then Return
            If _sipService.IsConferenceActive Then Return

            _sipService.ToggleHold()
            UpdateHoldButtonStyle()
            RefreshActiveCallView()
        Catch ex As Exception
            MessageBox.Show("Hold Error: " & ex.Message)
        End Try
    End Sub

    Private Sub btnHold_Click(sender As Object, e As EventArgs) Handles btnHold.Click
        ToggleHold()
    End Sub

    ''' <summary>
    ''' Needs only an active call. UpdateHoldButtonStyle is called because it also refreshes the
    ''' conference buttons.
    ''' </summary>
    Public Sub ToggleConference()
        Try
            If _sipService Is Nothing OrElse Not _sipService.IsCallActive Then Return
            _sipService.ToggleConference()
            UpdateHoldButtonStyle()
            RefreshActiveCallView()
        Catch ex As Exception
            MessageBox.Show("Conference Error: " & ex.Message)
        End Try
    End Sub

    Private Sub btnConference_Click(sender As Object, e As EventArgs) Handles btnConference.Click
        ToggleConference()
    End Sub

    ''' <summary>
    ''' The label reads SWAP when a held call exists alongside the current one. Red shows only for a
    ''' plain hold: with hold active and no other held call the button is red HOLD, and with a held
    ''' call it is SWAP in the normal colour. It ends by updating the conference buttons, so callers
    ''' refresh both.
    ''' </summary>
    Private Sub UpdateHoldButtonStyle()
        Dim normalColor As Color = AppTheme.BlueDark
        Dim hasHeldCall = _sipService IsNot Nothing AndAlso _sipService.HasHeldCall
        Dim holdActive = If(_sipService IsNot Nothing, _sipService.IsHoldActive, False)
        Dim conferenceActive = _sipService IsNot Nothing AndAlso _sipService.IsConferenceActive

        btnHold.Text = If(hasHeldCall, "SWAP", "HOLD")
        btnHold.BackColor = If(holdActive AndAlso Not hasHeldCall, Color.Red, normalColor)
        btnHold.Enabled = Not conferenceActive

        If _btnBannerHold IsNot Nothing Then
            _btnBannerHold.Text = If(hasHeldCall, "SWAP", "HOLD")
            _btnBannerHold.BackColor = If(holdActive AndAlso Not hasHeldCall, AppTheme.RedDanger, Color.FromArgb(245, 245, 245))
            _btnBannerHold.ForeColor = If(holdActive AndAlso Not hasHeldCall, Color.White, Color.FromArgb(80, 80, 80))
            _btnBannerHold.Enabled = Not conferenceActive
        End If

        UpdateConferenceButtonState()
    End Sub

    ''' <summary>
    ''' CONF/SPLIT shows only while a held call exists, so there are two legs to merge; the SPLIT
    ''' label and green colour mean a conference is running.
    ''' </summary>
    Private Sub UpdateConferenceButtonState()
        Dim hasHeldCall = _sipService IsNot Nothing AndAlso _sipService.HasHeldCall
        Dim conferenceActive = _sipService IsNot Nothing AndAlso _sipService.IsConferenceActive
        If btnConference IsNot Nothing Then
            btnConference.Visible = hasHeldCall
            btnConference.Enabled = hasHeldCall
            btnConference.Text = If(conferenceActive, "SPLIT", "CONF")
            btnConference.BackColor = If(conferenceActive, AppTheme.GreenSuccess, AppTheme.BlueDark)
            btnConference.ForeColor = Color.White
        End If

        If _btnBannerConference IsNot Nothing Then
            _btnBannerConference.Visible = hasHeldCall
            _btnBannerConference.Enabled = hasHeldCall
            _btnBannerConference.Text = If(conferenceActive, "SPLIT", "CONF")
            _btnBannerConference.BackColor = If(conferenceActive, AppTheme.GreenSuccess, Color.FromArgb(245, 245, 245))
            _btnBannerConference.ForeColor = If(conferenceActive, Color.White, Color.FromArgb(80, 80, 80))
        End If
    End Sub

    ''' <summary>
    ''' The isMuted argument is ignored; the style is read again from the audio service on the UI
    ''' thread.
    ''' </summary>
    Private Sub OnAudioMuteChanged(sender As Object, isMuted As Boolean)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() UpdateMuteButtonStyle()))
        Else
            UpdateMuteButtonStyle()
        End If
    End Sub

    Private Sub OnAudioError(sender As Object, message As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() MessageBox.Show(message, "Audio Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)))
        Else
            MessageBox.Show(message, "Audio Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub OnSipStatusChanged(sender As Object, e As OmniPhone.Services.SipStatusEventArgs) Handles _sipService.StatusChanged
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() UpdateSipStatus(e.Text, e.StatusColor)))
        Else
            UpdateSipStatus(e.Text, e.StatusColor)
        End If
    End Sub

    ''' <summary>
    ''' Updates the status label and the banner from the same text and colour, then refreshes the
    ''' call view.
    ''' </summary>
    Private Sub UpdateSipStatus(text As String, color As Color)

        lblStatus.Text = text
        lblStatus.BackColor = color
        UpdateStatusBanner(text, color)
        RefreshActiveCallView()
    End Sub

    Private Sub OnSipRegistrationChanged(sender As Object, isRegistered As Boolean) Handles _sipService.RegistrationChanged
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() HandleRegistrationChangedOnUi(isRegistered)))
        Else
            HandleRegistrationChangedOnUi(isRegistered)
        End If
    End Sub

    ''' <summary>
    ''' Both branches run the same steps, directly or marshalled. The active flag is read from the
    ''' service, dialing is cleared and the duration timer starts. Only non-outbound calls (a
    ''' Nothing event counts as one) switch the visible right panel to the Calls view. Tag
    ''' preparation runs on the thread pool only for primary inbound calls.
    ''' </summary>
    Private Sub OnSipCallStarted(sender As Object, e As OmniPhone.Services.CallEventArgs) Handles _sipService.CallStarted
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()
                                       _isCallActive = If(_sipService IsNot Nothing, _sipService.IsCallActive, False)
                                       _isDialing = False
                                       tmrCallDuration?.Start()
                                       UpdateHoldButtonStyle()
                                       UpdateMuteButtonStyle()
                                       RefreshActiveCallView()
                                       UpdateCallButtonState()
                                       If pnlRight IsNot Nothing AndAlso pnlRight.Visible Then
                                           If e Is Nothing OrElse Not IsOutboundCallEvent(e) Then
                                               SelectView(MainView.Calls)
                                           End If
                                       End If
                                       If e Is Nothing OrElse Not e.IsSecondary Then
                                           If Not IsOutboundCallEvent(e) Then
                                               Task.Run(Function() PrepareCallTaggingAsync())
                                           End If
                                       End If
                                   End Sub))
        Else
            _isCallActive = If(_sipService IsNot Nothing, _sipService.IsCallActive, False)
            _isDialing = False
            tmrCallDuration?.Start()
            UpdateHoldButtonStyle()
            UpdateMuteButtonStyle()
            RefreshActiveCallView()
            UpdateCallButtonState()
            If pnlRight IsNot Nothing AndAlso pnlRight.Visible Then
                If e Is Nothing OrElse Not IsOutboundCallEvent(e) Then
                    SelectView(MainView.Calls)
                End If
            End If
            If e Is Nothing OrElse Not e.IsSecondary Then
                If Not IsOutboundCallEvent(e) Then
                    Task.Run(Function() PrepareCallTaggingAsync())
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The end sound plays first, on the raising thread. The active flag comes from the service, so
    ''' if another leg is still up the timer keeps running and the banner number is kept. History is
    ''' reloaded only when that view is showing; stats are always refreshed.
    ''' </summary>
    Private Sub OnSipCallEnded(sender As Object, e As OmniPhone.Services.CallEventArgs) Handles _sipService.CallEnded
        Services.CallFeedbackService.PlayRemoteEndedSound(_callEndedSoundEnabled, e?.Status)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()
                                       _isCallActive = If(_sipService IsNot Nothing, _sipService.IsCallActive, False)
                                       _isDialing = False
                                       If Not _isCallActive Then _lastDialNumberForBanner = ""
                                       If _isCallActive Then
                                           tmrCallDuration?.Start()
                                       Else
                                           tmrCallDuration?.Stop()
                                       End If
                                       LogCallOutcome(e)
                                       HandleOutboundCallEnded(e)
                                       UpdateHoldButtonStyle()
                                       UpdateMuteButtonStyle()
                                       RefreshActiveCallView()
                                       UpdateCallButtonState()
                                       If _currentView = MainView.History Then RefreshHistoryView()
                                       RefreshStatsView()
                                   End Sub))
        Else
            _isCallActive = If(_sipService IsNot Nothing, _sipService.IsCallActive, False)
            _isDialing = False
            If Not _isCallActive Then _lastDialNumberForBanner = ""
            If _isCallActive Then
                tmrCallDuration?.Start()
            Else
                tmrCallDuration?.Stop()
            End If
            LogCallOutcome(e)
            HandleOutboundCallEnded(e)
            UpdateHoldButtonStyle()
            UpdateMuteButtonStyle()
            RefreshActiveCallView()
            UpdateCallButtonState()
            If _currentView = MainView.History Then RefreshHistoryView()
            RefreshStatsView()
        End If
        ' Checked on the raising thread; when marshalled, the UI update above is only queued, so
        ' the tagging task may start before it runs.
        If ShouldPromptForTag(e) Then
            Task.Run(Function() HandleCallTaggingAsync(e))
        End If
    End Sub

    ''' <summary>
    ''' Clears the service's incoming call and cancels the timeout before StopIncomingRingingUI.
    ''' That method repeats the cancel and ringtone stop, which is harmless because both are
    ''' guarded.
    ''' </summary>
    Private Sub OnSipCallCancelled(sender As Object, callerId As String) Handles _sipService.CallCancelled
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()

                                       If _sipService IsNot Nothing Then _sipService.ClearIncomingCall()
                                       CancelIncomingRingTimeout()

                                       IncomingCallForm.StopAnyRingtone()
                                       StopIncomingRingingUI("Call Cancelled")
                                   End Sub))
        Else
            If _sipService IsNot Nothing Then _sipService.ClearIncomingCall()
            CancelIncomingRingTimeout()
            IncomingCallForm.StopAnyRingtone()
            StopIncomingRingingUI("Call Cancelled")
        End If
    End Sub

    ''' <summary>
    ''' Number and direction fall back to the service's current call, or to "-" with no service. A
    ''' blank status is logged as "Ended", and the number is normalized before it is stored.
    ''' </summary>
    Private Sub LogCallOutcome(e As OmniPhone.Services.CallEventArgs)

        If _historyService IsNot Nothing Then
            Dim number As String = If(Not String.IsNullOrWhiteSpace(e.Number), e.Number, If(_sipService IsNot Nothing, _sipService.CurrentCallNumber, "-"))
            number = NormalizeDisplayCallNumber(number)
            Dim direction As String = If(Not String.IsNullOrWhiteSpace(e.Direction), e.Direction, If(_sipService IsNot Nothing, _sipService.CurrentCallDirection, "-"))
            Dim status As String = If(String.IsNullOrWhiteSpace(e.Status), "Ended", e.Status)
            _historyService.AddEntryWithDuration(direction, number, status, e.Duration)
        End If
    End Sub

    Private Sub OnSipErrorOccurred(sender As Object, errorMsg As String) Handles _sipService.ErrorOccurred
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() MessageBox.Show(errorMsg, "SIP Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)))
        Else
            MessageBox.Show(errorMsg, "SIP Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub OnSipRegistrationStateChanged(sender As Object, e As OmniPhone.Services.SipRegistrationStateEventArgs) Handles _sipService.RegistrationStateChanged
        ' A null event is ignored before marshalling.
        If e Is Nothing Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() ApplyRegistrationStateOnUi(e)))
            Return
        End If
        ApplyRegistrationStateOnUi(e)
    End Sub

    ''' <summary>
    ''' Registering leaves _isRegistered as it was. Disconnected, Reconnecting and Failed clear it,
    ''' and Failed also shows an error on the banner.
    ''' </summary>
    Private Sub ApplyRegistrationStateOnUi(e As OmniPhone.Services.SipRegistrationStateEventArgs)
        _registrationUiState = e.State
        Select Case e.State
            Case OmniPhone.Services.SipRegistrationState.Registered
                _isRegistered = True
            Case OmniPhone.Services.SipRegistrationState.Disconnected,
                     OmniPhone.Services.SipRegistrationState.Reconnecting,
                     OmniPhone.Services.SipRegistrationState.Failed
                _isRegistered = False
        End Select

        UpdateRegistrationStatus()

        If e.State = OmniPhone.Services.SipRegistrationState.Failed Then
            UpdateStatusBanner("Ошибка регистрации", Color.DarkRed)
        End If
    End Sub

    Private Sub UpdateRegistrationStatus()
        Dim activeColor = Color.FromArgb(60, 60, 60)
        Dim mutedColor = Color.FromArgb(140, 140, 140)
        ' Keeps a registered account from showing Offline; a chosen Away is left as it is.
        If _isRegistered AndAlso _presenceStatus = PresenceStatus.Offline Then
            _presenceStatus = PresenceStatus.Online
        End If
        ApplyPresenceUi(activeColor, mutedColor)
        UpdateStatusMenuChecks()
        RefreshProvisionedAccountLabel()
    End Sub

    ''' <summary>
    ''' Registering, Reconnecting and Failed override presence on the card; otherwise presence
    ''' decides. The button reads Unregister whenever registration is desired, even while still
    ''' connecting, so a click cancels an attempt in progress.
    ''' </summary>
    Private Sub ApplyPresenceUi(activeColor As Color, mutedColor As Color)
        Select Case _registrationUiState
            Case OmniPhone.Services.SipRegistrationState.Registering
                SetRegistrationCard("Подключение...", activeColor, AppTheme.OrangeWarning)
            Case OmniPhone.Services.SipRegistrationState.Reconnecting
                SetRegistrationCard("Переподключение...", activeColor, AppTheme.OrangeWarning)
            Case OmniPhone.Services.SipRegistrationState.Failed
                SetRegistrationCard("Ошибка регистрации", activeColor, AppTheme.RedDanger)
            Case Else
                If Not _isRegistered Then
                    SetRegistrationCard("Оффлайн", mutedColor, AppTheme.OfflineDot)
                Else
                    ApplyRegisteredPresence(activeColor, mutedColor)
                End If
        End Select

        Dim desired As Boolean = _sipService IsNot Nothing AndAlso _sipService.IsRegistrationDesired
        If _isRegistered OrElse desired Then
            btnQuickRegister.Text = "Unregister"
            btnQuickRegister.BackColor = AppTheme.RedDanger
        Else
            btnQuickRegister.Text = "Register"
            btnQuickRegister.BackColor = AppTheme.GreenSuccess
        End If
    End Sub

    Private Sub ApplyRegisteredPresence(activeColor As Color, mutedColor As Color)
        Select Case _presenceStatus
            Case PresenceStatus.Online
                SetRegistrationCard("Онлайн", activeColor, AppTheme.GreenSuccess)
            Case PresenceStatus.Away
                SetRegistrationCard("Отошел", activeColor, AppTheme.OrangeWarning)
            Case Else
                SetRegistrationCard("Оффлайн", mutedColor, AppTheme.OfflineDot)
        End Select
    End Sub

    Private Sub SetRegistrationCard(text As String, textColor As Color, dotColor As Color)
        lblRegStatus.Text = text
        lblRegStatus.ForeColor = textColor
        pnlOnlineDot.BackColor = dotColor
        UpdateAccountDot(dotColor)
    End Sub

    ''' <summary>
    ''' Unregisters if registered or if registration is desired. Otherwise it registers with the
    ''' stored credentials, using TCP when the transport setting is 1 and UDP for any other value.
    ''' Missing server or user opens the login only when chat is not already logged in.
    ''' </summary>
    Private Sub ToggleRegistration()
        Dim desired As Boolean = _sipService IsNot Nothing AndAlso _sipService.IsRegistrationDesired
        If _isRegistered OrElse desired Then
            DoUnregister()
        Else
            If String.IsNullOrWhiteSpace(_sipServer) OrElse String.IsNullOrWhiteSpace(_sipUser) Then
                If Not _isChatLoggedIn Then ShowChatLogin()
            Else
                DoRegister(_sipServer, _sipUser, _sipPassword, _sipPort, If(_sipTransportType = 1, "TCP", "UDP"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' When credentials are missing it opens the login unconditionally, unlike ToggleRegistration,
    ''' which skips that if chat is logged in.
    ''' </summary>
    Private Sub btnQuickRegister_Click(sender As Object, e As EventArgs) Handles btnQuickRegister.Click
        Dim desired As Boolean = _sipService IsNot Nothing AndAlso _sipService.IsRegistrationDesired
        If Not _isRegistered AndAlso Not desired Then
            If String.IsNullOrWhiteSpace(_sipServer) OrElse String.IsNullOrWhiteSpace(_sipUser) Then
                ShowChatLogin()
                Return
            End If
        End If
        ToggleRegistration()
    End Sub

    ''' <summary>
    ''' Presence is set to Offline before unregistering, and the registration UI is refreshed even
    ''' when Unregister throws.
    ''' </summary>
    Private Sub DoUnregister()
        Try
            _presenceStatus = PresenceStatus.Offline
            lblStatus.Text = "Отключение..."
            _sipService?.Unregister()
            UpdateRegistrationStatus()
        Catch ex As Exception
            MessageBox.Show("Ошибка отключения: " & ex.Message, "OmniPhone", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            UpdateRegistrationStatus()
        End Try
    End Sub

    ''' <summary>
    ''' Precedence is the SIP user, then the chat username, then a generic caption.
    ''' </summary>
    Private Sub RefreshProvisionedAccountLabel()
        If _accountLabel Is Nothing Then Return
        If Not String.IsNullOrWhiteSpace(_sipUser) Then
            _accountLabel.Text = _sipUser
        ElseIf _chatService IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_chatService.CurrentUsername) Then
            _accountLabel.Text = _chatService.CurrentUsername
        Else
            _accountLabel.Text = "Аккаунт"
        End If
    End Sub

    ''' <summary>
    ''' Registered and Disconnected both fall through to the generic connect-first message.
    ''' </summary>
    Private Function GetRegistrationUnavailableMessage() As String
        Select Case _registrationUiState
            Case OmniPhone.Services.SipRegistrationState.Registering
                Return "Подождите, выполняется подключение к SIP-серверу."
            Case OmniPhone.Services.SipRegistrationState.Reconnecting
                Return "Связь с SIP-сервером восстанавливается. Повторите звонок после подключения."
            Case OmniPhone.Services.SipRegistrationState.Failed
                Return "Не удалось зарегистрировать SIP-аккаунт. Повторите подключение."
            Case Else
                Return "Сначала подключите SIP-аккаунт."
        End Select
    End Function


    ''' <summary>
    ''' Acts only on a change. Disabling clears the tagging UI through Invoke, which blocks the
    ''' caller until the UI thread finishes; enabling changes only the flag here.
    ''' </summary>
    Private Sub UpdateTaggingEnabled(enabled As Boolean)
        If _taggingEnabled = enabled Then Return
        _taggingEnabled = enabled
        If Not enabled Then
            If InvokeRequired Then
                Invoke(New Action(Sub() DisableTaggingUi()))
            Else
                DisableTaggingUi()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides the panel, clears its contents and pending state, then releases the tagging lock.
    ''' </summary>
    Private Sub DisableTaggingUi()
        HideCallTagPanel()
        ClearCallTagUi()
        ClearPendingTaggingState()
        ApplyTaggingLockState(False)
    End Sub

End Class
