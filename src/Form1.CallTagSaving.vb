' Saves the topic tag an operator picks for a finished call and drives the tagging panel around
' it. HandleCallTaggingAsync runs after a call event. It decides whether a topic is needed, waits
' for the hangup id through WaitForHangupIdAsync and records it as the pending call. It then
' either saves a tag confirmed earlier through SavePendingCallTagAsync or shows the panel, pausing
' the SIP user when tagging is forced. SavePendingCallTagAsync sends the pending tag, then
' unpauses, clears pending state and lifts the tagging lock. Both methods drop re-entrant calls
' with a lock-guarded flag and marshal UI work with Invoke when off the UI thread.
Imports System.Media
Imports System.Text.Json
Imports System.Net.Http
Imports OmniPhone.Services

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns True only when the backend reports success. Every early exit returns False without
    ''' contacting the server, and the Finally block resets the in-progress flag on all paths,
    ''' exceptions included.
    ''' </summary>
    Private Async Function SavePendingCallTagAsync() As Task(Of Boolean)
        ' Test and set happen under one lock, so a second caller arriving while a save is awaiting
        ' the server returns False at once instead of sending the tag twice.
        SyncLock _savingTagLock
            If _savingTagInProgress Then
                Return False
            End If
            _savingTagInProgress = True
        End SyncLock
        Try
            ' A tag must be both confirmed and have a positive id; a zero or negative id means
            ' nothing has been picked.
            If Not _pendingTagConfirmed OrElse _pendingTagId <= 0 Then
                Return False
            End If
            ' Saving is refused while a call is live or dialing, whether the form flags or the SIP
            ' service report it, so the tag only attaches to a finished call.
            If _isCallActive OrElse _isDialing OrElse (_sipService IsNot Nothing AndAlso _sipService.IsCallActive) Then
                Return False
            End If
            If Not _isCallActive Then
                ApplyTaggingLockState(True)
            End If
            ' Without a backend session nothing can be sent, so the method gives up with False.
            If Not Await EnsureBackendSessionAsync() Then
                Return False
            End If
            ' Reuses the id captured at hangup. If none is stored, it polls for up to about four
            ' seconds and caches the result, which may be the literal "unknown".
            Dim callId = _pendingCallUniqueId
            If String.IsNullOrWhiteSpace(callId) Then
                callId = Await WaitForHangupIdAsync()
                _pendingCallUniqueId = callId
            End If
            ' A blank or "unknown" id only puts an amber warning on the label; the save below is
            ' still attempted with that value.
            If String.IsNullOrWhiteSpace(callId) OrElse String.Equals(callId, "unknown", StringComparison.OrdinalIgnoreCase) Then
                Dim reason = If(_isCallActive, "Сохраним после звонка.", "Нет call_id. Привяжем по времени.")
                If InvokeRequired Then
                    Invoke(Sub()
                               If _callTagSelectionLabel IsNot Nothing Then
                                   _callTagSelectionLabel.Text = reason
                                   _callTagSelectionLabel.ForeColor = Color.FromArgb(184, 134, 11)
                               End If
                           End Sub)
                Else
                    If _callTagSelectionLabel IsNot Nothing Then
                        _callTagSelectionLabel.Text = reason
                        _callTagSelectionLabel.ForeColor = Color.FromArgb(184, 134, 11)
                    End If
                End If
            End If
            ' Sends the pending tag id, the call id and the optional comment; a null result counts
            ' as failure.
            Dim result = Await _chatService.SaveCallTagAsync(_pendingTagId, callId, _pendingTagComment)
            Dim saved = result IsNot Nothing AndAlso result.Success
            If saved Then
                ' Undoes the pause HandleCallTaggingAsync applies under forced tagging, and only
                ' when a SIP user is known. The flag is cleared after the request, so a later save
                ' does not unpause again.
                If _pendingPause AndAlso Not String.IsNullOrWhiteSpace(_sipUser) Then
                    Await _chatService.SendCallControlAsync("unpause", _sipUser)
                    _pendingPause = False
                End If
                ' Marks this call as tagged, so a later run of HandleCallTaggingAsync clears the
                ' panel instead of prompting.
                _tagSavedForCall = True
                If InvokeRequired Then
                    Invoke(Sub()
                               If _callTagSelectionLabel IsNot Nothing Then
                                   _callTagSelectionLabel.Text = "Тема сохранена."
                                   _callTagSelectionLabel.ForeColor = Color.FromArgb(34, 139, 34)
                               End If
                               If _callTagSaveButton IsNot Nothing Then
                                   _callTagSaveButton.Enabled = False
                               End If
                           End Sub)
                Else
                    If _callTagSelectionLabel IsNot Nothing Then
                        _callTagSelectionLabel.Text = "Тема сохранена."
                        _callTagSelectionLabel.ForeColor = Color.FromArgb(34, 139, 34)
                    End If
                    If _callTagSaveButton IsNot Nothing Then
                        _callTagSaveButton.Enabled = False
                    End If
                End If
                ' Pending state is cleared before the operator is unlocked, so nothing remains to
                ' be saved twice.
                ClearPendingTaggingState()
                ApplyTaggingLockState(False)
                ' The panel is hidden and reset only when no call is in progress.
                If Not _isCallActive Then
                    If InvokeRequired Then
                        Invoke(Sub()
                                   HideCallTagPanel()
                                   ClearCallTagUi()
                               End Sub)
                    Else
                        HideCallTagPanel()
                        ClearCallTagUi()
                    End If
                End If
            Else
                ' The server message replaces the generic text when present. A message containing
                ' "call_id" is shown as a missing-id warning rather than an error box.
                Dim failMessage = "Не удалось сохранить тему звонка."
                If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.Message) Then
                    failMessage = result.Message
                End If
                If failMessage.IndexOf("call_id", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    If InvokeRequired Then
                        Invoke(Sub()
                                   If _callTagSelectionLabel IsNot Nothing Then
                                       _callTagSelectionLabel.Text = "Нет call_id. Привяжем по времени."
                                       _callTagSelectionLabel.ForeColor = Color.FromArgb(184, 134, 11)
                                   End If
                               End Sub)
                    Else
                        If _callTagSelectionLabel IsNot Nothing Then
                            _callTagSelectionLabel.Text = "Нет call_id. Привяжем по времени."
                            _callTagSelectionLabel.ForeColor = Color.FromArgb(184, 134, 11)
                        End If
                    End If
                ElseIf _isCallActive Then
                    If InvokeRequired Then
                        Invoke(Sub()
                                   If _callTagSelectionLabel IsNot Nothing Then
                                       _callTagSelectionLabel.Text = "Сейчас не удалось. Сохраним после звонка."
                                       _callTagSelectionLabel.ForeColor = Color.FromArgb(184, 134, 11)
                                   End If
                               End Sub)
                    Else
                        If _callTagSelectionLabel IsNot Nothing Then
                            _callTagSelectionLabel.Text = "Сейчас не удалось. Сохраним после звонка."
                            _callTagSelectionLabel.ForeColor = Color.FromArgb(184, 134, 11)
                        End If
                    End If
                Else
                    ' The failure reaches the operator as a modal warning only when it is not a
                    ' call-id problem and no call is active.
                    If InvokeRequired Then
                        Invoke(Sub() MessageBox.Show(failMessage, "Тегирование", MessageBoxButtons.OK, MessageBoxIcon.Warning))
                    Else
                        MessageBox.Show(failMessage, "Тегирование", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            End If
            Return saved
        Finally
            ' The flag is cleared under the same lock used for the test and set, so the next
            ' caller sees the reset.
            SyncLock _savingTagLock
                _savingTagInProgress = False
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Decides after a call event between dropping the tagging UI, auto-saving a tag confirmed
    ''' earlier, or prompting with the tag panel. A second invocation while one is running returns
    ''' at once.
    ''' </summary>
    Private Async Function HandleCallTaggingAsync(e As CallEventArgs) As Task
        SyncLock _taggingLock
            If _taggingInProgress Then
                Return
            End If
            _taggingInProgress = True
        End SyncLock
        Try
            ' If a tag is already saved for this call, there is no prompt: the panel and pending
            ' state are cleared and the operator is unlocked.
            If _tagSavedForCall Then
                If InvokeRequired Then
                    Invoke(Sub()
                               HideCallTagPanel()
                               ClearCallTagUi()
                               ClearPendingTaggingState()
                               ApplyTaggingLockState(False)
                           End Sub)
                Else
                    HideCallTagPanel()
                    ClearCallTagUi()
                    ClearPendingTaggingState()
                    ApplyTaggingLockState(False)
                End If
                Return
            End If
            ' Tags are loaded before _taggingEnabled is read. When tagging is off, the tagging UI
            ' is disabled and the handler stops.
            Await EnsureCallTagsLoadedAsync(True)
            If Not _taggingEnabled Then
                If InvokeRequired Then
                    Invoke(Sub() DisableTaggingUi())
                Else
                    DisableTaggingUi()
                End If
                Return
            End If
            ' ShouldPromptForTag judges from the event whether this call needs a topic. If not,
            ' the panel and pending state are cleared.
            If Not ShouldPromptForTag(e) Then
                If InvokeRequired Then
                    Invoke(Sub()
                               HideCallTagPanel()
                               ClearCallTagUi()
                               ClearPendingTaggingState()
                               ApplyTaggingLockState(False)
                           End Sub)
                Else
                    HideCallTagPanel()
                    ClearCallTagUi()
                    ClearPendingTaggingState()
                    ApplyTaggingLockState(False)
                End If
                Return
            End If
            If Not Await EnsureBackendSessionAsync() Then
                ApplyTaggingLockState(False)
                Return
            End If
            If Not Await EnsureCallTagsLoadedAsync(True) Then
                Invoke(Sub() ShowTagLoadError())
                ApplyTaggingLockState(False)
                Return
            End If
            ' The operator stays locked from here until a tag is saved or the flow is dropped.
            ApplyTaggingLockState(True)
            ' Waits up to about four seconds for the hangup id, then consumes it: the stored id
            ' and time are reset under _taggingLock so the next call cannot reuse them.
            Dim pendingUniqueId = Await WaitForHangupIdAsync()
            SyncLock _taggingLock
                _lastHangupUniqueId = ""
                _lastHangupAt = DateTime.MinValue
            End SyncLock
            _pendingCallUniqueId = pendingUniqueId
            ' The end time is recorded with the id; together they form the pending call the tag
            ' will attach to.
            _pendingCallEndedAt = DateTime.Now
            Dim autoSaved = False
            ' A tag chosen and confirmed before the call ended is saved right away; on success the
            ' panel is hidden and the handler returns.
            If _pendingTagConfirmed AndAlso _pendingTagId > 0 Then
                autoSaved = Await SavePendingCallTagAsync()
            End If
            If autoSaved Then
                If InvokeRequired Then
                    Invoke(Sub() HideCallTagPanel())
                Else
                    HideCallTagPanel()
                End If
                ApplyTaggingLockState(False)
                Return
            End If
            ' Under forced tagging the SIP user is paused once. _pendingPause prevents a second
            ' pause and lets the successful save send the matching unpause.
            If _forceTagging AndAlso Not String.IsNullOrWhiteSpace(_sipUser) AndAlso Not _pendingPause Then
                Await _chatService.SendCallControlAsync("pause", _sipUser)
                _pendingPause = True
            End If
            ' The panel is built and shown with a red prompt asking for a topic.
            If InvokeRequired Then
                Invoke(Sub()
                           InitializeCallTagPanel()
                           ShowCallTagPanel()
                           If _callTagSelectionLabel IsNot Nothing Then
                               _callTagSelectionLabel.Text = "Требуется выбрать тему звонка."
                               _callTagSelectionLabel.ForeColor = Color.DarkRed
                           End If
                       End Sub)
            Else
                InitializeCallTagPanel()
                ShowCallTagPanel()
                If _callTagSelectionLabel IsNot Nothing Then
                    _callTagSelectionLabel.Text = "Требуется выбрать тему звонка."
                    _callTagSelectionLabel.ForeColor = Color.DarkRed
                End If
            End If
        Finally
            SyncLock _taggingLock
                _taggingInProgress = False
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Polls GetRecentHangupId every TaggingHangupPollMs until it yields a real id, giving up after
    ''' about 4000 ms of wall-clock time. For example, an id that appears after 1.2 s is returned at
    ''' the next poll after it appears; if none appears, "unknown" is returned.
    ''' </summary>
    Private Async Function WaitForHangupIdAsync() As Task(Of String)
        Dim startedAt = DateTime.Now
        Do
            Dim uniqueId = GetRecentHangupId()
            ' A blank value and "unknown" in any letter case both count as not yet available.
            If Not String.IsNullOrWhiteSpace(uniqueId) AndAlso Not String.Equals(uniqueId, "unknown", StringComparison.OrdinalIgnoreCase) Then
                Return uniqueId
            End If
            ' The timeout is checked before the delay, so the total wait can exceed 4000 ms by up
            ' to one poll interval plus the time spent in GetRecentHangupId.
            If (DateTime.Now - startedAt).TotalMilliseconds >= 4000 Then
                Exit Do
            End If
            Await Task.Delay(TaggingHangupPollMs)
        Loop
        ' SavePendingCallTagAsync treats this sentinel the same as a blank id.
        Return "unknown"
    End Function

End Class
