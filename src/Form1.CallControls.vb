' Handles the form's call-control events: incoming SIP calls, hang-up, mute, blind transfer,
' presence resync after registration and periodic keep-alives. An incoming call goes from the SIP
' service event to a dialog shown on the UI thread. The handler awaits the dialog's result through
' a TaskCompletionSource, checks whether the caller has already cancelled, and then answers or
' rejects. Button handlers forward to async methods that wrap the SIP or audio service calls and
' show errors in message boxes. State shared across these handlers includes _sipService,
' _audioService, _presenceStatus and _ringingUiActive.
Imports System.Net.Sockets
Imports NAudio.CoreAudioApi
Imports OmniPhone.Models
Imports OmniPhone.Services

Partial Public Class Form1
    Inherits Form

    Private Async Sub OnSipIncomingCall(sender As Object, e As IncomingCallEventArgs) Handles _sipService.IncomingCallReceived
        Try
            ' A blank or whitespace caller ID is shown as "Unknown", and that same name is passed
            ' to the dialog, chat notice, reject call and external app.
            Dim callerName = If(String.IsNullOrWhiteSpace(e.CallerId), "Unknown", e.CallerId)
            Dim callId = e.CallId
            Dim ua = e.UserAgentServer

            ' When IsTaggingLocked returns True, the call is refused without showing a dialog. The
            ' chat notice is started on a background task and not awaited, so the rejection goes
            ' ahead at once.
            If IsTaggingLocked() Then
                Try
                    If _chatService IsNot Nothing AndAlso _chatService.IsLoggedIn Then
                        Task.Run(Async Function()
                                     Await _chatService.SendCallRejectAsync(callId, callerName)
                                 End Function)
                    End If
                Catch
                End Try

                If _sipService IsNot Nothing Then
                    _sipService.RejectCall(ua, callerName)
                End If
                StopIncomingRingingUI("Требуется тема звонка")
                Return
            End If

            Dim shouldAnswer As Boolean = False
            ' The dialog runs on the UI thread through BeginInvoke while this handler awaits the
            ' TaskCompletionSource; TrySetResult hands back whatever result the dialog returned.
            Dim dlgTcs As New TaskCompletionSource(Of DialogResult)()
            BeginInvoke(Sub()
                            Dim res = ShowIncomingCallDialog(callerName, callId)
                            dlgTcs.TrySetResult(res)
                        End Sub)

            Dim dlgResult = Await dlgTcs.Task
            shouldAnswer = (dlgResult = DialogResult.Yes)

            If _sipService Is Nothing Then Return
            ' The caller may hang up while the dialog is open; in that case the pending call state
            ' is cleared and neither an answer nor a reject is sent.
            If _sipService.IsCallCancelled(callId) Then
                _sipService.ClearIncomingCall()
                Return
            End If

            If shouldAnswer Then
                ' The ring timeout is cancelled before answering so it cannot fire during call
                ' setup. Invoke updates the UI flags and buttons synchronously before the answer
                ' is sent.
                CancelIncomingRingTimeout()
                Invoke(Sub()
                           _ringingUiActive = False
                           lblRingingStatus.Visible = False
                           btnHangup.Enabled = True
                           btnMute.Enabled = True
                           btnNumpad.Enabled = True
                       End Sub)

                Dim okAnswer As Boolean = Await _sipService.AnswerCallAsync(ua, callerName)
                If okAnswer Then
                    ' Trigger values 0 and 1 both launch the external app after a successful
                    ' answer; any other value skips the launch here.
                    If _externalAppTrigger = 1 OrElse _externalAppTrigger = 0 Then
                        LaunchExternalApp(callerName, callId, "answered")
                    End If
                Else
                    StopIncomingRingingUI("Answer failed")
                End If
            Else
                CancelIncomingRingTimeout()
                ' Only an explicit No, not Cancel or any other result, also places a call to "441"
                ' after 350 ms on a background task whose errors are ignored. The incoming call is
                ' rejected right away in every case.
                If dlgResult = DialogResult.No Then
                    Task.Run(Async Function()
                                 Try
                                     Await Task.Delay(350)
                                     Await _sipService.MakeCallAsync("441")
                                 Catch
                                 End Try
                             End Function)
                End If
                _sipService.RejectCall(ua, callerName)
                StopIncomingRingingUI("Rejected")
            End If

        Catch ex As Exception
            ' The ringing window and status do not outlast a failed answer or reject.
            StopIncomingRingingUI("Error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub btnHangup_Click(sender As Object, e As EventArgs) Handles btnHangup.Click
        If _sipService IsNot Nothing Then Await _sipService.HangupAsync()
    End Sub

    Public Async Function ToggleMuteAsync() As Task
        If _audioService IsNot Nothing Then
            Try
                Await _audioService.ToggleMuteAsync()
            Catch ex As Exception
                MessageBox.Show("Mute Error: " & ex.Message)
            End Try
        End If
    End Function
    Private Async Sub btnMute_Click(sender As Object, e As EventArgs) Handles btnMute.Click
        Await ToggleMuteAsync()
    End Sub

    Public Async Function InitiateTransferAsync() As Task
        ' Nothing happens when there is no active call or a blind transfer is already pending, so
        ' a second transfer cannot start over the first.
        If _sipService Is Nothing OrElse _sipService.IsBlindTransferPending OrElse Not _sipService.HasActiveCall Then
            Return
        End If
        Dim target = InputBox("Enter extension:", "Blind Transfer")
        ' Cancelling the InputBox returns an empty string, which ends the transfer here.
        If String.IsNullOrWhiteSpace(target) Then
            Return
        End If
        Try
            Dim success = Await _sipService.BlindTransferAsync(target)
            If Not success Then
                MessageBox.Show("Transfer Failed")
            End If
        Catch ex As Exception
            MessageBox.Show("Transfer Error: " & ex.Message)
        End Try
    End Function

    Private Async Sub btnTransfer_Click(sender As Object, e As EventArgs) Handles btnTransfer.Click
        Await InitiateTransferAsync()
    End Sub

    Private Async Function RetryPresenceSyncAfterRegistrationAsync() As Task
        Dim attemptNo As Integer = 1
        ' Makes up to 8 attempts, each followed by a 750 ms delay when it fails, so at most 8 ×
        ' 750 = 6000 ms of waiting. The loop stops early on success or once presence is Offline,
        ' and an exception counts as a failed attempt.
        While attemptNo <= 8
            Try
                If _presenceStatus = PresenceStatus.Offline Then Exit While
                Dim ok = Await SyncPresenceWithServerAsync(_presenceStatus)
                If ok Then Exit While
            Catch
            End Try
            Await Task.Delay(750)
            attemptNo += 1
        End While
    End Function

    Private Async Sub tmrKeepAlive_Tick(sender As Object, e As EventArgs) Handles tmrKeepAlive.Tick
        Try
            ' Keep-alives are sent only while registered; errors are ignored so the next tick
            ' simply tries again.
            If _sipService IsNot Nothing AndAlso _sipService.IsRegistered Then
                Await _sipService.SendKeepAliveAsync()
            End If
        Catch
            ' Ignore keep-alive errors silently
        End Try
    End Sub

End Class
