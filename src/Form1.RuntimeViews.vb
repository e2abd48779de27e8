Imports OmniPhone.Chat

Partial Public Class Form1
    Inherits Form

    ' --- Views and controls built at runtime ---
    Private pnlViewOutbound As Panel
    Private txtSearch As TextBox
    Private lblSearchPlaceholder As Label
    ' Never parented: the incoming-call flow only toggles them.
    Private lblRingingStatus As New Label()
    Private btnNumpad As New Button()
    Private _positioningQuickRegister As Boolean
    Private _mainScreenInitialized As Boolean
    Private _ringingUiActive As Boolean

    ' --- Call tagging ---
    Private _callTagTitle As Label
    Private _callTagHint As Label
    Private _callTagSelectionLabel As Label
    Private _callTagCommentLabel As Label
    Private _callTagCommentText As TextBox
    Private _callTagBackButton As Button
    Private _callTagSaveButton As Button
    Private _callTagList As FlowLayoutPanel
    Private _callTagPopupHost As Form
    Private ReadOnly _callTagNavStack As New Stack(Of Integer?)
    Private _callTagCurrentParentId As Integer?
    Private _callTagSelected As CallTag
    Private _callTags As New List(Of CallTag)
    Private _callTagPanelInitialized As Boolean
    Private _callTagsLoaded As Boolean
    Private _forceTagging As Boolean
    Private _tagSavedForCall As Boolean
    Private _pendingTagConfirmed As Boolean
    Private _pendingPause As Boolean
    Private _savingTagInProgress As Boolean
    Private _taggingInProgress As Boolean
    Private _taggingUiLocked As Boolean
    Private _pendingTagId As Integer
    Private _pendingTagComment As String
    Private _pendingCallUniqueId As String
    Private _lastHangupUniqueId As String
    Private _pendingCallEndedAt As Date
    Private _lastHangupAt As Date
    Private ReadOnly _savingTagLock As New Object()
    Private ReadOnly _taggingLock As New Object()

    ' --- Outbound campaigns ---
    Private _outboundStatusLabel As Label
    Private _outboundModeLabel As Label
    Private _outboundCampaignStateLabel As Label
    Private _outboundWindowLabel As Label
    Private _outboundSummaryLabel As Label
    Private _outboundOperatorStateLabel As Label
    Private _outboundOperatorLabel As Label
    Private _outboundOperatorTimeLabel As Label
    Private _outboundOrgLabel As Label
    Private _outboundOrgTimeLabel As Label
    Private _outboundDispositionLabel As Label
    Private _outboundContactName As Label
    Private _outboundContactPhone As Label
    Private _outboundContactMeta As Label
    Private _outboundHistoryLabel As Label
    Private _outboundRetryLabel As Label
    Private _outboundFieldsLabel As Label
    Private _outboundSaveButton As Button
    Private _outboundRefreshButton As Button
    Private _outboundPauseButton As Button
    Private _outboundResumeButton As Button
    Private _outboundNextButton As Button
    Private _outboundCallButton As Button
    Private _outboundCampaignSelect As ComboBox
    Private _outboundDispositionCombo As ComboBox
    Private _outboundRetryCombo As ComboBox
    Private _outboundTagsList As CheckedListBox
    Private _outboundCommentBox As TextBox
    Private _outboundFieldsHost As TableLayoutPanel
    Private ReadOnly _outboundFieldInputs As New Dictionary(Of Integer, Control)
    Private _outboundCampaigns As List(Of OutboundCampaign)
    Private _outboundConfig As OutboundCampaignConfig
    Private _outboundCurrentCampaign As OutboundCampaign
    Private _outboundCurrentContact As OutboundContact
    Private _outboundCurrentAttemptId As Integer
    Private _outboundDialedNumber As String
    Private _outboundLastCallId As String
    Private _outboundViewInitialized As Boolean
    Private _outboundLoading As Boolean

    ' --- Queue panel ---
    Private _queueWaitingSummary As Label
    Private _queueMaxWaitSummary As Label
    Private _queueWaitingHeader As Label
    Private _queueWaitingFooter As Label
    Private _queueLastUpdated As Label
    Private _queueWaitingList As ListView
    Private _queueMissedList As ListView
    Private _queueWaitingMoreLink As LinkLabel
    Private _queueTimer As System.Windows.Forms.Timer
    Private _queueWaitingTotal As Integer
    Private _queueMissedTotal As Integer
    Private _queueMaxWaitSeconds As Integer
    Private _queueStatusInitialized As Boolean
    Private _queueRefreshInProgress As Boolean
    Private _queueLastDetailsFetch As Date
    Private _queueLastMissedFetch As Date

    ' --- Sign-in ---

    ''' <summary>
    ''' Loads what the calls need from the server once signed in: the call topics, then the queue
    ''' polling.
    ''' </summary>
    Private Async Function LoadCallDataAsync() As Task
        ' LoadCallTagsAsync is awaited first, so queue polling is queued only after the call
        ' topics have finished loading. If that load throws, the exception leaves this method and
        ' polling is never started.
        Await LoadCallTagsAsync()
        ' BeginInvoke posts StartQueueStatusPolling to the form's UI thread and returns without
        ' waiting for it to run. The form's handle must therefore already exist.
        BeginInvoke(New MethodInvoker(AddressOf StartQueueStatusPolling))
    End Function

    ''' <summary>
    ''' LoginToChatAsync opens the socket itself; this fills the chat list that its events update.
    ''' </summary>
    Private Function ConnectChatWebSocketAsync() As Task
        ' The chat load is only posted to the UI thread. The returned task is already complete, so
        ' a caller that awaits this method does not wait for the chat list to fill.
        BeginInvoke(New MethodInvoker(AddressOf LoadChatDataAsync))
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' The phone line comes from the sign-in, so it is registered as given. The port is part of the
    ''' server string.
    ''' </summary>
    Private Sub ShowSipLoginDialog(server As String, user As String, password As String)
        ' The transport is always UDP, and the fourth argument is always empty.
        DoRegister(server, user, password, "", "UDP")
    End Sub

    Private Sub UpdateContactUnread(senderId As Integer)
        ' Nothing is counted when there is no chat service or when the sender is the signed-in
        ' user, so the user's own messages never raise a badge.
        If _chatService Is Nothing OrElse senderId = _chatService.CurrentUserId Then Return
        Dim open = _chatPanel.SelectedContact
        ' The count is skipped only when that sender's chat is open and the Messages view is
        ' showing. For example, if contact 7 is selected but the current view is not Messages, a
        ' message from 7 still increments its unread count.
        If open IsNot Nothing AndAlso open.Id = senderId AndAlso _currentView = MainView.Messages Then Return
        _chatPanel.IncrementUnreadCount(senderId)
    End Sub

    ' --- Nav badges ---

    Private Sub OnChatNavBadgeSizeChanged(sender As Object, e As EventArgs)
        ' A radius of half the height rounds the ends fully. Integer division means a height of 19
        ' gives a radius of 9.
        ApplyRoundedRegion(lblNavMessagesBadge, lblNavMessagesBadge.Height \ 2)
        ' Both badges are repositioned whenever either one's size changes, because their placement
        ' depends on each other's size.
        PositionChatNavBadges()
    End Sub

    Private Sub OnAnnouncementNavBadgeSizeChanged(sender As Object, e As EventArgs)
        ApplyRoundedRegion(lblNavAnnouncementsBadge, lblNavAnnouncementsBadge.Height \ 2)
        PositionChatNavBadges()
    End Sub

    Private Sub OnNavMessagesSizeChanged(sender As Object, e As EventArgs)
        ' Resizing the Messages nav button moves the point where its badges must sit.
        PositionChatNavBadges()
    End Sub

    Private Sub OnChatNavBadgeClick(sender As Object, e As EventArgs)
        SelectView(MainView.Messages)
    End Sub

    Private Async Sub OnAnnouncementNavBadgeClick(sender As Object, e As EventArgs)
        ' The view is switched before the announcements are awaited, so the Messages view appears
        ' at once while the load is still running.
        SelectView(MainView.Messages)
        Await LoadAnnouncementsAsync(showView:=True)
    End Sub

    ' --- Status menu ---

    Private Sub onlineMenuItem_Click(sender As Object, e As EventArgs)
        SetPresenceStatus(PresenceStatus.Online)
    End Sub

    Private Sub awayMenuItem_Click(sender As Object, e As EventArgs)
        SetPresenceStatus(PresenceStatus.Away)
    End Sub

    Private Sub offlineMenuItem_Click(sender As Object, e As EventArgs)
        SetPresenceStatus(PresenceStatus.Offline)
    End Sub

    ' --- Phone panel ---

    Private Sub PositionPhoneControls()
        ' Only the number panel's corner rounding is applied here, with a 12 px radius scaled for
        ' the display.
        ApplyRoundedRegion(_numberPanel, ScalePx(12))
    End Sub

    Private Sub CenterCallButton()
        ' Integer division centers the button in both directions. For example, a 300-wide bar and
        ' a 64-wide button give x = 118. A button larger than the bar gets a negative offset.
        btnCall.Location = New Point((_callBarPanel.Width - btnCall.Width) \ 2,
                                     (_callBarPanel.Height - btnCall.Height) \ 2)
    End Sub

    Private Sub SwapCallsButton_Click(sender As Object, e As EventArgs)
        Try
            ' The click is ignored when no SIP service exists. Any exception from the swap is
            ' shown to the user rather than thrown.
            If _sipService Is Nothing Then Return
            _sipService.SwapCalls()
            ' After the swap, the hold button style and the call view are refreshed so they match
            ' the call that is now active.
            UpdateHoldButtonStyle()
            RefreshActiveCallView()
        Catch ex As Exception
            MessageBox.Show("Swap Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Yes answers, No declines; the 30-second ring timeout closes the form with Cancel.
    ''' </summary>
    Private Function ShowIncomingCallDialog(callerName As String, callId As String) As DialogResult
        ' The flag is set before the dialog opens and is not cleared by this method.
        _ringingUiActive = True
        ' The timeout is started before the modal dialog blocks, so it can fire while the dialog
        ' is still showing.
        StartIncomingRingTimeout()
        Using dialog As New IncomingCallForm(callerName, _ringtonePath)
            ' Returning from inside the Using block still disposes the dialog once ShowDialogSafe
            ' has returned.
            Return ShowDialogSafe(dialog)
        End Using
    End Function

    ' --- Call tagging ---

    Private Sub CallTagList_SizeChanged(sender As Object, e As EventArgs)
        ' The tag buttons are resized to the list's new width.
        AdjustCallTagButtonWidths()
    End Sub

    Private Sub CallTagOwner_LocationChanged(sender As Object, e As EventArgs)
        ' The popup is moved to follow its owner whenever the owner moves.
        PositionCallTagPopup()
    End Sub

    Private Sub CallTagOwner_SizeChanged(sender As Object, e As EventArgs)
        PositionCallTagPopup()
    End Sub

    Private Sub ShowTagLoadError()
        ' Passing Me as the owner keeps the warning above this form.
        MessageBox.Show(Me, "Не удалось загрузить темы звонков.", "Тема звонка", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ' --- Queue panel ---

    Private Sub OnQueueListSizeChanged(sender As Object, e As EventArgs)
        ' A size change of a queue list rebuilds the list contents, whereas a panel size change
        ' adjusts only the columns.
        UpdateQueueLists()
    End Sub

    Private Sub OnQueueStatusPanelSizeChanged(sender As Object, e As EventArgs)
        UpdateQueueListColumns()
    End Sub

    Private Sub OnQueueMoreClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' The popup rows are built when the link is clicked, so they reflect the waiting data held
        ' at that moment.
        ShowQueuePopup("Очередь", BuildWaitingRows())
    End Sub

    ' --- Outbound campaigns ---

    Private Sub OutboundRefreshButton_Click()
        LoadOutboundCampaignsAsync()
    End Sub

    Private Async Sub OutboundPauseButton_Click(sender As Object, e As EventArgs)
        ' The status string sent to the server is "paused" here and "active" for resume.
        Await SetOutboundCampaignStatusAsync("paused")
    End Sub

    Private Async Sub OutboundResumeButton_Click(sender As Object, e As EventArgs)
        Await SetOutboundCampaignStatusAsync("active")
    End Sub

    Private Async Sub OutboundNextContactButton_Click(sender As Object, e As EventArgs)
        Await LoadOutboundNextContactAsync()
    End Sub

    ' --- Updates ---

    Private Sub ShowNoUpdatesMessage()
        MessageBox.Show(Me, "Установлена последняя версия.", "Обновления", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub ShowUpdateCheckError()
        MessageBox.Show(Me, "Не удалось проверить обновления.", "Обновления", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ' --- Stats ---

    ''' <summary>
    ''' Draws the talk, busy, away, idle and rejected shares that RefreshStatsView stores in Tag,
    ''' each with its label beside the pie.
    ''' </summary>
    Private Sub pnlPieHost_Paint(sender As Object, e As PaintEventArgs) Handles pnlPieHost.Paint
        ' Tag holds the figures to draw. If it is empty or holds another type, nothing is painted,
        ' not even the empty outline.
        Dim stats = TryCast(pnlPieHost.Tag, CallStats)
        If stats Is Nothing Then Return
        Dim slices = {
            Tuple.Create("Разговор", stats.TalkPercent, AppTheme.StatsTalk),
            Tuple.Create("Занят", stats.BusyPercent, AppTheme.StatsBusy),
            Tuple.Create("Отошел", stats.AwayPercent, AppTheme.StatsAway),
            Tuple.Create("Ожидание", stats.IdlePercent, AppTheme.StatsIdle),
            Tuple.Create("Отклонено", stats.RejectedPercent, AppTheme.GrayNeutral)
        }
        ' Negative shares count as zero in the total, so they cannot shrink the other slices'
        ' angles.
        Dim total = slices.Sum(Function(s) Math.Max(0, s.Item2))
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The pie is limited to the smaller of the height and half the width, minus a margin,
        ' which leaves the right half for the legend. For example, a 400x200 client area at 100%
        ' scale gives min(200, 200) - 16 = 184.
        Dim size = Math.Max(0, Math.Min(pnlPieHost.ClientSize.Height, pnlPieHost.ClientSize.Width \ 2) - ScalePx(16))
        ' The pie is centered vertically with a scaled 8 px left margin.
        Dim pie As New Rectangle(ScalePx(8), (pnlPieHost.ClientSize.Height - size) \ 2, size, size)
        ' GDI+ measures angles clockwise from three o'clock, so -90 starts the first slice at
        ' twelve o'clock.
        Dim start As Single = -90.0F
        Dim legendY = pie.Top
        For Each slice In slices
            Using b As New SolidBrush(slice.Item3)
                ' Zero or negative shares get no wedge, and the next wedge starts where the
                ' previous drawn one ended.
                If total > 0 AndAlso slice.Item2 > 0 Then
                    ' Each sweep is the slice's share of 360 degrees. For example, talk at 30 with
                    ' a total of 120 gives 90 degrees.
                    Dim sweep = 360.0F * slice.Item2 / total
                    g.FillPie(b, pie, start, sweep)
                    start += sweep
                End If
                ' The legend swatch is drawn for every slice, including slices with no wedge.
                g.FillRectangle(b, pie.Right + ScalePx(12), legendY + ScalePx(4), ScalePx(10), ScalePx(10))
            End Using
            ' The label shows the raw stored percent, even when it is negative or zero.
            TextRenderer.DrawText(g, $"{slice.Item1}: {slice.Item2}%", pnlPieHost.Font, New Point(pie.Right + ScalePx(26), legendY), Color.WhiteSmoke)
            legendY += ScalePx(20)
        Next
        ' With nothing to fill, an outline circle is drawn so the chart area does not look blank.
        If total = 0 Then
            Using p As New Pen(AppTheme.BorderLight)
                g.DrawEllipse(p, pie)
            End Using
        End If
    End Sub
End Class
