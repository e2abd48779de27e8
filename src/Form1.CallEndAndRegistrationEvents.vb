#Region "File Overview"
' ============================================================================
' File:           Form1.CallEndAndRegistrationEvents.vb
' Purpose:        Partial class for the main application window.
'                 This file handles the end of outbound calls and their wrapup
'                 state, registration changes with the SIP keep-alive timer
'                 and presence sync, queuing and upload of local recordings
'                 when a recording becomes ready, new announcement
'                 notifications with the unread state, and the hangup button
'                 of the active call banner.
'
' Notes:          Recording uploads and presence sync run in the background.
'                 Announcement handling refreshes both the chat panel and the
'                 navigation badge.
' ============================================================================
#End Region

Imports OmniPhone.Configuration
Imports OmniPhone.Ui
Imports OmniPhone.Services

Partial Public Class Form1
    Inherits Form

#Region "--- Runtime State ---"

    ''' <summary>
    ''' True from the start of an outbound call until HandleOutboundCallEnded clears it for a
    ''' matching outbound event.
    ''' </summary>
    Private _outboundCallInProgress As Boolean
    ''' <summary>
    ''' Set with _outboundWrapupStart when an outbound call ends, so that the wrapup state and its
    ''' start time change together.
    ''' </summary>
    Private _outboundAwaitingWrapup As Boolean
    Private _outboundWrapupStart As Date
    Private _outboundLastSipStatus As String
    Private _outboundLastDurationSec As Integer

#End Region

    ''' <summary>
    ''' Does nothing without a SIP service, and any exception from the hangup is discarded so the
    ''' click handler never throws.
    ''' </summary>
    Private Async Sub BannerHangup_Click(sender As Object, e As EventArgs)
        Try
            If _sipService IsNot Nothing Then
                Await _sipService.HangupAsync()
            End If
        Catch
        End Try
    End Sub

    Private Sub OnChatAnnouncementReceived(sender As Object, e As EventArgs)
        ' Marshals the unread flag, badge and toast onto the UI thread, since this event may
        ' arrive on another thread.
        BeginInvoke(New Action(Sub()
                                   _chatPanel.SetAnnouncementsUnread(True)
                                   UpdateAnnouncementsNavBadge()

                                   ' The toast and sound are shown only when the user is away from
                                   ' the Messages view or the window lacks focus; clicking the
                                   ' toast opens the announcements list.
                                   If _currentView <> MainView.Messages OrElse Not Focused Then
                                       ShowNotificationToast(
                                           "Новое объявление",
                                           "Откройте раздел объявлений",
                                           AppTheme.OrangeWarning,
                                           Sub()
                                               SelectView(MainView.Messages)
                                               _chatPanel.ShowAnnouncements()
                                           End Sub)
                                       PlayNotificationSound()
                                   End If
                               End Sub))
        ' The reload is not awaited and may run before or after the queued UI update.
        Task.Run(Function() LoadAnnouncementsAsync(False))
    End Sub

    Private Sub HandleOutboundCallEnded(e As CallEventArgs)
        ' Events that are not outbound calls leave the outbound state untouched.
        If Not IsOutboundCallEvent(e) Then Return
        _outboundCallInProgress = False
        _outboundAwaitingWrapup = True
        _outboundWrapupStart = Date.Now
        _outboundLastSipStatus = If(e.Status, "")
        ' A missing duration gives 0, and a negative one is clamped to 0; CInt rounds to nearest,
        ' so 65.6 seconds is stored as 66.
        _outboundLastDurationSec = If(e.Duration.HasValue,
            CInt(Math.Max(0.0, e.Duration.Value.TotalSeconds)), 0)
        UpdateOutboundButtons()
        UpdateOutboundOperatorState()
        ' The hangup id is fetched in the background, so _outboundLastCallId is assigned off the
        ' UI thread after the buttons have already been updated.
        Task.Run(Async Function()
                     _outboundLastCallId = Await WaitForHangupIdAsync()
                 End Function)
    End Sub

#Region "--- SIP: Registration + Recording Lock ---"

    Private Sub HandleRegistrationChangedOnUi(isRegistered As Boolean)
        _isRegistered = isRegistered
        UpdateRegistrationStatus()

        Try
            ' The keep-alive timer runs only while registered; errors from starting or stopping it
            ' are ignored.
            If tmrKeepAlive IsNot Nothing Then
                If isRegistered Then
                    tmrKeepAlive.Start()
                Else
                    tmrKeepAlive.Stop()
                End If
            End If
        Catch
        End Try

        ' Presence is re-synced only on registration, and not when the user's status is Offline.
        If isRegistered AndAlso _presenceStatus <> PresenceStatus.Offline Then
            Task.Run(Function() RetryPresenceSyncAfterRegistrationAsync())
        End If
    End Sub

    Private Sub OnSipRecordingReady(sender As Object, e As RecordingReadyEventArgs) Handles _sipService.RecordingReady
        If Not AppSettings.LocalRecordingEnabled Then
            Return
        End If

        If e Is Nothing OrElse e.Info Is Nothing Then
            Return
        End If

        Dim sipCallId = If(e.Info IsNot Nothing, e.Info.SipCallId, "")
        ' A blank id or the literal "unknown" in any letter case falls back to the most recent
        ' hangup id.
        If String.IsNullOrWhiteSpace(sipCallId) OrElse String.Equals(sipCallId, "unknown", StringComparison.OrdinalIgnoreCase) Then
            sipCallId = GetRecentHangupId()
        End If
        RecordingUploadService.QueueUpload(e.Info, sipCallId)

        If _historyService IsNot Nothing Then
            Dim info = e.Info
            Dim applyRecording As Action = Sub()
                                               _historyService.AttachRecording(info)
                                           End Sub
            ' AttachRecording runs on the UI thread because this event may be raised on another
            ' thread.
            If InvokeRequired Then
                BeginInvoke(applyRecording)
            Else
                applyRecording.Invoke()
            End If
        End If

        ' Pending uploads are pushed only while the chat service exists and is logged in.
        If _chatService IsNot Nothing AndAlso _chatService.IsLoggedIn Then
            Task.Run(Function() RecordingUploadService.UploadPendingAsync(_chatService))
        End If
    End Sub

#End Region

End Class
