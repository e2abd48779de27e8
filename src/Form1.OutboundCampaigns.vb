' Handles announcement creation and typing notices, and drives the outbound campaign panel:
' loading the campaign list, switching campaigns and changing a campaign's status.
' LoadOutboundCampaignsAsync binds the list and selects the first campaign through
' SelectOutboundCampaignAsync, which the selection-changed handler also calls. The
' _outboundLoading flag, shared by the loader and that handler, keeps rebinding from starting a
' second selection. Per-campaign call state (contact, attempt id, wrap-up and call flags) is reset
' only when a different campaign is chosen.
Partial Public Class Form1
    Inherits Form

    Private Async Sub OnChatAnnouncementCreateRequested(sender As Object, e As EventArgs)
        Dim draft = ShowAnnouncementDialog()
        If draft Is Nothing Then
            Return
        End If
        Try
            Dim ok = Await _chatService.CreateAnnouncementAsync(draft.Title, draft.Body, draft.Importance)
            If ok Then
                ' The list is reloaded only when the service returns True; False shows a warning
                ' instead.
                Await LoadAnnouncementsAsync(True)
            Else
                MessageBox.Show("Не удалось создать объявление.", "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show($"Ошибка: {ex.Message}", "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Async Sub OnChatTypingStarted(sender As Object, recipientId As Integer)
        Try
            ' Failures while sending the typing notice are swallowed, so they never reach the
            ' user.
            Await _chatWebSocket.SendTypingAsync(recipientId)
        Catch
        End Try
    End Sub

    ' ===== Outbound campaigns =====

    Private Async Sub LoadOutboundCampaignsAsync()
        ' Re-entry guard: calls made while a load runs return at once, and Finally clears the flag
        ' even after the early session return or an error.
        If _outboundLoading Then
            Return
        End If

        _outboundLoading = True
        Try
            If Not Await EnsureBackendSessionAsync() Then
                Return
            End If

            Dim campaigns = Await _chatService.GetOutboundCampaignsAsync()
            _outboundCampaigns = campaigns

            If _outboundCampaignSelect IsNot Nothing Then
                ' The DataSource is cleared before DisplayMember and ValueMember are set and is
                ' assigned last, so the combo binds to the new list showing Name with Id as the
                ' value.
                _outboundCampaignSelect.DataSource = Nothing
                _outboundCampaignSelect.DisplayMember = "Name"
                _outboundCampaignSelect.ValueMember = "Id"
                _outboundCampaignSelect.DataSource = campaigns
            End If

            If campaigns.Count > 0 Then
                ' If this raises the selection-changed event, OutboundCampaignChanged sees
                ' _outboundLoading still True and returns, so the first campaign is selected only
                ' once.
                If _outboundCampaignSelect IsNot Nothing Then _outboundCampaignSelect.SelectedIndex = 0
                Await SelectOutboundCampaignAsync(campaigns(0))
            Else
                _outboundCurrentCampaign = Nothing
                UpdateOutboundStatus("Нет активных кампаний.")
                ClearOutboundContactUi()
                UpdateOutboundCampaignControls()
                UpdateOutboundButtons()
            End If
        Catch ex As Exception
            ' Load errors appear in the status line rather than in a dialog.
            UpdateOutboundStatus($"Ошибка загрузки кампаний: {ex.Message}")
        Finally
            _outboundLoading = False
        End Try
    End Sub

    Private Async Sub OutboundCampaignChanged(sender As Object, e As EventArgs)
        If _outboundLoading Then
            Return
        End If
        Dim campaign = TryCast(_outboundCampaignSelect.SelectedItem, OutboundCampaign)
        If campaign Is Nothing Then
            Return
        End If
        Await SelectOutboundCampaignAsync(campaign)
    End Sub

    Private Async Function SelectOutboundCampaignAsync(campaign As OutboundCampaign) As Task
        If campaign Is Nothing Then
            Return
        End If
        Dim currentId = If(_outboundCurrentCampaign Is Nothing, 0, _outboundCurrentCampaign.Id)
        ' Id 0 counts as no current campaign. With current Id 5, picking 5 keeps call state, while
        ' picking 7 resets it.
        Dim sameCampaign = currentId <> 0 AndAlso currentId = campaign.Id
        _outboundCurrentCampaign = campaign
        If Not sameCampaign Then
            _outboundCurrentContact = Nothing
            UpdateOutboundContactUi(Nothing)
            _outboundCurrentAttemptId = 0
            _outboundAwaitingWrapup = False
            _outboundCallInProgress = False
        End If

        ' Config is fetched on every selection, even when the same campaign is picked again.
        Dim config = Await _chatService.GetOutboundCampaignConfigAsync(campaign.Id)
        _outboundConfig = config
        UpdateOutboundConfigUi(config)
        UpdateOutboundModeLabel(campaign)
        UpdateOutboundCampaignControls()
        UpdateOutboundOperatorState()
        Await LoadOutboundSummaryAsync()

        ' A next contact is requested for a new campaign, or for the same one when no contact is
        ' held.
        If Not sameCampaign OrElse _outboundCurrentContact Is Nothing Then
            Await LoadOutboundNextContactAsync()
        End If
    End Function

    Private Async Function SetOutboundCampaignStatusAsync(status As String) As Task
        If _outboundCurrentCampaign Is Nothing Then
            Return
        End If
        Dim updated = Await _chatService.SetOutboundCampaignStatusAsync(_outboundCurrentCampaign.Id, status)
        ' A Nothing result leaves the local status unchanged.
        If updated Is Nothing Then
            MessageBox.Show("Не удалось изменить статус кампании.", "Обзвон", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The returned status is kept on the campaign the list holds, so labels and controls show
        ' it, and so does picking the campaign again.
        _outboundCurrentCampaign.Status = updated.Status
        UpdateOutboundModeLabel(updated)
        UpdateOutboundCampaignControls()
        ' The summary is reloaded after every successful status change.
        Await LoadOutboundSummaryAsync()
    End Function

End Class
