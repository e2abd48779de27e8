' Partial Form1 logic that fills the outbound-dialing panel and builds and refreshes a queue
' status panel. The outbound panel shows the campaign call window, retry delay options, per-field
' inputs, contact details, attempt history and wrap-up inputs, and it enables buttons from shared
' flags such as _outboundCallInProgress and _outboundAwaitingWrapup. RenderOutboundFields fills
' _outboundFieldInputs, which ApplyOutboundFieldValues and ClearOutboundWrapupInputs then read, so
' the fields must be rendered before values are applied or cleared. For the queue panel,
' StartQueueStatusPolling drives refreshes, and ApplyQueueDetails flattens callers into
' _queueWaitingItems. UpdateQueueSummary and UpdateQueueLists then marshal to the UI thread with
' BeginInvoke, and only as many rows as fit in the list's height are drawn.
Imports System.Drawing.Drawing2D
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports OmniPhone.Services
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Dsp
Imports System.Windows
Imports System.Net.Sockets
Imports SIPSorcery.Net
Imports SIPSorceryMedia.Abstractions
Imports SIPSorceryMedia.Windows

Partial Public Class Form1
    Inherits Form
    ''' <summary>
    ''' Builds the call-window caption. When both times are blank it shows the not-set text;
    ''' otherwise it shows start and end, using "--:--" for a missing side. A day list is appended
    ''' when one is present, so start "09:00", no end and days "0,4" give "Окно: 09:00 - --:-- •
    ''' Дни: Пн,Пт".
    ''' </summary>
    Private Function BuildOutboundWindowLabel(campaign As OutboundCampaign) As String
        If campaign Is Nothing Then Return ""
        ' Null or whitespace-only values collapse to an empty string here, so each later check
        ' needs only one test.
        Dim startText = If(String.IsNullOrWhiteSpace(campaign.CallWindowStart), "", campaign.CallWindowStart)
        Dim endText = If(String.IsNullOrWhiteSpace(campaign.CallWindowEnd), "", campaign.CallWindowEnd)
        Dim daysText = If(String.IsNullOrWhiteSpace(campaign.CallWindowDays), "", campaign.CallWindowDays)
        Dim timeLabel As String
        If String.IsNullOrWhiteSpace(startText) AndAlso String.IsNullOrWhiteSpace(endText) Then
            timeLabel = "Окно: не задано"
        Else
            timeLabel = String.Format("Окно: {0} - {1}",
                                      If(String.IsNullOrWhiteSpace(startText), "--:--", startText),
                                      If(String.IsNullOrWhiteSpace(endText), "--:--", endText))
        End If

        If Not String.IsNullOrWhiteSpace(daysText) Then
            timeLabel &= String.Format(" • Дни: {0}", FormatWindowDays(daysText))
        End If

        Return timeLabel
    End Function

    ''' <summary>
    ''' Maps comma-separated day numbers, with 0 as Monday through 6 as Sunday, to short names in
    ''' the order given. Entries that don't parse or fall outside 0–6 are dropped, so "0, 6, 9, x"
    ''' gives "Пн,Вс".
    ''' </summary>
    Private Function FormatWindowDays(daysText As String) As String
        Dim dayNames = New Dictionary(Of Integer, String) From {
            {0, "Пн"},
            {1, "Вт"},
            {2, "Ср"},
            {3, "Чт"},
            {4, "Пт"},
            {5, "Сб"},
            {6, "Вс"}
        }
        Dim parts = New List(Of String)()
        For Each part In daysText.Split(","c)
            Dim dayValue As Integer
            If Integer.TryParse(part.Trim(), dayValue) AndAlso dayNames.ContainsKey(dayValue) Then
                parts.Add(dayNames(dayValue))
            End If
        Next
        ' When no entry maps, the raw text is returned unchanged so the caption still shows what
        ' the campaign holds.
        If parts.Count = 0 Then Return daysText
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Counts as paused only when a campaign is loaded and its status equals "paused" ignoring
    ''' case; with no campaign it is not paused.
    ''' </summary>
    Private Function IsOutboundCampaignPaused() As Boolean
        Return _outboundCurrentCampaign IsNot Nothing AndAlso
               String.Equals(_outboundCurrentCampaign.Status, "paused", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Checks run in a fixed precedence: in-call beats Away presence, which beats pending wrap-up,
    ''' and anything else is ready. A call in progress while presence is Away therefore still shows
    ''' the in-call status.
    ''' </summary>
    Private Sub UpdateOutboundOperatorState()
        If _outboundOperatorStateLabel Is Nothing Then Return
        Dim status = "Готов"
        If _outboundCallInProgress Then
            status = "В звонке"
        ElseIf _presenceStatus = PresenceStatus.Away Then
            status = "Перерыв"
        ElseIf _outboundAwaitingWrapup Then
            status = "Постобработка"
        End If
        _outboundOperatorStateLabel.Text = String.Format("Статус: {0}", status)
    End Sub
    ''' <summary>
    ''' Rebinds dispositions, refills tags, rebuilds field inputs and retry options, then clears
    ''' wrap-up inputs. The clear comes last so it resets the freshly built inputs and also drops
    ''' the pending wrap-up flag.
    ''' </summary>
    Private Sub UpdateOutboundConfigUi(config As OutboundCampaignConfig)
        If config Is Nothing Then Return
        If _outboundDispositionCombo IsNot Nothing Then
            ' Unbinding first lets DisplayMember and ValueMember be set before the new list is
            ' bound; items then show their Name and expose Id as the value.
            _outboundDispositionCombo.DataSource = Nothing
            _outboundDispositionCombo.DisplayMember = "Name"
            _outboundDispositionCombo.ValueMember = "Id"
            _outboundDispositionCombo.DataSource = config.Dispositions
        End If
        If _outboundTagsList IsNot Nothing Then
            _outboundTagsList.Items.Clear()
            _outboundTagsList.DisplayMember = "Name"
            ' Tags are added as objects and shown through DisplayMember; their checked states are
            ' reset by ClearOutboundWrapupInputs at the end of this method.
            For Each tag As OutboundTag In config.Tags
                _outboundTagsList.Items.Add(tag)
            Next
        End If
        RenderOutboundFields(config.Fields)
        RenderRetryOptions(config.Campaign)
        ClearOutboundWrapupInputs()
    End Sub

    ''' <summary>
    ''' Parses RetryDelays as comma-separated seconds, skipping entries that don't parse and keeping
    ''' order and duplicates. For example, "60, 300, abc" yields the options "1 мин" and "5 мин",
    ''' with the first one selected.
    ''' </summary>
    Private Sub RenderRetryOptions(campaign As OutboundCampaign)
        If _outboundRetryCombo Is Nothing Then Return
        _outboundRetryCombo.Items.Clear()
        Dim retryList As New List(Of Integer)()
        If campaign IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(campaign.RetryDelays) Then
            Dim parts = campaign.RetryDelays.Split(","c)
            For Each part In parts
                Dim value As Integer
                If Integer.TryParse(part.Trim(), value) Then
                    retryList.Add(value)
                End If
            Next
        End If
        ' With no usable delays, a single zero ("immediately") option is added, so the combo is
        ' never empty and the selection below always succeeds.
        If retryList.Count = 0 Then
            retryList.Add(0)
        End If
        For Each delay In retryList
            _outboundRetryCombo.Items.Add(New RetryOption With {.Seconds = delay, .Label = FormatRetryLabel(delay)})
        Next
        If _outboundRetryCombo.Items.Count > 0 Then
            _outboundRetryCombo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Values of zero or less mean immediately, and values under a minute are shown in seconds.
    ''' Under an hour it shows whole minutes and drops the remainder, so 90 gives "1 мин". Otherwise
    ''' it shows hours plus leftover minutes: 5400 gives "1 ч 30 м" and 7200 gives "2 ч".
    ''' </summary>
    Private Function FormatRetryLabel(seconds As Integer) As String
        If seconds <= 0 Then
            Return "Сразу"
        End If

        If seconds < 60 Then
            Return String.Format("{0} сек", seconds)
        End If

        If seconds < 3600 Then
            Return String.Format("{0} мин", seconds \ 60)
        End If

        Dim hours = seconds \ 3600
        Dim minutes = (seconds Mod 3600) \ 60
        If minutes > 0 Then
            Return String.Format("{0} ч {1} м", hours, minutes)
        End If

        Return String.Format("{0} ч", hours)
    End Function

    ''' <summary>
    ''' Rebuilds one label-plus-input block per field and records each input in _outboundFieldInputs
    ''' keyed by field Id. If two fields share an Id, the later one replaces the earlier entry in
    ''' the map.
    ''' </summary>
    Private Sub RenderOutboundFields(fields As List(Of OutboundField))
        If _outboundFieldsHost Is Nothing Then Return
        ' Layout is suspended while blocks are rebuilt; both exit paths below resume it.
        _outboundFieldsHost.SuspendLayout()
        ' The old field blocks are released with their labels and inputs, not just removed.
        For Each oldBlock In _outboundFieldsHost.Controls.Cast(Of Control)().ToList()
            oldBlock.Dispose()
        Next
        _outboundFieldsHost.Controls.Clear()
        ' The input map is emptied together with the controls, so later reads or clears never
        ' reach a disposed input.
        _outboundFieldInputs.Clear()

        ' A null or empty field list hides both the section label and the host instead of leaving
        ' an empty area.
        If fields Is Nothing OrElse fields.Count = 0 Then
            If _outboundFieldsLabel IsNot Nothing Then
                _outboundFieldsLabel.Visible = False
            End If
            _outboundFieldsHost.Visible = False
            _outboundFieldsHost.ResumeLayout()
            Return
        End If

        If _outboundFieldsLabel IsNot Nothing Then
            _outboundFieldsLabel.Visible = True
        End If
        _outboundFieldsHost.Visible = True

        For Each field In fields
            Dim block = New TableLayoutPanel With {
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .ColumnCount = 1
            }
            ' Required fields are marked with a trailing asterisk after the name.
            Dim fieldLabel = New Label With {
                .AutoSize = True,
                .Text = If(field.IsRequired, $"{field.Name} *", field.Name),
                .Font = New Font("Segoe UI", 8.5F),
                .ForeColor = Color.DimGray
            }
            Dim control As Control = Nothing
            ' The field type is compared in lower case, with null treated as empty. "select" gets
            ' a drop-down list; "number" and every other type get a plain text box with no numeric
            ' check here.
            Select Case If(field.FieldType, "").ToLower()
                Case "select"
                    Dim combo = New ComboBox With {
                        .Dock = DockStyle.Top,
                        .DropDownStyle = ComboBoxStyle.DropDownList
                    }
                    ' Options are split on commas, trimmed and stripped of blanks, so "A, ,B"
                    ' yields the two items A and B.
                    Dim options = If(field.Options, "").Split(","c) _
                        .Select(Function(s) s.Trim()) _
                        .Where(Function(s) Not String.IsNullOrWhiteSpace(s)) _
                        .ToList()
                    For Each optionValue In options
                        combo.Items.Add(optionValue)
                    Next
                    control = combo
                Case "number"
                    control = New TextBox With {.Dock = DockStyle.Top}
                Case Else
                    control = New TextBox With {.Dock = DockStyle.Top}
            End Select
            block.Controls.Add(fieldLabel, 0, 0)
            block.Controls.Add(control, 0, 1)
            _outboundFieldsHost.Controls.Add(block)
            ' Uses the indexer rather than Add, so a repeated field Id overwrites its entry
            ' instead of throwing.
            _outboundFieldInputs(field.Id) = control
        Next

        _outboundFieldsHost.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Returns early unless both the name and phone labels exist. A null contact restores
    ''' placeholders and clears the history text, while a real contact leaves the history untouched
    ''' for the caller to update.
    ''' </summary>
    Private Sub UpdateOutboundContactUi(contact As OutboundContact)
        If _outboundContactName Is Nothing OrElse _outboundContactPhone Is Nothing Then Return
        If contact Is Nothing Then
            _outboundContactName.Text = "Контакт не выбран"
            _outboundContactPhone.Text = "-"
            _outboundContactMeta.Text = ""
            UpdateOutboundHistoryUi(Nothing)
            Return
        End If
        _outboundContactName.Text = If(String.IsNullOrWhiteSpace(contact.FullName), "Без имени", contact.FullName)
        _outboundContactPhone.Text = contact.Phone
        _outboundContactMeta.Text = String.Format("Попыток: {0}", contact.AttemptsCount)
    End Sub

    ''' <summary>
    ''' After clearing the display, it also forgets the current contact, attempt id and dialed
    ''' number. A zero attempt id and an empty number make IsOutboundCallEvent reject any later call
    ''' events.
    ''' </summary>
    Private Sub ClearOutboundContactUi()
        UpdateOutboundContactUi(Nothing)
        _outboundCurrentContact = Nothing
        _outboundCurrentAttemptId = 0
        _outboundDialedNumber = ""
    End Sub

    ''' <summary>
    ''' Writes one line per attempt, joined by " • ": start time as dd.MM HH:mm or "-", duration,
    ''' SIP status, disposition, and the operator name only when present. An attempt with no start,
    ''' 75 seconds, status "200" and disposition "sale" reads "- • 01:15 • 200 • sale".
    ''' </summary>
    Private Sub UpdateOutboundHistoryUi(attempts As List(Of OutboundAttemptHistory))
        If _outboundHistoryLabel Is Nothing Then Return
        If attempts Is Nothing OrElse attempts.Count = 0 Then
            _outboundHistoryLabel.Text = "Пока нет истории."
            Return
        End If

        Dim builder = New StringBuilder()
        Dim first = True
        For Each attempt In attempts
            ' A line break is added only between entries, so the text has no trailing empty line.
            If Not first Then
                builder.AppendLine()
            End If
            Dim timeText = "-"
            If attempt.StartedAt.HasValue Then
                timeText = attempt.StartedAt.Value.ToString("dd.MM HH:mm")
            End If
            Dim durationText = FormatDurationSec(attempt.DurationSec)
            Dim sipStatus = If(String.IsNullOrWhiteSpace(attempt.SipStatus), "-", attempt.SipStatus)
            Dim disposition = If(String.IsNullOrWhiteSpace(attempt.Disposition), "-", attempt.Disposition)
            Dim parts = New List(Of String) From {timeText, durationText, sipStatus, disposition}
            If Not String.IsNullOrWhiteSpace(attempt.OperatorName) Then
                parts.Add(attempt.OperatorName)
            End If
            builder.Append(String.Join(" • ", parts))
            first = False
        Next
        _outboundHistoryLabel.Text = builder.ToString()
    End Sub

    ''' <summary>
    ''' For each rendered input, it takes the first stored value with the same field id. Inputs with
    ''' no stored value keep their current content; text boxes get the value as text, and combos get
    ''' it as the selected item.
    ''' </summary>
    Private Sub ApplyOutboundFieldValues(contact As OutboundContact)
        If contact Is Nothing OrElse _outboundFieldInputs.Count = 0 Then Return
        For Each kvp In _outboundFieldInputs
            Dim value = contact.FieldValues.FirstOrDefault(Function(v) v.FieldId = kvp.Key)
            If value Is Nothing Then Continue For
            Dim control = kvp.Value
            If TypeOf control Is TextBox Then
                DirectCast(control, TextBox).Text = value.Value
            ElseIf TypeOf control Is ComboBox Then
                DirectCast(control, ComboBox).SelectedItem = value.Value
            End If
        Next
    End Sub
    ''' <summary>
    ''' Resets the disposition, unchecks every tag, and empties the comment and all field inputs.
    ''' Clearing _outboundAwaitingWrapup lets UpdateOutboundButtons enable Next and Call again.
    ''' </summary>
    Private Sub ClearOutboundWrapupInputs()
        If _outboundDispositionCombo IsNot Nothing Then
            _outboundDispositionCombo.SelectedIndex = -1
        End If
        If _outboundTagsList IsNot Nothing Then
            For i As Integer = 0 To _outboundTagsList.Items.Count - 1
                _outboundTagsList.SetItemChecked(i, False)
            Next
        End If
        If _outboundCommentBox IsNot Nothing Then
            _outboundCommentBox.Text = ""
        End If
        For Each control In _outboundFieldInputs.Values
            If TypeOf control Is TextBox Then
                DirectCast(control, TextBox).Text = ""
            ElseIf TypeOf control Is ComboBox Then
                DirectCast(control, ComboBox).SelectedIndex = -1
            End If
        Next
        _outboundAwaitingWrapup = False
    End Sub
    ''' <summary>
    ''' Next needs no pending wrap-up and no pause. Call also needs a contact and no call in
    ''' progress. Save needs only a contact and no pause, so it stays enabled during a call and
    ''' during wrap-up.
    ''' </summary>
    Private Sub UpdateOutboundButtons()
        Dim hasContact = _outboundCurrentContact IsNot Nothing
        Dim isPaused = IsOutboundCampaignPaused()
        If _outboundNextButton IsNot Nothing Then _outboundNextButton.Enabled = Not _outboundAwaitingWrapup AndAlso Not isPaused
        If _outboundCallButton IsNot Nothing Then _outboundCallButton.Enabled = hasContact AndAlso Not _outboundCallInProgress AndAlso Not _outboundAwaitingWrapup AndAlso Not isPaused
        If _outboundSaveButton IsNot Nothing Then _outboundSaveButton.Enabled = hasContact AndAlso Not isPaused
    End Sub
    Private Sub UpdateOutboundStatus(text As String)
        If _outboundStatusLabel IsNot Nothing Then
            _outboundStatusLabel.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Negative input is clamped to zero. Under an hour the result is mm:ss; otherwise it is total
    ''' hours, unpadded, as h:mm:ss. So 75 gives "01:15", 3725 gives "1:02:05" and 90000 gives
    ''' "25:00:00".
    ''' </summary>
    Private Function FormatDurationSec(seconds As Integer) As String
        Dim span = TimeSpan.FromSeconds(Math.Max(0, seconds))
        If span.TotalHours >= 1 Then
            Return String.Format("{0}:{1:00}:{2:00}", CInt(Math.Floor(span.TotalHours)), span.Minutes, span.Seconds)
        End If
        Return String.Format("{0:00}:{1:00}", span.Minutes, span.Seconds)
    End Function

    ''' <summary>
    ''' Keeps only characters that Char.IsDigit accepts, so "+1 (555) 010-2030" becomes
    ''' "15550102030"; blank input returns an empty string.
    ''' </summary>
    Private Function NormalizeDigits(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim builder As New StringBuilder()
        For Each ch In value
            If Char.IsDigit(ch) Then
                builder.Append(ch)
            End If
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Decides whether a call event belongs to the current attempt. That needs a positive attempt
    ''' id, a dialed number and an "Outgoing" direction, compared ignoring case. After both numbers
    ''' are reduced to digits, they match when equal or when one ends with the other. Dialed
    ''' "9001234567" therefore matches an event for "79001234567".
    ''' </summary>
    Private Function IsOutboundCallEvent(e As CallEventArgs) As Boolean
        If e Is Nothing Then Return False
        If _outboundCurrentAttemptId <= 0 Then Return False
        If String.IsNullOrWhiteSpace(_outboundDialedNumber) Then Return False
        If Not String.Equals(e.Direction, "Outgoing", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim eventNumber = NormalizeDigits(e.Number)
        Dim dialedNumber = NormalizeDigits(_outboundDialedNumber)
        If String.IsNullOrWhiteSpace(eventNumber) OrElse String.IsNullOrWhiteSpace(dialedNumber) Then Return False
        If eventNumber = dialedNumber Then Return True
        If eventNumber.EndsWith(dialedNumber) OrElse dialedNumber.EndsWith(eventNumber) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Runs once, guarded by _queueStatusInitialized. It builds five rows: the summary, a header,
    ''' the caller list, a footer with a count and a more link, and a last-updated line. The list
    ''' row is the only percent-sized row, so it takes all remaining height.
    ''' </summary>
    Private Sub InitializeQueueStatusPanel()
        If _queueStatusInitialized Then Return
        _queueStatusInitialized = True

        ' Padding goes through ScalePx like the column widths below.
        _queueStatusPanel = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(ScalePx(12), ScalePx(10), ScalePx(12), ScalePx(10))
        }

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .BackColor = Color.White
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim summaryLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White
        }
        ' The waiting count gets 60% of the summary row and the longest wait 40%, anchored right.
        summaryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))
        summaryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))

        _queueWaitingSummary = New Label() With {
            .AutoSize = True,
            .Text = "Ожидают: 0",
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 30, 30),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        _queueMaxWaitSummary = New Label() With {
            .AutoSize = True,
            .Text = "Макс: 00:00",
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(90, 90, 90),
            .TextAlign = ContentAlignment.MiddleRight,
            .Anchor = AnchorStyles.Right
        }

        summaryLayout.Controls.Add(_queueWaitingSummary, 0, 0)
        summaryLayout.Controls.Add(_queueMaxWaitSummary, 1, 0)

        _queueWaitingHeader = New Label() With {
            .AutoSize = True,
            .Text = "Ожидают в очереди",
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = AppTheme.BluePrimary,
            .Margin = New Padding(0, ScalePx(6), 0, ScalePx(4))
        }
        ' The list has no header and no scrolling, so only the rows that fit are drawn, and the
        ' rest are reached through the more link.
        _queueWaitingList = BuildQueueListView()
        _queueWaitingList.Columns.Add("Pos", ScalePx(36), HorizontalAlignment.Left)
        _queueWaitingList.Columns.Add("Number", ScalePx(140), HorizontalAlignment.Left)
        _queueWaitingList.Columns.Add("Wait", ScalePx(60), HorizontalAlignment.Right)
        AddHandler _queueWaitingList.SizeChanged, AddressOf OnQueueListSizeChanged

        _queueWaitingFooter = New Label() With {
            .AutoSize = True,
            .Text = "Показано 0 из 0",
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(120, 120, 120)
        }
        ' The link starts hidden and is shown by RenderQueueLists only when callers outnumber the
        ' visible rows.
        _queueWaitingMoreLink = New LinkLabel() With {
            .Text = "Открыть полный список",
            .AutoSize = True,
            .Visible = False,
            .LinkColor = AppTheme.BluePrimary,
            .ActiveLinkColor = AppTheme.BluePrimary
        }
        AddHandler _queueWaitingMoreLink.LinkClicked, AddressOf OnQueueMoreClicked

        Dim waitingFooterPanel = BuildFooterPanel(_queueWaitingFooter, _queueWaitingMoreLink)

        _queueLastUpdated = New Label() With {
            .AutoSize = True,
            .Text = "Обновлено: --:--",
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Italic),
            .ForeColor = Color.FromArgb(140, 140, 140),
            .Margin = New Padding(0, ScalePx(4), 0, 0)
        }

        layout.Controls.Add(summaryLayout, 0, 0)
        layout.Controls.Add(_queueWaitingHeader, 0, 1)
        layout.Controls.Add(_queueWaitingList, 0, 2)
        layout.Controls.Add(waitingFooterPanel, 0, 3)
        layout.Controls.Add(_queueLastUpdated, 0, 4)

        _queueStatusPanel.Controls.Add(layout)
        AddHandler _queueStatusPanel.SizeChanged, AddressOf OnQueueStatusPanelSizeChanged

    End Sub

    Private Function BuildQueueListView() As ListView
        Return New ListView() With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .HeaderStyle = ColumnHeaderStyle.None,
            .MultiSelect = False,
            .HideSelection = True,
            .BorderStyle = BorderStyle.None,
            .Scrollable = False,
            .BackColor = Color.White,
            .Font = New Font("Segoe UI", 8.8F, FontStyle.Regular)
        }
    End Function

    ''' <summary>
    ''' Places the info label left in a 70% column and the link right in a 30% column, then wraps
    ''' the table in a plain Panel that fills the layout cell.
    ''' </summary>
    Private Function BuildFooterPanel(infoLabel As Label, link As LinkLabel) As Panel

        Dim holder As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White,
            .Margin = New Padding(0, 2, 0, 0)
        }
        holder.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 70))
        holder.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        holder.Controls.Add(infoLabel, 0, 0)
        holder.Controls.Add(link, 1, 0)
        infoLabel.Anchor = AnchorStyles.Left
        link.Anchor = AnchorStyles.Right
        Dim panel = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }
        panel.Controls.Add(holder)
        Return panel
    End Function
    ''' <summary>
    ''' The timer is created once and reused on later calls. Each call starts the timer and also
    ''' runs one refresh right away on a thread-pool thread, so the first data doesn't wait a full
    ''' interval. This off-thread start is why the update methods check InvokeRequired.
    ''' </summary>
    Private Sub StartQueueStatusPolling()
        If _queueTimer Is Nothing Then
            _queueTimer = New System.Windows.Forms.Timer() With {
                .Interval = AppSettings.QueueDetailsRefreshMs
            }
            AddHandler _queueTimer.Tick, AddressOf QueueStatusTimer_Tick
        End If
        _queueTimer.Start()
        Task.Run(Function() RefreshQueueStatusAsync(True))
    End Sub

    ''' <summary>
    ''' Flattens callers from all queues into one list in queue order, skipping null queues, null
    ''' caller lists and null callers. It tracks the longest wait, which stays 0 for an empty or
    ''' missing result.
    ''' </summary>
    Private Sub ApplyQueueDetails(result As QueueStatusResult)
        Dim waitingItems As New List(Of QueueCaller)()
        Dim maxWait = 0

        If result IsNot Nothing AndAlso result.Queues IsNot Nothing Then
            For Each queue In result.Queues
                If queue Is Nothing OrElse queue.Callers Is Nothing Then Continue For
                For Each caller In queue.Callers
                    If caller Is Nothing Then Continue For
                    ' A caller without a queue name takes its queue's name; this changes the
                    ' caller object itself.
                    caller.QueueName = If(String.IsNullOrWhiteSpace(caller.QueueName), queue.Name, caller.QueueName)
                    waitingItems.Add(caller)
                    If caller.WaitSeconds > maxWait Then maxWait = caller.WaitSeconds
                Next
            Next
        End If

        _queueWaitingItems = waitingItems
        _queueWaitingTotal = waitingItems.Count
        _queueMaxWaitSeconds = maxWait
        ' An empty nullable removes any count override, so the summary shows the freshly counted
        ' total.
        _queueWaitingCountOverride = New Integer?()
        UpdateQueueSummary()
        UpdateQueueLists()
    End Sub

    Private Sub ApplyMissedCalls(result As MissedCallsResult)
        ' A missing result gives an empty list with a total of 0. Otherwise the result's own Total
        ' is kept, which may differ from the number of items.
        _queueMissedItems = If(result?.Items, New List(Of MissedCallEntry)())
        _queueMissedTotal = If(result IsNot Nothing, result.Total, _queueMissedItems.Count)
        UpdateQueueLists()
    End Sub

    ''' <summary>
    ''' Shows the override count when one is set, otherwise the total. The texts are built before
    ''' any marshalling, and the last-updated time is stamped when the labels are actually written.
    ''' </summary>
    Private Sub UpdateQueueSummary()
        If _queueWaitingSummary Is Nothing OrElse _queueMaxWaitSummary Is Nothing Then Return

        Dim waitingCount As Integer = If(_queueWaitingCountOverride.HasValue, _queueWaitingCountOverride.Value, _queueWaitingTotal)
        Dim maxWaitSeconds As Integer = _queueMaxWaitSeconds
        Dim waitingText As String = $"Ожидают: {waitingCount}"
        Dim maxWaitText As String = $"Макс: {FormatSeconds(maxWaitSeconds)}"

        If InvokeRequired Then
            BeginInvoke(Sub()
                            _queueWaitingSummary.Text = waitingText
                            _queueMaxWaitSummary.Text = maxWaitText
                            _queueLastUpdated.Text = $"Обновлено: {DateTime.Now:HH:mm}"
                        End Sub)
            Return
        End If

        _queueWaitingSummary.Text = waitingText
        _queueMaxWaitSummary.Text = maxWaitText
        _queueLastUpdated.Text = $"Обновлено: {DateTime.Now:HH:mm}"
    End Sub

    Private Sub UpdateQueueLists()
        If _queueWaitingList Is Nothing Then Return

        ' The row count depends on the list's current height, so a shorter panel shows fewer
        ' callers.
        Dim maxVisibleRows As Integer = GetMaxVisibleRows(_queueWaitingList)

        Dim waitingShown As Integer = Math.Min(maxVisibleRows, _queueWaitingItems.Count)


        If InvokeRequired Then
            BeginInvoke(Sub()
                            RenderQueueLists(waitingShown)
                        End Sub)
            Return
        End If

        RenderQueueLists(waitingShown)
    End Sub

    ''' <summary>
    ''' Rows follow list order, and the position column shows the caller's own Position value rather
    ''' than the row index.
    ''' </summary>
    Private Sub RenderQueueLists(waitingShown As Integer)
        ' A refresh may have replaced the list since the count was taken, so the render reads one
        ' list and never shows more rows than it holds.
        Dim waitingItems = _queueWaitingItems
        waitingShown = Math.Min(waitingShown, waitingItems.Count)
        ' BeginUpdate and EndUpdate bracket the clear and refill so the list redraws once.
        _queueWaitingList.BeginUpdate()
        _queueWaitingList.Items.Clear()

        For i As Integer = 0 To waitingShown - 1
            Dim caller = waitingItems(i)
            Dim number = If(String.IsNullOrWhiteSpace(caller.CallerNumber), "-", caller.CallerNumber)
            Dim waitText = FormatSeconds(caller.WaitSeconds)
            Dim item = New ListViewItem(caller.Position.ToString())
            item.SubItems.Add(number)
            item.SubItems.Add(waitText)
            _queueWaitingList.Items.Add(item)
        Next

        _queueWaitingList.EndUpdate()

        _queueWaitingFooter.Text = $"Показано {waitingShown} из {waitingItems.Count}"
        ' The link appears only when some callers were left out because of the row limit.
        _queueWaitingMoreLink.Visible = waitingItems.Count > waitingShown

        UpdateQueueListColumns()
    End Sub

    ''' <summary>
    ''' Position and wait columns have fixed scaled widths, and the number column takes the rest
    ''' minus 4 pixels, with a minimum of 60. At a 300-pixel client width with no scaling, that
    ''' gives 300 - 36 - 64 - 4 = 196. The missed-calls list follows the same pattern with a
    ''' 50-pixel icon column, and each list is adjusted only when it has exactly three columns.
    ''' </summary>
    Private Sub UpdateQueueListColumns()
        If _queueWaitingList IsNot Nothing AndAlso _queueWaitingList.Columns.Count = 3 Then
            Dim width As Integer = Math.Max(0, _queueWaitingList.ClientSize.Width)
            Dim posWidth As Integer = ScalePx(36)
            Dim waitWidth As Integer = ScalePx(64)
            Dim numberWidth As Integer = Math.Max(60, width - posWidth - waitWidth - 4)
            _queueWaitingList.Columns(0).Width = posWidth
            _queueWaitingList.Columns(1).Width = numberWidth
            _queueWaitingList.Columns(2).Width = waitWidth
        End If

        If _queueMissedList IsNot Nothing AndAlso _queueMissedList.Columns.Count = 3 Then
            Dim width As Integer = Math.Max(0, _queueMissedList.ClientSize.Width)
            Dim iconWidth As Integer = ScalePx(50)
            Dim timeWidth As Integer = ScalePx(64)
            Dim phoneWidth As Integer = Math.Max(60, width - iconWidth - timeWidth - 4)
            _queueMissedList.Columns(0).Width = iconWidth
            _queueMissedList.Columns(1).Width = phoneWidth
            _queueMissedList.Columns(2).Width = timeWidth
        End If
    End Sub

    ''' <summary>
    ''' Estimates row height as the measured height of "Ag" in the list font plus 6 pixels, then
    ''' divides the client height by it, rounding down. With text 15 pixels high, rows are 21
    ''' pixels, so a 200-pixel list fits 9 rows.
    ''' </summary>
    Private Function GetMaxVisibleRows(list As ListView) As Integer
        If list Is Nothing Then Return 0

        Dim rowHeight As Integer = TextRenderer.MeasureText("Ag", list.Font).Height + 6
        If rowHeight <= 0 Then Return 0

        Dim rows As Integer = Math.Max(0, list.ClientSize.Height \ rowHeight)
        Return Math.Max(0, rows)
    End Function


End Class
