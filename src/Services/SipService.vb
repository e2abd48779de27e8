' Runs a two-line SIP softphone on SIPSorcery. It registers with a server, takes incoming calls,
' places outgoing calls, and handles hold, swap, two-line conference, DTMF and blind transfer,
' reporting each change to the UI through events. Each call lives in a CallSlot held in
' _activeCall or _heldCall; the slot carries the call's user agent, media session, audio endpoint,
' recording key and Call-ID. A failed outgoing INVITE can be reported by the library callback, by
' the transaction state handler, by the raw transport response and request handlers, or by the
' dial path itself. Each of these resolves a slot and runs FinalizeCallAsync, whose per-slot
' FinalizeMarker lets only the first run take effect. Register or EnsureSipStackReady must create
' the transport and the shared user agent before any call can be placed or received.
Imports OmniPhone.UI
Imports OmniPhone.Services
Imports SIPSorcery.SIP
Imports SIPSorcery.SIP.App
Imports SIPSorcery.Net
Imports SIPSorcery.Media
Imports System.Net
Imports System.Net.Sockets
Imports System.Drawing
Imports System.Reflection
Imports SIPSorceryMedia.Windows
Imports System.Text.RegularExpressions

Namespace Services
''' <summary>
''' Shared state (slots, incoming Call-ID, registration flag) is touched from UI calls, library
''' callbacks and Task.Run continuations. Only the blind-transfer flag, the registration state
''' values and the cancelled-Call-ID set go through Interlocked, Volatile or a concurrent
''' collection. Dispose runs Shutdown once.
''' </summary>
Public Class SipService
    Implements IDisposable

    ' Запрашиваем перевод вызова (Refer) без заголовка Replaces.

    Private _blindTransferPending As Integer

    ''' <summary>
    ''' _blindTransferPending is 1 while BlindTransferAsync holds its claim and 0 otherwise. It is
    ''' an Integer because Interlocked.CompareExchange needs one, and the read goes through Volatile
    ''' so any thread sees the latest write.
    ''' </summary>
    Public ReadOnly Property IsBlindTransferPending As Boolean
        Get
            Return Threading.Volatile.Read(_blindTransferPending) <> 0
        End Get
    End Property

    ' ==========================================
    ' SIP INTERACTIONS
    ' ==========================================

    Private ReadOnly _incomingAnswerGate As New Threading.SemaphoreSlim(1, 1)
    ' Обработчик отмены звонка, инициированной сервером (Asterisk).
    ' Не сбрасывает вызов, зато очищает состояние входящего вызова, чтобы не оставлять "зависший" статус.
    Private Sub OnServerCallCancelled(uas As App.ISIPServerUserAgent, cancelRequest As SIPRequest)
        ' Handler for the shared agent's ServerCallCancelled event, attached in Register and
        ' EnsureSipStackReady. Recording the Call-ID is what makes IsCallCancelled return True for
        ' this call afterwards, which is how answer and reject code learns that the caller already
        ' gave up.
        Try
            SafeSipLog($"DEBUG: ServerCallCancelled fired!{Environment.NewLine}")

            ' 1. Если _incomingCallId уже сброшен (например, OnCallHungup уже отработал),
            '    читаем Call-ID из CANCEL-запроса напрямую.
            '    Это закрывает race condition при ранней отмене (заезд робота),
            '    когда трубка ещё не была поднята.
            If cancelRequest IsNot Nothing Then
                ' The CANCEL request's own header is used when the library passes one; the UAS's
                ' original INVITE is used only as a second source. With neither present, nothing
                ' is recorded.
                _cancelledCallIds.TryAdd(cancelRequest.Header.CallId, 0)
            ElseIf uas IsNot Nothing AndAlso uas.CallRequest IsNot Nothing Then
                _cancelledCallIds.TryAdd(uas.CallRequest.Header.CallId, 0)
            End If


            ' 2. Сначала сохраняем caller ДО сброса состояния входящего вызова.
            Dim callerId = If(String.IsNullOrWhiteSpace(_pendingIncomingCaller),
                          CurrentCallNumber, _pendingIncomingCaller)

            ' 3. Сбрасываем состояние в сервисе - звонок отменён.
            _incomingCallId = Nothing
            ' After this, HasIncomingCall is False. The CallEnded below carries no duration and
            ' IsSecondary False, because the call never reached a slot.
            _pendingIncomingCaller = ""

            ' 4. Уведомляем подписчиков.
            '    - CallCancelled: входящий вызов снят.
            RaiseEvent CallCancelled(Me, callerId)
            '    - CallEnded: вызов завершён с причиной "Caller cancelled".
            RaiseEvent CallEnded(Me, New CallEventArgs("Incoming", callerId, Nothing, "Caller cancelled", False))
        Catch ex As Exception
            ' Exceptions thrown by CallCancelled or CallEnded subscribers also land here, so a
            ' failing UI handler only adds a log line.
            SafeSipLog($"ERROR: ServerCallCancelled Exception: {ex.Message}{Environment.NewLine}")
        End Try
    End Sub

    ' === CALL SUPERVISION HELPERS ===

    ' Жёстко отменяет pending outgoing INVITE (SEND_INVITE).
    ' Безопасен: оборачивает каждый шаг в try/catch, чтобы не уронить вызывающий код.
    Private Sub ForceCancelPendingCall(ua As SIPSorcery.SIP.App.SIPUserAgent)
        ' Makes two cancellation attempts in turn. The first is the public SIPUserAgent.Cancel.
        ' The second cancels the client user agent read through reflection from the non-public
        ' field m_uac, passing Nothing as the response argument.
        If ua Is Nothing Then Return

        Try
            ua.Cancel()
        Catch
        End Try

        Try
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
            ' GetField returns Nothing when the loaded library has no field with that name. The If
            ' then yields Nothing and TryCast keeps uac Nothing, so the second attempt is simply
            ' skipped.
            Dim uacField As FieldInfo = GetType(SIPSorcery.SIP.App.SIPUserAgent).GetField("m_uac", flags)
            Dim uac = TryCast(If(uacField IsNot Nothing, uacField.GetValue(ua), Nothing), SIPSorcery.SIP.App.SIPClientUserAgent)
            If uac IsNot Nothing Then
                uac.Cancel(Nothing)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Matches by object reference to the agent, not by Call-ID, with the active slot checked
    ''' before the held one. Incoming slots carry the shared _userAgent, so passing _userAgent finds
    ''' an answered incoming call.
    ''' </summary>
    Private Function GetSlotByUserAgent(ua As SIPSorcery.SIP.App.SIPUserAgent) As CallSlot
        If ua Is Nothing Then Return Nothing
        If _activeCall IsNot Nothing AndAlso _activeCall.UserAgent Is ua Then Return _activeCall
        If _heldCall IsNot Nothing AndAlso _heldCall.UserAgent Is ua Then Return _heldCall
        Return Nothing
    End Function

    ''' <summary>
    ''' Only outgoing slots can match, because IsCallIdMatch rejects any other direction. If both
    ''' slots report the same Call-ID, the active one wins. A blank Call-ID matches nothing.
    ''' </summary>
    Private Function FindOutgoingSlotByCallId(callId As String) As CallSlot
        If String.IsNullOrWhiteSpace(callId) Then Return Nothing
        If IsCallIdMatch(_activeCall, callId) Then Return _activeCall
        If IsCallIdMatch(_heldCall, callId) Then Return _heldCall
        Return Nothing
    End Function

    ''' <summary>
    ''' Fallback for failure events whose Call-ID resolves to no slot. Only the active slot
    ''' qualifies, and only when it is outgoing and its agent is still calling without an
    ''' established dialog, which is an INVITE still waiting for a final answer. The held slot is
    ''' never returned.
    ''' </summary>
    Private Function GetFallbackOutgoingSlot() As CallSlot
        Dim slot = _activeCall
        If slot Is Nothing Then Return Nothing
        If Not String.Equals(slot.Direction, "Outgoing", StringComparison.OrdinalIgnoreCase) Then Return Nothing

        Dim ua = slot.UserAgent
        If ua Is Nothing Then Return Nothing
        If ua.IsCalling AndAlso Not ua.IsCallActive Then Return slot
        Return Nothing
    End Function

    Private Function IsCallIdMatch(slot As CallSlot, callId As String) As Boolean
        If slot Is Nothing OrElse Not String.Equals(slot.Direction, "Outgoing", StringComparison.OrdinalIgnoreCase) Then Return False

        ' The slot's Call-ID is filled in lazily from its agent the first time a lookup needs it.
        ' Later lookups then compare against the cached value without querying the agent again.
        Dim slotCallId As String = slot.SipCallId
        If String.IsNullOrWhiteSpace(slotCallId) Then
            slotCallId = GetSipCallId(slot.UserAgent)
            If Not String.IsNullOrWhiteSpace(slotCallId) Then
                slot.SipCallId = slotCallId
            End If
        End If

        If String.IsNullOrWhiteSpace(slotCallId) Then Return False
        ' Both sides are non-blank at this point, and the comparison ignores case. A slot whose
        ' agent has no Call-ID yet never matches.
        Return String.Equals(slotCallId, callId, StringComparison.OrdinalIgnoreCase)
    End Function

    ' ==========================================
    ' MULTI-LINE HOLD / SWAP / CONFERENCE
    ' ==========================================

    ' Переключает Hold на активном звонке.
    Public Sub ToggleHold()
        ' Nothing happens unless the active slot's agent is calling or connected. Any exception is
        ' reported through ErrorOccurred rather than thrown to the UI.
        If HasActiveCall Then
            Try
                If _isConferenceActive Then Return ' В конференции hold недоступен
                ' With a second line present, toggling hold is the same as swapping. The current
                ' party is held and the held party comes back, so the active line is never held
                ' while the other also sits on hold.
                If HasHeldCall Then SwapCalls() : Return

                ' Hold is applied at two levels: the SIP side through the user agent, and the
                ' local media session through ApplyLocalHold. IsOnHold is the flag the rest of
                ' this class reads, for example in IsHoldActive.
                If _activeCall.IsOnHold Then
                    _activeCall.UserAgent.TakeOffHold()
                    _activeCall.IsOnHold = False
                    ApplyLocalHold(_activeCall, False)
                    RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Connected", Color.SeaGreen))
                Else
                    _activeCall.UserAgent.PutOnHold()
                    _activeCall.IsOnHold = True
                    ApplyLocalHold(_activeCall, True)
                    RaiseEvent StatusChanged(Me, New SipStatusEventArgs("On Hold", Color.Orange))
                End If
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, "Hold Error: " & ex.Message)
            End Try
        End If
    End Sub

    ' Меняет местами активный и удерживаемый вызовы.
    Public Sub SwapCalls()
        If HasActiveCall AndAlso HasHeldCall Then
            Try
                If _isConferenceActive Then Return

                ' The current line is held before the other is resumed, so at no point inside this
                ' method are both lines live. The slot objects are then exchanged so _activeCall
                ' always names the unheld line.
                _activeCall.UserAgent.PutOnHold()
                _activeCall.IsOnHold = True
                ApplyLocalHold(_activeCall, True)

                _heldCall.UserAgent.TakeOffHold()
                _heldCall.IsOnHold = False
                ApplyLocalHold(_heldCall, False)

                ' Swap slots
                Dim tmp = _activeCall
                _activeCall = _heldCall
                _heldCall = tmp

                ' Audio playback follows _activeCall, so after the exchange the audio service is
                ' pointed at the newly active slot's endpoint.
                _audioService.SetActiveEndPoint(_activeCall.AudioEndPoint)
                RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Connected", Color.SeaGreen))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, "Swap Error: " & ex.Message)
            End Try
        End If
    End Sub

    ' Переключает режим конференции между двумя линиями.
    Public Sub ToggleConference()
        ' The conference state is nothing more than both lines off hold at the same time with
        ' _isConferenceActive set. Leaving it re-holds only _heldCall, so the line in _activeCall
        ' stays live. While the flag is True, ToggleHold and SwapCalls return without doing
        ' anything.
        If HasActiveCall AndAlso HasHeldCall Then
            Try
                If _isConferenceActive Then
                    If _heldCall IsNot Nothing Then
                        _heldCall.UserAgent.PutOnHold()
                        _heldCall.IsOnHold = True
                        ApplyLocalHold(_heldCall, True)
                    End If
                    _isConferenceActive = False
                    RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Connected", Color.SeaGreen))
                Else
                    ' The active line is resumed only when it is actually held, while the held
                    ' line is resumed unconditionally. Either way, both end up with IsOnHold
                    ' False.
                    If _activeCall IsNot Nothing AndAlso _activeCall.IsOnHold Then
                        _activeCall.UserAgent.TakeOffHold()
                        _activeCall.IsOnHold = False
                        ApplyLocalHold(_activeCall, False)
                    End If
                    If _heldCall IsNot Nothing Then
                        _heldCall.UserAgent.TakeOffHold()
                        _heldCall.IsOnHold = False
                        ApplyLocalHold(_heldCall, False)
                    End If
                    _isConferenceActive = True
                    RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Conference", Color.SeaGreen))
                End If
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, "Conference Error: " & ex.Message)
            End Try
        End If
    End Sub

    ' Отправляет сигнал DTMF в активный вызов.
    Public Sub SendDTMF(digit As String)
        If HasActiveCall Then
            Try
                Dim tone As Byte
                ' Digits parse straight to their tone code, so "5" sends 5; "*" sends 10 and "#"
                ' sends 11. Byte.TryParse also accepts values such as "12" or "200", and those are
                ' sent unchanged. Letters and blank input send nothing, and send errors are
                ' swallowed.
                If Byte.TryParse(digit, tone) Then
                    _activeCall.UserAgent.SendDtmf(tone)
                ElseIf digit = "*" Then
                    _activeCall.UserAgent.SendDtmf(10)
                ElseIf digit = "#" Then
                    _activeCall.UserAgent.SendDtmf(11)
                End If
            Catch
            End Try
        End If
    End Sub

    ' В SIP-стеке UAS-вызов сам выходит из состояния incoming после BYE/CANCEL.
    ' Повторный app-level reject для уже завершённого диалога трактуется стеком
    ' как повреждение состояния вызова и может приводить к ObjectDisposedException.
    Private Sub ResetFailedIncomingAnswer(uasServer As SIPServerUserAgent)
        Try
            ' The reject is attempted as a 480 Temporarily Unavailable and any exception is
            ' dropped, because the dialog may already be gone by the time an answer fails.
            uasServer?.Reject(SIPResponseStatusCodesEnum.TemporarilyUnavailable, Nothing)
        Catch
        End Try

        ' Clears the pending incoming state so HasIncomingCall is False even when the reject above
        ' failed.
        _incomingCallId = Nothing
        _pendingIncomingCaller = ""
    End Sub

    ' === OUTGOING CALL LIFECYCLE HELPERS ===

    ' Фабрика outgoing-агентов.
    ' Убедись что стек и прослушка уже есть: _sipTransport + _userAgent.
    ' Тогда обычно уже ничего ручками настраивать не надо.
    Private Function CreateOutgoingUserAgent() As SIPSorcery.SIP.App.SIPUserAgent
        ' Each outgoing call gets its own SIPUserAgent on the shared transport, so two lines keep
        ' separate dialogs. No OnIncomingCall handler is attached, so incoming INVITEs are handled
        ' only by the shared _userAgent.
        Dim ua As New App.SIPUserAgent(_sipTransport, Nothing, False, Nothing)

        ' Вешаем те же сервисные обработчики, что и на входящие,
        ' чтобы это был тот же lifecycle, только с другой стороны.
        AddHandler ua.OnCallHungup,
            Sub(dialog As SIPDialogue)
                ' Each lambda captures this particular agent, so the shared handlers receive the
                ' agent and can find the owning slot by reference through GetSlotByUserAgent.
                OnCallHungup(ua, dialog)
            End Sub

        AddHandler ua.ClientCallFailed,
        Sub(uac As App.ISIPClientUserAgent, err As String, resp As SIPResponse)
            OnOutgoingCallFailed(ua, uac, err, resp)
        End Sub
        ' Transaction state changes are watched so that a final error response to this agent's
        ' INVITE finalizes the slot even if ClientCallFailed does not fire for it.
        AddHandler ua.OnTransactionStateChange,
        Sub(tx As SIPTransaction)
            OnOutgoingTransactionStateChanged(ua, tx)
        End Sub
        Return ua
    End Function

    ' Единая точка обработки неуспешного исходящего вызова.
    Private Sub OnOutgoingCallFailed(ua As SIPSorcery.SIP.App.SIPUserAgent,
                                 uac As SIPSorcery.SIP.App.ISIPClientUserAgent,
                                 errorMsg As String,
                                 resp As SIPSorcery.SIP.SIPResponse)
        ' The slot is looked up by agent reference first, then through the fallback for a
        ' still-dialing active outgoing call. With no slot at all, the failure is only logged.
        Dim slot = GetSlotByUserAgent(ua)

        If slot Is Nothing Then
            slot = GetFallbackOutgoingSlot()
        End If

        If slot Is Nothing Then
            SafeSipLog($"OUT CALL FAILED (no slot) err='{errorMsg}' code='{If(resp IsNot Nothing, resp.StatusCode.ToString(), "?")}'{Environment.NewLine}")
            Return
        End If

        ' StartTime is set only once a call connects, so a call that never connected is finalized
        ' with a duration of Nothing.
        Dim tookTime As TimeSpan? = Nothing
        If slot.StartTime.HasValue Then
            tookTime = DateTime.Now - slot.StartTime.Value
        End If

        Dim statusText As String = BuildOutgoingFailStatus(errorMsg, resp)
        ' Kept on the slot, so the finalize in PlaceOutgoingCallAsync reports it too if it runs
        ' before the one queued below.
        slot.FailureStatus = statusText
        RaiseEvent StatusChanged(Me, New SipStatusEventArgs(statusText, Color.DarkRed))

        ' Отдельный фоновый finalize через общую точку FinalizeCallAsync
        ' без UI-await и без плясок с поездом.
        Task.Run(Async Function()
                     Await FinalizeCallAsync(slot, statusText, tookTime)
                 End Function)
    End Sub

    Private Sub OnOutgoingTransactionStateChanged(ua As SIPSorcery.SIP.App.SIPUserAgent,
                                              tx As SIPSorcery.SIP.SIPTransaction)
        Try
            If tx Is Nothing Then Return

            ' Ловим только outgoing SIP call.
            If tx.TransactionType <> SIPSorcery.SIP.SIPTransactionTypesEnum.InviteClient Then Return

            Dim req = tx.TransactionRequest
            If req Is Nothing OrElse req.Method <> SIPSorcery.SIP.SIPMethodsEnum.INVITE Then Return

            ' Only transactions that already carry a final response are considered; provisional
            ' state changes leave this Nothing and return here.
            Dim resp = tx.TransactionFinalResponse
            If resp Is Nothing Then Return

            ' Нормальные/промежуточные ответы не трогаем.
            If resp.StatusCode < 300 Then Return

            ' 401/407 — не финал, а auth-challenge.
            If resp.StatusCode = 401 OrElse resp.StatusCode = 407 Then Return
            ' ВАЖНО:
            ' Здесь больше нельзя резолвить ТОЛЬКО последний outgoing slot.
            ' Если уже есть 2 линии, failure-событие магистрали может относиться
            ' к первой (удержанной), хотя активная уже вторая.
            Dim slot = FindOutgoingSlotByCallId(resp.Header?.CallId)

            ' The fallback is also used when the Call-ID matched a slot whose agent is Nothing,
            ' since a slot without an agent cannot be checked for calling state.
            If slot Is Nothing OrElse slot.UserAgent Is Nothing Then
                slot = GetFallbackOutgoingSlot()
            End If

            If slot Is Nothing OrElse slot.UserAgent Is Nothing Then
                SafeSipLog($"TX final {resp.StatusCode} ignored (no slot for CallID={resp.Header?.CallId}) Time: {DateTime.Now}{Environment.NewLine}")

                Return
            End If


            ' Защита от double finalize:
            ' если стек уже где-то показал активный диалог, post-failure не трогаем.
            If slot.UserAgent.IsCallActive Then Return

            ' На этом этапе строим failure только если stack сам ещё считает, что диалог "calling".
            ' Это отсекает часть случаев, когда клиент уже подхватил поздние/кривые hangup-сигналы.
            If Not slot.UserAgent.IsCalling Then Return

            ' The duration is Nothing unless the slot had already connected, mirroring
            ' OnOutgoingCallFailed.
            Dim tookTime As TimeSpan? = Nothing
            If slot.StartTime.HasValue Then
                tookTime = DateTime.Now - slot.StartTime.Value
            End If

            Dim statusText As String = BuildOutgoingFailStatus(Nothing, resp)


            ' The finalize is queued on the thread pool here too. If another path finalized the
            ' slot first, this run only logs a skip.
            Task.Run(Async Function()
                         Await FinalizeCallAsync(slot, statusText, tookTime)
                     End Function)
        Catch ex As Exception
            SafeSipLog($"TX STATE ERROR: {ex.Message}{Environment.NewLine}")

        End Try
    End Sub

    ''' <summary>
    ''' A SIP response always outranks the error text. 486 becomes "Busy", 404 becomes "Failed
    ''' (404)", no response with the text "Timeout" becomes "Timeout", and neither input gives "Call
    ''' failed".
    ''' </summary>
    Private Function BuildOutgoingFailStatus(errorMsg As String, resp As SIPSorcery.SIP.SIPResponse) As String
        If resp IsNot Nothing Then
            Select Case resp.StatusCode
                Case 486 : Return "Busy"
                Case 603 : Return "Declined"
                Case 487 : Return "Cancelled"
                Case 480 : Return "No answer"
                Case Else : Return $"Failed ({resp.StatusCode})"
            End Select
        End If

        If Not String.IsNullOrWhiteSpace(errorMsg) Then
            Return errorMsg
        End If

        Return "Call failed"
    End Function

    ''' <summary>
    ''' Returns True when there is no active call, since there is nothing to hold. On success it
    ''' also clears the conference flag. On failure it raises ErrorOccurred and returns False,
    ''' leaving IsOnHold at whatever was set before the throw.
    ''' </summary>
    Private Function HoldActiveForSecondCall() As Boolean
        If Not HasActiveCall Then Return True

        Try
            _activeCall.UserAgent.PutOnHold()
            _activeCall.IsOnHold = True
            ApplyLocalHold(_activeCall, True)
            _isConferenceActive = False
            Return True
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, "Hold Error: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Promotes _heldCall to _activeCall after taking it off hold. If TakeOffHold throws, the catch
    ''' leaves both slots as they were.
    ''' </summary>
    Private Sub ResumeHeldAfterFailedCall()
        Try
            If _heldCall Is Nothing Then Return

            _heldCall.UserAgent.TakeOffHold()
            _heldCall.IsOnHold = False
            ApplyLocalHold(_heldCall, False)

            _activeCall = _heldCall
            _heldCall = Nothing
            _audioService.SetActiveEndPoint(_activeCall.AudioEndPoint)
            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Connected", Color.SeaGreen))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Local-media counterpart of the user agent's hold. A slot without a media session is skipped,
    ''' and media exceptions are swallowed so SIP-level hold state is not rolled back.
    ''' </summary>
    Private Sub ApplyLocalHold(slot As CallSlot, hold As Boolean)
        If slot Is Nothing OrElse slot.MediaSession Is Nothing Then Return

        Dim session = slot.MediaSession
        If session Is Nothing Then Return

        Try
            If hold Then
                session.PutOnHold()
            Else
                session.TakeOffHold()
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Prefers the established dialog's Call-ID and falls back to the call descriptor's. Each read
    ''' is guarded separately, so a throw from the first still lets the second be tried. The result
    ''' is "" rather than Nothing when neither is known.
    ''' </summary>
    Private Function GetSipCallId(ua As SIPSorcery.SIP.App.SIPUserAgent) As String
        Dim callId As String = ""

        Try
            If ua IsNot Nothing AndAlso ua.Dialogue IsNot Nothing Then
                callId = ua.Dialogue.CallId
            End If
        Catch
        End Try

        If Not String.IsNullOrWhiteSpace(callId) Then
            Return callId
        End If

        Try
            If ua IsNot Nothing AndAlso ua.CallDescriptor IsNot Nothing Then
                callId = ua.CallDescriptor.CallId
            End If
        Catch
        End Try

        Return If(callId, "")
    End Function

    ''' <summary>
    ''' Runs only when a recording service is set and the slot has both a media session and an
    ''' endpoint. The RecordingKey it stores is what FinalizeCallAsync later uses to stop the
    ''' recording; without a key, no stop is requested.
    ''' </summary>
    Private Sub StartSlotRecording(slot As CallSlot)
        If slot Is Nothing OrElse _recordingService Is Nothing Then Return
        If slot.MediaSession Is Nothing OrElse slot.AudioEndPoint Is Nothing Then Return

        ' StartTime is normally set before this runs. The current time covers a slot that reaches
        ' here without one.
        Dim startedAt = If(slot.StartTime, DateTime.Now)

        Dim sipCallId As String = GetSipCallId(slot.UserAgent)
        slot.SipCallId = sipCallId

        Dim correlationId As String = sipCallId
        If String.IsNullOrWhiteSpace(correlationId) Then
            ' With no Call-ID available, a random GUID in "N" format (32 hex characters, no
            ' dashes) becomes the correlation key, while the sipCallId argument stays blank.
            correlationId = Guid.NewGuid().ToString("N")
        End If

        slot.RecordingKey = _recordingService.StartRecording(
        correlationId,
        slot.Direction,
        slot.Number,
        startedAt,
        slot.MediaSession,
        slot.AudioEndPoint,
                sipCallId
    )
    End Sub

    ''' <summary>
    ''' Attaches at most one probe per slot, which is why StopAudioDebug must clear the probe before
    ''' a retry can attach a fresh one. "-" stands in for an unknown Call-ID, and the resolved value
    ''' is written back to the slot. Probe output goes to the SIP log through SafeSipLog.
    ''' </summary>
    Private Sub AttachAudioDebug(slot As CallSlot, stage As String)
        If slot Is Nothing OrElse slot.AudioDebugProbe IsNot Nothing Then Return

        Dim callId As String = If(String.IsNullOrWhiteSpace(slot.SipCallId), GetSipCallId(slot.UserAgent), slot.SipCallId)
        If String.IsNullOrWhiteSpace(callId) Then callId = "-"
        slot.SipCallId = callId
        slot.AudioDebugProbe = New AudioDebugProbe(
            callId,
            slot.Direction,
            slot.Number,
            slot.AudioEndPoint,
            slot.MediaSession,
            AddressOf SafeSipLog)
        slot.AudioDebugProbe.MarkStage(stage)
    End Sub

    ''' <summary>
    ''' A retry is allowed once per bundle: only when the bundle has not already fallen back, a
    ''' specific microphone index (0 or more) was requested, and the exception is classified as a
    ''' wave-in open failure.
    ''' </summary>
    Private Function ShouldRetryWithDefaultMicrophone(ex As Exception, mediaBundle As MediaSessionBundle) As Boolean
        Return mediaBundle IsNot Nothing AndAlso
            Not mediaBundle.DefaultMicrophoneFallbackUsed AndAlso
            mediaBundle.EffectiveMicrophoneIndex >= 0 AndAlso
            AudioService.IsWaveInOpenFailure(ex)
    End Function

    ''' <summary>
    ''' Releases a media bundle that has not been stored on a slot, or is being replaced on one. The
    ''' session and the endpoint are released independently, so a failure on one does not skip the
    ''' other.
    ''' </summary>
    Private Sub DisposeMediaBundle(mediaBundle As MediaSessionBundle)
        If mediaBundle Is Nothing Then Return

        Try
            mediaBundle.Session?.Dispose()
        Catch
        End Try

        Try
            _audioService.ReleaseEndPoint(mediaBundle.EndPoint)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same release as DisposeMediaBundle, but it also clears the slot's references. A later
    ''' FinalizeCallAsync on this slot then finds no session to dispose.
    ''' </summary>
    Private Sub CleanupFailedSlotMedia(slot As CallSlot)
        If slot Is Nothing Then Return

        Try
            slot.MediaSession?.Dispose()
        Catch
        End Try

        Try
            _audioService.ReleaseEndPoint(slot.AudioEndPoint)
        Catch
        End Try

        slot.MediaSession = Nothing
        slot.AudioEndPoint = Nothing
    End Sub

    ''' <summary>
    ''' Logs the reason as a final stage before disposing the probe, then clears it so
    ''' AttachAudioDebug can attach a new one.
    ''' </summary>
    Private Sub StopAudioDebug(slot As CallSlot, reason As String)
        If slot Is Nothing OrElse slot.AudioDebugProbe Is Nothing Then Return

        Try
            slot.AudioDebugProbe.MarkStage($"stopping reason={reason}")
            slot.AudioDebugProbe.Dispose()
        Catch
        End Try

        slot.AudioDebugProbe = Nothing
    End Sub

    ' Событие, сигнализирующее об изменении состояния регистрации.
    Public Event RegistrationStateChanged As EventHandler(Of SipRegistrationStateEventArgs)

    ''' <summary>
    ''' Both values are Integers so Interlocked.Exchange can swap them. The state holds a
    ''' SipRegistrationState cast to Integer. The desired value is 1 while the user wants to stay
    ''' registered, and it stays 1 through temporary failures.
    ''' </summary>
    Private _registrationStateValue As Integer = CInt(SipRegistrationState.Disconnected)
    Private _registrationDesiredValue As Integer = 0

    Public ReadOnly Property RegistrationState As SipRegistrationState
        Get
            Return CType(Threading.Volatile.Read(_registrationStateValue), SipRegistrationState)
        End Get
    End Property

    Public ReadOnly Property IsRegistrationDesired As Boolean
        Get
            Return Threading.Volatile.Read(_registrationDesiredValue) = 1
        End Get
    End Property

    ''' <summary>
    ''' Sets the desired flag before the state, so a subscriber reacting to Registering already sees
    ''' IsRegistrationDesired True.
    ''' </summary>
    Private Sub BeginRegistrationAttempt()
        Threading.Interlocked.Exchange(_registrationDesiredValue, 1)
        SetRegistrationState(SipRegistrationState.Registering)
    End Sub

    ''' <summary>
    ''' Called when setting up the transport or registration agent throws. The desire is cleared, so
    ''' a later RegistrationRemoved reports Disconnected rather than Reconnecting.
    ''' </summary>
    Private Sub MarkRegistrationInitializationFailed(message As String)
        Threading.Interlocked.Exchange(_registrationDesiredValue, 0)
        _isRegistered = False
        _postRegisterDialReadyAtUtc = DateTime.MinValue
        SetRegistrationState(SipRegistrationState.Failed, message)
    End Sub

    ''' <summary>
    ''' Captures the previous registration before clearing it, so RegistrationChanged(False) fires
    ''' once and only when this call actually ends a registration.
    ''' </summary>
    Private Sub MarkRegistrationStoppedByUser()
        Dim wasRegistered = _isRegistered
        Threading.Interlocked.Exchange(_registrationDesiredValue, 0)
        _isRegistered = False
        _postRegisterDialReadyAtUtc = DateTime.MinValue
        SetRegistrationState(SipRegistrationState.Disconnected)

        If wasRegistered Then
            RaiseEvent RegistrationChanged(Me, False)
        End If
    End Sub

    ''' <summary>
    ''' The dial warm-up deadline is set only on the transition into registered, so periodic
    ''' re-registration does not push it out. Example: the first success at time t makes
    ''' MakeCallAsync wait until t + 1.2 s.
    ''' </summary>
    Private Sub OnRegistrationSuccessful(uri As SIPSorcery.SIP.SIPURI, resp As SIPSorcery.SIP.SIPResponse)
        Dim wasRegistered = _isRegistered
        _isRegistered = True
        Threading.Interlocked.Exchange(_registrationDesiredValue, 1)
        If Not wasRegistered Then
            _postRegisterDialReadyAtUtc = DateTime.UtcNow.AddMilliseconds(1200)
        End If
        SetRegistrationState(SipRegistrationState.Registered)

        SafeSipLog($"INFO: Registration Successful. Registered URI: {uri}{Environment.NewLine}")
        ' Try to read the "Contact" header from registration response (what server assigned)
        Try
            ' The Contact header in the 200 OK shows the address the server bound for this client,
            ' which is logged for diagnosing connectivity problems.
            If resp?.Header?.Contact IsNot Nothing AndAlso resp.Header.Contact.Count > 0 Then
                SafeSipLog($"INFO: Server sees us as: {resp.Header.Contact(0).ContactURI}{Environment.NewLine}")
            End If
        Catch
        End Try
        ' The status text carries the local time of the latest success, so it changes on every
        ' refresh. RegistrationChanged(True) fires only on the first success after being
        ' unregistered.
        RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Registered " & DateTime.Now.ToString("HH:mm:ss"), Color.SeaGreen))
        If Not wasRegistered Then
            RaiseEvent RegistrationChanged(Me, True)
        End If
    End Sub


    ''' <summary>
    ''' Reports Reconnecting with the configured retry delay and leaves the desired flag untouched.
    ''' IsRegistrationDesired therefore keeps whatever value it had.
    ''' </summary>
    Private Sub OnRegistrationTemporaryFailure(uri As SIPSorcery.SIP.SIPURI, resp As SIPSorcery.SIP.SIPResponse, message As String)
        Dim wasRegistered = _isRegistered
        _isRegistered = False
        _postRegisterDialReadyAtUtc = DateTime.MinValue
        Dim detail As String = BuildRegistrationFailureDetail(resp, message)
        SetRegistrationState(SipRegistrationState.Reconnecting, detail, AppSettings.RegistrationFailureRetrySeconds)
        SafeSipLog($"REGISTRATION TEMPORARY FAILURE: user='{_sipUser}' server='{_sipServer}' " &
                   $"detail='{detail}' retry={AppSettings.RegistrationFailureRetrySeconds}s Time: {DateTime.Now}{Environment.NewLine}")
        RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Переподключение к SIP-серверу...", Color.DarkOrange))

        If wasRegistered Then
            RaiseEvent RegistrationChanged(Me, False)
        End If
    End Sub


    ''' <summary>
    ''' Permanent failure: unlike the temporary case, the desired flag is cleared and the state
    ''' becomes Failed with no retry delay.
    ''' </summary>
    Private Sub OnRegistrationFailed(uri As SIPSorcery.SIP.SIPURI, resp As SIPSorcery.SIP.SIPResponse, message As String)
        Dim wasRegistered = _isRegistered
        _isRegistered = False
        _postRegisterDialReadyAtUtc = DateTime.MinValue
        Threading.Interlocked.Exchange(_registrationDesiredValue, 0)

        Dim detail As String = BuildRegistrationFailureDetail(resp, message)
        SetRegistrationState(SipRegistrationState.Failed, detail)
        SafeSipLog($"REGISTRATION FAILED: user='{_sipUser}' server='{_sipServer}' " &
                   $"detail='{detail}' Time: {DateTime.Now}{Environment.NewLine}")
        RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Ошибка регистрации", Color.DarkRed))

        If wasRegistered Then
            RaiseEvent RegistrationChanged(Me, False)
        End If
    End Sub


    ''' <summary>
    ''' The outcome depends on the desired flag. After Unregister the flag is 0, so the state
    ''' becomes Disconnected; a removal the user did not ask for becomes Reconnecting.
    ''' </summary>
    Private Sub OnRegistrationRemoved(uri As SIPSorcery.SIP.SIPURI, resp As SIPSorcery.SIP.SIPResponse)
        Dim wasRegistered = _isRegistered
        _isRegistered = False
        _postRegisterDialReadyAtUtc = DateTime.MinValue
        If IsRegistrationDesired Then
            SetRegistrationState(SipRegistrationState.Reconnecting, "Registration binding was removed.", AppSettings.RegistrationFailureRetrySeconds)
        Else
            SetRegistrationState(SipRegistrationState.Disconnected)
        End If
        RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Unregistered", Color.Gray))

        If wasRegistered Then
            RaiseEvent RegistrationChanged(Me, False)
        End If
    End Sub

    ''' <summary>
    ''' Exchange writes the new state and returns the old one in a single step. An event is raised
    ''' when the state changes or a non-blank message accompanies it. Repeating the same state with
    ''' no message is silent; Reconnecting twice with a detail each time raises two events.
    ''' </summary>
    Private Sub SetRegistrationState(state As SipRegistrationState, Optional message As String = "", Optional retryAfterSeconds As Integer = 0)
        If Threading.Interlocked.Exchange(_registrationStateValue, CInt(state)) <> CInt(state) OrElse
           Not String.IsNullOrWhiteSpace(message) Then
            RaiseEvent RegistrationStateChanged(Me, New SipRegistrationStateEventArgs(state, message, retryAfterSeconds))
        End If
    End Sub

    Private Function BuildRegistrationFailureDetail(resp As SIPSorcery.SIP.SIPResponse, message As String) As String
        ' CR and LF are each replaced by a space, so "auth\r\nfailed" with a 403 Forbidden
        ' response becomes "403 Forbidden: auth  failed" (two spaces). A blank message leaves just
        ' "403 Forbidden".
        Dim cleanMessage As String = If(message, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()

        If resp Is Nothing Then
            ' Without a response, a missing or blank message becomes "No SIP response.".
            Return If(String.IsNullOrWhiteSpace(cleanMessage), "No SIP response.", cleanMessage)
        End If

        Dim statusText As String = $"{resp.StatusCode} {resp.ReasonPhrase}".Trim()
        If String.IsNullOrWhiteSpace(cleanMessage) Then
            Return statusText
        End If

        Return $"{statusText}: {cleanMessage}"
    End Function

    ''' <summary>
    ''' RegistrationChanged carries True or False and fires only on transitions into or out of
    ''' registered. RegistrationStateChanged carries the finer-grained state.
    ''' </summary>
    Public Event RegistrationChanged As EventHandler(Of Boolean)

    Public Event StatusChanged As EventHandler(Of SipStatusEventArgs)
    Public Event IncomingCallReceived As EventHandler(Of IncomingCallEventArgs)
    Public Event CallStarted As EventHandler(Of CallEventArgs)
    Public Event CallEnded As EventHandler(Of CallEventArgs)
    ''' <summary>
    ''' CallCancelled carries the caller number or display text. OnRequestReceived raises it for BYE
    ''' as well as for CANCEL.
    ''' </summary>
    Public Event CallCancelled As EventHandler(Of String)
    Public Event RecordingReady As EventHandler(Of RecordingReadyEventArgs)
    Public Event ErrorOccurred As EventHandler(Of String)

    Public ReadOnly Property IsRegistered As Boolean
        Get
            Return _isRegistered
        End Get
    End Property

    Public ReadOnly Property IsCallActive As Boolean
        Get
            ' A line that is still dialing counts as a call here, because IsSlotActive accepts a
            ' calling agent as well as a connected one.
            Return HasActiveCall OrElse HasHeldCall
        End Get
    End Property

    Public ReadOnly Property HasIncomingCall As Boolean
        Get
            ' True from the moment OnIncomingCall presents an INVITE until it is answered,
            ' rejected, cancelled, cleared or any call is finalized.
            Return Not String.IsNullOrEmpty(_incomingCallId)
        End Get
    End Property

    Public ReadOnly Property HasAnyCallSlot As Boolean
        Get
            ' Tests only that slot objects exist, whatever their agent's state, so it can be True
            ' while HasActiveCall is False.
            Return (_activeCall IsNot Nothing) OrElse (_heldCall IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property HasActiveCall As Boolean
        Get
            Return IsSlotActive(_activeCall)
        End Get
    End Property

    Public ReadOnly Property HasHeldCall As Boolean
        Get
            Return IsSlotActive(_heldCall)
        End Get
    End Property

    Public ReadOnly Property CanStartNewCall As Boolean
        Get
            ' Requires registration and both lines free. MakeCallAsync applies the same rules but
            ' reports each reason separately.
            Return _isRegistered AndAlso Not HasActiveCall AndAlso Not HasHeldCall
        End Get
    End Property

    Public ReadOnly Property IsHoldActive As Boolean
        Get
            Return HasActiveCall AndAlso _activeCall.IsOnHold
        End Get
    End Property

    Public ReadOnly Property IsConferenceActive As Boolean
        Get
            Return _isConferenceActive
        End Get
    End Property

    Public ReadOnly Property CallStartTime As DateTime?
        Get
            ' StartTime is set on connect, so this is Nothing while an outgoing call is still
            ' dialing.
            If HasActiveCall Then Return _activeCall.StartTime
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property HeldCallStartTime As DateTime?
        Get
            If HasHeldCall Then Return _heldCall.StartTime
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CurrentCallDirection As String
        Get
            ' Falls back from the active line to the held one, then to the "-" placeholder.
            ' OnServerCallCancelled and OnRequestReceived use CurrentCallNumber as a caller
            ' fallback.
            If HasActiveCall Then Return _activeCall.Direction
            If HasHeldCall Then Return _heldCall.Direction
            Return "-"
        End Get
    End Property

    Public ReadOnly Property CurrentCallNumber As String
        Get
            If HasActiveCall Then Return _activeCall.Number
            If HasHeldCall Then Return _heldCall.Number
            Return "-"
        End Get
    End Property

    Public ReadOnly Property HeldCallNumber As String
        Get
            If HasHeldCall Then Return _heldCall.Number
            Return "-"
        End Get
    End Property

    ' ==========================================
    ' CONFIG
    ' ==========================================
    Private _sipServer As String = ""
    Private _sipUser As String = ""
    Private _sipPassword As String = ""
    Private _sipPort As String = AppSettings.DefaultSipPort
    ''' <summary>
    ''' Register sets this to 1 for the exact string "TCP" and to 0 for anything else.
    ''' </summary>
    Private _sipTransportType As Integer = 0

    ''' <summary>
    ''' Changing these properties does not re-register. Later calls, transfers and keep-alives read
    ''' the fields directly, and Register overwrites all five with its own arguments.
    ''' </summary>
    Public Property SipServer As String
        Get
            Return _sipServer
        End Get
        Set(value As String)
            _sipServer = value
        End Set
    End Property
    Public Property SipUser As String
        Get
            Return _sipUser
        End Get
        Set(value As String)
            _sipUser = value
        End Set
    End Property
    Public Property SipPassword As String
        Get
            Return _sipPassword
        End Get
        Set(value As String)
            _sipPassword = value
        End Set
    End Property
    Public Property SipPort As String
        Get
            Return _sipPort
        End Get
        Set(value As String)
            _sipPort = value
        End Set
    End Property
    Public Property SipTransportType As Integer
        Get
            Return _sipTransportType
        End Get
        Set(value As Integer)
            _sipTransportType = value
        End Set
    End Property

    ' ==========================================
    ' CORE VOIP COMPONENTS
    ' ==========================================
    Private _sipTransport As SIPTransport
    ''' <summary>
    ''' The shared agent: it receives every incoming INVITE and becomes the UserAgent of each
    ''' answered incoming slot. Outgoing calls use agents from CreateOutgoingUserAgent.
    ''' </summary>
    Private _userAgent As SIPUserAgent
    Private _registrationUserAgent As SIPSorcery.SIP.App.SIPRegistrationUserAgent
    Private _audioService As AudioService
    Private _recordingService As CallRecordingService

    ''' <summary>
    ''' Written only by the registration handlers and the Mark helpers; it gates dialing,
    ''' keep-alives and the "Ready" versus "Ready (Offline)" status text.
    ''' </summary>
    Private _isRegistered As Boolean = False
    ' Некоторые провайдеры отвечают 408/480 на первый INVITE сразу после 200 OK REGISTER,
    ' даже когда повторная попытка через небольшой интервал такого таймаута не даёт.
    ' Поэтому даём дорегистрации один короткий "прогрев" перед первым автодозвоном.
    Private _postRegisterDialReadyAtUtc As DateTime = DateTime.MinValue
    ' ==========================================
    ' CALL SLOTS (2-line + hold/swap/conference)
    ' ==========================================
    Private Class CallSlot
        ''' <summary>
        ''' One line of the two-line phone. AnswerCallCoreAsync and PlaceOutgoingCallAsync create
        ''' slots, which stay in _activeCall or _heldCall until FinalizeCallAsync removes them.
        ''' </summary>
        Public Property UserAgent As SIPSorcery.SIP.App.SIPUserAgent
        Public Property MediaSession As SIPSorcery.Media.VoIPMediaSession
        Public Property AudioEndPoint As SIPSorceryMedia.Windows.WindowsAudioEndPoint
        ''' <summary>
        ''' Either "Incoming" or "Outgoing" once set. The outgoing lookups compare it ignoring case.
        ''' </summary>
        Public Property Direction As String = "-"
        Public Property Number As String = "-"
        ''' <summary>
        ''' StartTime and AnsweredAt are set together when the call connects and stay Nothing while
        ''' it is still ringing or dialing. Durations are measured from StartTime.
        ''' </summary>
        Public Property StartTime As DateTime?
        Public Property AnsweredAt As DateTime?
        Public Property IsOnHold As Boolean = False
        Public Property IsSecondary As Boolean = False ' false=primary, true=secondary
        Public Property RecordingKey As String
        ''' <summary>
        ''' Filled lazily by IsCallIdMatch, StartSlotRecording, AttachAudioDebug and the dial path,
        ''' and used for Call-ID lookups and log lines.
        ''' </summary>
        Public Property SipCallId As String
        ''' <summary>
        ''' Set by OnOutgoingCallFailed, so the dial path's own finalize reports the same status
        ''' text as the callback.
        ''' </summary>
        Public Property FailureStatus As String
        ' A field, not a property: Interlocked.Exchange must swap the slot's own storage, and a
        ' property passed ByRef is swapped through a temporary copy.
        Public FinalizeMarker As Integer = 0
        Public Property AudioDebugProbe As AudioDebugProbe


    End Class
    ''' <summary>
    ''' The audio service plays _activeCall's endpoint. When the active call ends, FinalizeCallAsync
    ''' moves _heldCall into _activeCall.
    ''' </summary>
    Private _activeCall As CallSlot
    Private _heldCall As CallSlot

    Private _isConferenceActive As Boolean = False
    ''' <summary>
    ''' Call-ID of the INVITE currently presented to the user and not yet answered or rejected. It
    ''' is Nothing otherwise, and OnIncomingCall compares against it to spot repeats.
    ''' </summary>
    Private _incomingCallId As String
    Private _pendingIncomingCaller As String = ""
    ' ObjectDisposedException from SIPSorcery if ServerCallCancelled fires before ANSWER is pressed.
    ' AcceptCall works correctly; the dialogue terminates when the user clicks Answer or Decline.
    ' Потокобезопасное множество Call-ID, для которых пришёл CANCEL.
    ' Позволяет обработчику Answer/Reject мгновенно идентифицировать ситуацию,
    ' когда звонок уже отменён стороной вызова до ответа пользователя.
    Private _cancelledCallIds As New Concurrent.ConcurrentDictionary(Of String, Byte)

    ''' <summary>
    ''' Incremented atomically before each OPTIONS is sent, so the first keep-alive goes out with
    ''' CSeq 2.
    ''' </summary>
    Private _keepAliveCSeq As Integer = 1

    ' --- ЗАЩИТА ОТ ПОВТОРНОГО ВХОДЯЩЕГО VoIP-ПУША ---
    Private _recentDeclines As New Concurrent.ConcurrentDictionary(Of String, DateTime)
    ' Время окончания глобального cooldown (защита от push-шторма с другого номера).
    Private _globalDeclineUntil As DateTime = DateTime.MinValue

    ' Cooldown после отклонения входящего вызова.
    ' В течение этого периода все входящие INVITE автоматически отклоняются с кодом 603
    ' БЕЗ создания RTP-соединения.
    Private Const DECLINE_COOLDOWN_SECONDS As Integer = 20

    ''' <summary>
    ''' Makes Dispose idempotent: Shutdown runs at most once.
    ''' </summary>
    Private _disposed As Boolean = False

    ' ==========================================
    ' CONSTRUCTOR
    ' ==========================================
    Public Sub New(audioService As AudioService, Optional recordingService As CallRecordingService = Nothing)
        ' No SIP objects are created here. The transport and agents appear on the first Register
        ' or EnsureSipStackReady.
        _audioService = audioService
        _recordingService = recordingService
    End Sub

    ''' <summary>
    ''' A new service affects only recordings started afterwards. FinalizeCallAsync stops a slot's
    ''' recording through whichever service is set when the call ends.
    ''' </summary>
    Public Sub SetRecordingService(recordingService As CallRecordingService)
        _recordingService = recordingService
    End Sub

    ''' <summary>
    ''' Any failure to write the log is swallowed, so logging cannot throw into SIP callbacks or UI
    ''' code.
    ''' </summary>
    Private Sub SafeSipLog(text As String)
        Try
            SipLogWriter.Append(AppSettings.SipLogFile, text)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The server with the configured port, for registration, calls and transfers. A server that
    ''' already names a port ("host:5080"), or a blank port, leaves the server as it is.
    ''' </summary>
    Private Function GetServerWithPort() As String
        ' The port is trimmed before it is appended: server "srv" with port " 5060" gives
        ' "srv:5060". A blank port returns the server untouched.
        If String.IsNullOrWhiteSpace(_sipPort) OrElse _sipServer.Contains(":") Then Return _sipServer
        Return $"{_sipServer}:{_sipPort.Trim()}"
    End Function

    ' ==========================================
    ' REGISTRATION
    ' ==========================================
    ' Сохраняет учётные данные и запускает/перезапускает процесс регистрации SIP.
    Public Sub Register(server As String, user As String, password As String, port As String, transport As String)
        ' The credentials are stored before validation, so the properties reflect these values
        ' even when the method returns early.
        _sipServer = server
        _sipUser = user
        _sipPassword = password
        _sipPort = port
        _sipTransportType = If(transport = "TCP", 1, 0)

        If String.IsNullOrWhiteSpace(_sipServer) OrElse String.IsNullOrWhiteSpace(_sipUser) Then
            RaiseEvent ErrorOccurred(Me, "Please enter Server and User.")
            Return
        End If

        ' The state moves to Registering before any SIP object exists. If setup throws, the catch
        ' moves it on to Failed.
        BeginRegistrationAttempt()
        RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Initializing...", Color.Orange))

        Try
            ' The transport and shared agent are created once and reused by every later Register.
            ' Only the registration agent is replaced each time.
            If _sipTransport Is Nothing Then
                _sipTransport = New SIPTransport()
                Try
                    For Each channel As SIPChannel In _sipTransport.GetSIPChannels()
                        SafeSipLog($"INFO: Listening on {channel.ListeningSIPEndPoint}{Environment.NewLine}")
                    Next
                Catch
                End Try
            End If

            If _userAgent Is Nothing Then
                _userAgent = New SIPUserAgent(_sipTransport, Nothing, False, Nothing)
                AddHandler _userAgent.OnIncomingCall, AddressOf OnIncomingCall
                AddHandler _userAgent.OnCallHungup,
                    Sub(dialog As SIPDialogue)
                        OnCallHungup(_userAgent, dialog)
                    End Sub
                AddHandler _userAgent.ServerCallCancelled, AddressOf OnServerCallCancelled
            End If

            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Registering...", Color.Orange))

            ' The previous registration agent is stopped and its handlers detached before it is
            ' replaced, so its late callbacks no longer reach this service.
            If _registrationUserAgent IsNot Nothing Then
                Try
                    _registrationUserAgent.Stop(False)
                    RemoveHandler _registrationUserAgent.RegistrationSuccessful, AddressOf OnRegistrationSuccessful
                    RemoveHandler _registrationUserAgent.RegistrationFailed, AddressOf OnRegistrationFailed
                    RemoveHandler _registrationUserAgent.RegistrationTemporaryFailure, AddressOf OnRegistrationTemporaryFailure
                    RemoveHandler _registrationUserAgent.RegistrationRemoved, AddressOf OnRegistrationRemoved
                Catch
                End Try
                _registrationUserAgent = Nothing
            End If

            ' Built against the server including its port, with expiry, attempt timeout, retry
            ' delay and auth-attempt limit taken from AppSettings.
            _registrationUserAgent = New SIPRegistrationUserAgent(_sipTransport, _sipUser, _sipPassword, GetServerWithPort(),
                                                                  AppSettings.RegistrationExpiry,
                                                                  AppSettings.RegistrationAttemptTimeoutSeconds,
                                                                  AppSettings.RegistrationFailureRetrySeconds,
                                                                  AppSettings.RegistrationMaxAuthAttempts,
                                                                  True, False)
            AddHandler _registrationUserAgent.RegistrationSuccessful, AddressOf OnRegistrationSuccessful
            AddHandler _registrationUserAgent.RegistrationFailed, AddressOf OnRegistrationFailed
            AddHandler _registrationUserAgent.RegistrationTemporaryFailure, AddressOf OnRegistrationTemporaryFailure
            AddHandler _registrationUserAgent.RegistrationRemoved, AddressOf OnRegistrationRemoved

            ' Removing before adding keeps exactly one subscription per handler however many times
            ' Register or EnsureSipStackReady runs. RemoveHandler for a handler that is not
            ' attached does nothing.
            RemoveHandler _sipTransport.SIPTransportRequestReceived, AddressOf OnRequestReceived
            AddHandler _sipTransport.SIPTransportRequestReceived, AddressOf OnRequestReceived
            RemoveHandler _sipTransport.SIPTransportResponseReceived, AddressOf OnResponseReceived
            AddHandler _sipTransport.SIPTransportResponseReceived, AddressOf OnResponseReceived

            _registrationUserAgent.Start()
        Catch ex As Exception
            ' Setup failures are reported three ways: registration state Failed, ErrorOccurred and
            ' an "Error" status.
            MarkRegistrationInitializationFailed(ex.Message)
            RaiseEvent ErrorOccurred(Me, "Init Error: " & ex.Message)
            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Error", Color.DarkRed))
        End Try
    End Sub

    Public Sub Unregister()
        Try
            ' The state is marked Disconnected and the desire cleared before Stop(True). A
            ' RegistrationRemoved callback caused by the stop then sees IsRegistrationDesired
            ' False and keeps Disconnected instead of switching to Reconnecting.
            MarkRegistrationStoppedByUser()
            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Unregistering...", Color.Orange))
            If _registrationUserAgent IsNot Nothing Then
                _registrationUserAgent.Stop(True)
            End If
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, "Unregister Error: " & ex.Message)
        End Try
    End Sub

    ' ==========================================
    ' INCOMING CALLS
    ' ==========================================
    Private Sub OnIncomingCall(ua As SIPUserAgent, request As SIPRequest)
        ' The checks run in a fixed order: global decline window, busy line, repeated INVITE,
        ' second pending incoming call, per-caller decline window. Only an INVITE that passes all
        ' of them is shown to the user. Each auto-reject first accepts the request to obtain a
        ' server agent, then rejects through it, and records the Call-ID as cancelled.
        Try
            SafeSipLog($"DEBUG: OnIncomingCall. CallID: {request.Header.CallId}{Environment.NewLine}")

            ' Inside the window opened by RejectCall, every INVITE gets 603 Decline, whoever the
            ' caller is.
            If DateTime.Now < _globalDeclineUntil Then
                SafeSipLog($"DEBUG: AUTO-REJECT (global cooldown){Environment.NewLine}")
                Try
                    Dim cooldownUas = ua.AcceptCall(request)
                    _cancelledCallIds.TryAdd(request.Header.CallId, 0)
                    If cooldownUas IsNot Nothing Then
                        cooldownUas.Reject(SIPResponseStatusCodesEnum.Decline, Nothing)
                    End If
                Catch
                End Try
                Return
            End If

            ' Any ringing or connected line makes a new caller get 486 Busy Here, since this path
            ' never creates a second incoming line.
            If HasActiveCall OrElse HasHeldCall Then
                SafeSipLog($"DEBUG: AUTO-REJECT (call already active){Environment.NewLine}")
                Try
                    Dim busyUas = ua.AcceptCall(request)
                    _cancelledCallIds.TryAdd(request.Header.CallId, 0)
                    If busyUas IsNot Nothing Then
                        busyUas.Reject(SIPResponseStatusCodesEnum.BusyHere, Nothing)
                    End If
                Catch
                End Try
                Return
            End If

            ' An INVITE whose Call-ID equals the one already being presented is dropped without a
            ' response and without touching state.
            If String.Equals(_incomingCallId, request.Header.CallId, StringComparison.OrdinalIgnoreCase) Then
                SafeSipLog($"DEBUG: IGNORE duplicate incoming INVITE CallID={request.Header.CallId}{Environment.NewLine}")
                Return
            End If

            If Not String.IsNullOrWhiteSpace(_incomingCallId) AndAlso _incomingCallId <> request.Header.CallId Then
                SafeSipLog($"DEBUG: AUTO-REJECT (existing incoming){Environment.NewLine}")
                Try
                    Dim secondIncomingUas = ua.AcceptCall(request)
                    _cancelledCallIds.TryAdd(request.Header.CallId, 0)
                    If secondIncomingUas IsNot Nothing Then
                        secondIncomingUas.Reject(SIPResponseStatusCodesEnum.BusyHere, Nothing)
                    End If
                Catch
                End Try
                Return
            End If

            Dim callerDisplay = ExtractIncomingCallerDisplay(request)
            ' "Unknown" is turned into an empty key, so callers with no usable identity are never
            ' matched by the per-caller decline window.
            Dim callerForKey = If(callerDisplay = "Unknown", "", callerDisplay)
            _pendingIncomingCaller = callerDisplay
            _incomingCallId = request.Header.CallId
            Dim callerKey = NormalizeCallerKey(callerForKey)

            Dim declinedAt As DateTime
            ' Example: caller "+7 (555) 123" normalizes to "7555123". If that key was declined 12
            ' seconds ago, 12 < 20 and the call is declined again. At 25 seconds the entry is
            ' removed and the call proceeds.
            If Not String.IsNullOrWhiteSpace(callerKey) AndAlso _recentDeclines.TryGetValue(callerKey, declinedAt) Then
                If (DateTime.Now - declinedAt).TotalSeconds < DECLINE_COOLDOWN_SECONDS Then
                    Dim cooldownCallerUas = ua.AcceptCall(request)
                    _cancelledCallIds.TryAdd(request.Header.CallId, 0)
                    Try
                        cooldownCallerUas.Reject(SIPResponseStatusCodesEnum.Decline, Nothing)
                    Catch
                    End Try
                    RaiseEvent CallEnded(Me, New CallEventArgs("Incoming", callerDisplay, Nothing, "Rejected (cooldown)", False))
                    Return
                End If
                Dim removedAt As DateTime
                _recentDeclines.TryRemove(callerKey, removedAt)
            End If

            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Incoming: " & callerDisplay, Color.DarkViolet))
            ' The server agent returned here is handed to the UI inside IncomingCallReceived. The
            ' UI later passes it back to AnswerCallAsync or RejectCall.
            Dim incomingUas = ua.AcceptCall(request)
            RaiseEvent IncomingCallReceived(Me, New IncomingCallEventArgs(callerDisplay, request.Header.CallId, incomingUas, request))
        Catch ex As Exception
            SafeSipLog($"ERROR: OnIncomingCall Exception: {ex.Message}{Environment.NewLine}")
        End Try
    End Sub

    Public Sub RejectCall(uas As ISIPServerUserAgent, callerId As String)
        Try
            ' Starts the 20-second window in which OnIncomingCall declines every INVITE, and also
            ' stamps the caller's normalized key for the per-caller check.
            _globalDeclineUntil = DateTime.Now.AddSeconds(DECLINE_COOLDOWN_SECONDS)
            Dim callerKey = NormalizeCallerKey(callerId)
            If Not String.IsNullOrWhiteSpace(callerKey) Then
                _recentDeclines.AddOrUpdate(callerKey, DateTime.Now, Function(k, v) DateTime.Now)
            End If

            ' Marks the pending call as cancelled before rejecting it, so IsCallCancelled is
            ' already True for it while the reject is in flight.
            If _incomingCallId IsNot Nothing Then
                _cancelledCallIds.TryAdd(_incomingCallId, 0)
            End If

            Try
                uas.Reject(SIPResponseStatusCodesEnum.Decline, Nothing)
            Catch
            End Try

            ' The incoming state and events are updated even if the reject above threw. The outer
            ' catch drops any exception, including one from an event subscriber.
            _incomingCallId = Nothing
            _pendingIncomingCaller = ""
            RaiseEvent CallEnded(Me, New CallEventArgs("Incoming", callerId, Nothing, "Rejected", False))
            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Rejected", Color.Gray))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ClearIncomingCall()
        _incomingCallId = Nothing
        _pendingIncomingCaller = ""
    End Sub

    ''' <summary>
    ''' callId must not be Nothing, because ConcurrentDictionary.ContainsKey throws on a null key.
    ''' Nothing in this class removes entries, so the answer stays True once a Call-ID is added.
    ''' </summary>
    Public Function IsCallCancelled(callId As String) As Boolean
        Return _cancelledCallIds.ContainsKey(callId)
    End Function

    Private Function IsSlotActive(slot As CallSlot) As Boolean
        ' A slot whose agent is neither calling nor connected counts as free, even though the slot
        ' object is still stored.
        Return slot IsNot Nothing AndAlso slot.UserAgent IsNot Nothing AndAlso
            (slot.UserAgent.IsCallActive OrElse slot.UserAgent.IsCalling)
    End Function

    Private Function NormalizeCallerKey(raw As String) As String
        If String.IsNullOrWhiteSpace(raw) Then Return ""

        ' Digits alone form the key when there are any, so "+7 (555) 123-4" and "75551234"
        ' collide. A value without digits, such as "Reception", becomes "reception".
        Dim digits As New String(raw.Where(Function(ch) Char.IsDigit(ch)).ToArray())
        If digits.Length > 0 Then Return digits
        Return raw.Trim().ToLowerInvariant()
    End Function

    ' ==========================================
    ' CALLER ID EXTRACTION
    ' ==========================================
    Private Function ExtractIncomingCallerDisplay(request As SIPRequest) As String
        ' localIds collects this phone's own identities: the configured user and the To user.
        ' SelectBestCaller uses it to skip them, so a header that names the called party is never
        ' shown as the caller.
        Dim candidates As New List(Of String)()
        Dim localIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If Not String.IsNullOrWhiteSpace(_sipUser) Then
            localIds.Add(_sipUser)
        End If

        Try
            If request IsNot Nothing AndAlso request.Header IsNot Nothing AndAlso request.Header.To IsNot Nothing Then
                Dim toUser As String = request.Header.To.ToURI?.User
                If Not String.IsNullOrWhiteSpace(toUser) Then
                    localIds.Add(toUser)
                End If
            End If
        Catch
        End Try

        ' Candidates are collected in a fixed order: identity and diversion headers, the From
        ' header, the listed raw headers, then the request URI user. The order matters only for
        ' ties, because SelectBestCaller prefers the most digits and keeps the earliest candidate
        ' on a tie.
        Try
            If request IsNot Nothing AndAlso request.Header IsNot Nothing Then
                AddUriHeaderCandidates(candidates, request.Header.PassertedIdentity)
                AddUriHeaderCandidates(candidates, request.Header.HistoryInfo)
                AddUriHeaderCandidates(candidates, request.Header.Diversion)
                AddFromHeaderCandidates(candidates, request.Header.From)
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "P-Asserted-Identity")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "P-Preferred-Identity")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "Remote-Party-ID")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "X-Caller-ID")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "X-CallerID")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "X-Caller-Number")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "X-Caller-Num")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "X-Orig-CallerID")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "X-Original-CallerID")
                AddRawHeaderCandidates(candidates, request.Header.UnknownHeaders, "Caller-ID")
            End If
        Catch
        End Try

        Try
            ' The request URI user comes last, as the weakest source. It is often this phone's own
            ' number, which localIds then filters out.
            If request IsNot Nothing AndAlso request.URI IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(request.URI.User) Then
                candidates.Add(request.URI.User)
            End If
        Catch
        End Try

        Return SelectBestCaller(candidates, localIds)
    End Function

    ''' <summary>
    ''' For each header, the user-field text is taken first, then the URI user, then the header's
    ''' friendly description. At most one value per header is added, and headers that throw are
    ''' skipped.
    ''' </summary>
    Private Sub AddUriHeaderCandidates(target As IList(Of String), headers As List(Of SIPUriHeader))
        If target Is Nothing OrElse headers Is Nothing Then Return

        For Each header As SIPUriHeader In headers
            Dim candidate As String = ""
            Try
                If header IsNot Nothing Then
                    Dim userField As String = ""
                    If header.UserField IsNot Nothing Then
                        userField = header.UserField.ToString()
                    End If

                    If Not String.IsNullOrWhiteSpace(userField) Then
                        candidate = userField
                    ElseIf header.URI IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(header.URI.User) Then
                        candidate = header.URI.User
                    Else
                        candidate = header.FriendlyDescription()
                    End If
                End If
            Catch
            End Try

            If Not String.IsNullOrWhiteSpace(candidate) Then
                target.Add(candidate)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Can add up to three values: the From user field, the display name and the URI user.
    ''' Duplicates are tolerated because SelectBestCaller de-duplicates.
    ''' </summary>
    Private Sub AddFromHeaderCandidates(target As IList(Of String), fromHeader As SIPFromHeader)
        If target Is Nothing OrElse fromHeader Is Nothing Then Return

        Dim fromUser As String = ""
        If fromHeader.FromUserField IsNot Nothing Then
            fromUser = fromHeader.FromUserField.ToString()
        End If
        If Not String.IsNullOrWhiteSpace(fromUser) Then
            target.Add(fromUser)
        End If

        If Not String.IsNullOrWhiteSpace(fromHeader.FromName) Then
            target.Add(fromHeader.FromName)
        End If

        If fromHeader.FromURI IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(fromHeader.FromURI.User) Then
            target.Add(fromHeader.FromURI.User)
        End If
    End Sub

    Private Sub AddRawHeaderCandidates(target As IList(Of String), headers As List(Of String), headerName As String)
        If target Is Nothing OrElse headers Is Nothing OrElse String.IsNullOrWhiteSpace(headerName) Then Return

        For Each headerLine As String In headers
            ' The header name is matched as a prefix, ignoring case. A line starting
            ' "X-Caller-Number" therefore also matches the name "X-Caller-Num" and is added twice,
            ' and SelectBestCaller's seen set drops the repeat.
            If headerLine IsNot Nothing AndAlso headerLine.StartsWith(headerName, StringComparison.OrdinalIgnoreCase) Then
                Dim colonIndex As Integer = headerLine.IndexOf(":"c)
                ' The value is everything after the first colon, e.g. "P-Asserted-Identity:
                ' <sip:5551234@srv>" gives " <sip:5551234@srv>", which ExtractUserFromHeaderValue
                ' reduces to "5551234".
                Dim headerValue As String = If(colonIndex >= 0, headerLine.Substring(colonIndex + 1), headerLine)
                Dim extracted As String = ExtractUserFromHeaderValue(headerValue)
                If Not String.IsNullOrWhiteSpace(extracted) Then
                    target.Add(extracted)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps the candidate with the most digits and returns its digits rather than its full text.
    ''' Example with local id "101": "Reception" is taken first, "sip:101@srv" is skipped as local,
    ''' then "sip:5551234567@srv" wins with 10 digits and "5551234567" is returned.
    ''' </summary>
    Private Function SelectBestCaller(candidates As IEnumerable(Of String), localIds As HashSet(Of String)) As String
        If candidates Is Nothing Then Return "Unknown"

        Dim best As String = ""
        Dim bestDigitCount As Integer = -1
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each candidate As String In candidates
            Dim cleaned As String = CleanCallerValue(candidate)
            If Not String.IsNullOrWhiteSpace(cleaned) Then
                Dim obzvonNumber As String = TryExtractObzvonClientNumber(cleaned)
                If Not String.IsNullOrWhiteSpace(obzvonNumber) Then
                    cleaned = obzvonNumber
                End If

                If Not seen.Contains(cleaned) Then
                    seen.Add(cleaned)
                    Dim digits As String = ExtractDigits(cleaned)

                    ' A candidate is skipped when either its cleaned text or its digits-only form
                    ' equals a local identity. "sip:101@srv" and "101" are both excluded for local
                    ' id "101".
                    If localIds Is Nothing OrElse (Not localIds.Contains(cleaned) AndAlso
                        (String.IsNullOrWhiteSpace(digits) OrElse Not localIds.Contains(digits))) Then
                        Dim digitCount As Integer = If(String.IsNullOrWhiteSpace(digits), 0, digits.Length)
                        If digitCount > bestDigitCount Then
                            bestDigitCount = digitCount
                            best = If(digitCount > 0, digits, cleaned)
                        ElseIf String.IsNullOrWhiteSpace(best) Then
                            best = If(digitCount > 0, digits, cleaned)
                        End If
                    End If
                End If
            End If
        Next

        If String.IsNullOrWhiteSpace(best) Then Return "Unknown"
        Return best
    End Function

    ''' <summary>
    ''' The whole trimmed value must match, with or without the leading "*", and the last group of
    ''' digits is returned: "*88*12*5551234" and "88*12*5551234" both give "5551234". Anything else
    ''' gives "".
    ''' </summary>
    Private Function TryExtractObzvonClientNumber(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim trimmed As String = value.Trim()
        Dim match As Match = Regex.Match(trimmed, "^\*88\*\d+\*(\d+)$")
        If match.Success Then Return match.Groups(1).Value

        match = Regex.Match(trimmed, "^88\*\d+\*(\d+)$")
        If match.Success Then Return match.Groups(1).Value

        Return ""
    End Function

    Private Function CleanCallerValue(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Return ExtractUserFromHeaderValue(value)
    End Function

    ''' <summary>
    ''' Tried in order: the user part of a sip: or tel: URI, then a quoted display name, then the
    ''' text before "@", then the whole value with angle brackets trimmed. For "\"Front desk\"
    ''' &lt;sip:200@srv&gt;" the URI wins and "200" is returned.
    ''' </summary>
    Private Function ExtractUserFromHeaderValue(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim trimmed As String = value.Trim()
        Dim match As Match = Regex.Match(trimmed, "(?:sip|tel):(?<user>[^@;>]+)", RegexOptions.IgnoreCase)
        If match.Success Then Return match.Groups("user").Value.Trim()

        match = Regex.Match(trimmed, """(?<user>[^""]+)""")
        If match.Success Then Return match.Groups("user").Value.Trim()

        Dim atIndex As Integer = trimmed.IndexOf("@"c)
        If atIndex > 0 Then
            Return trimmed.Substring(0, atIndex).Trim().Trim("<"c, ">"c)
        End If

        Return trimmed.Trim().Trim("<"c, ">"c)
    End Function

    Private Function ExtractDigits(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Return New String(value.Where(Function(ch) Char.IsDigit(ch)).ToArray())
    End Function

    ''' <summary>
    ''' The leading "+" is dropped and only digits, "*" and "#" are kept. Example: "+1 (555) 123"
    ''' becomes "1555123". A value holding "*" or "#" comes back as cleaned, so "*88*9" is
    ''' unchanged.
    ''' </summary>
    Private Function NormalizeOutboundNumber(raw As String) As String
        If String.IsNullOrWhiteSpace(raw) Then Return ""

        Dim trimmed As String = raw.Trim()
        If trimmed.StartsWith("+") Then
            trimmed = trimmed.Substring(1)
        End If

        Dim cleaned As New String(trimmed.Where(Function(ch) Char.IsDigit(ch) OrElse ch = "*"c OrElse ch = "#"c).ToArray())
        If String.IsNullOrWhiteSpace(cleaned) Then Return ""

        If Not cleaned.All(Function(ch) Char.IsDigit(ch)) Then Return cleaned
        ' Only an all-digit result of exactly nine digits gets "998" prepended: "90 123 45 67"
        ' becomes "998901234567". Other lengths pass through unchanged.
        If cleaned.Length = 9 Then Return "998" & cleaned

        Return cleaned
    End Function

    ''' <summary>
    ''' Builds the same transport, shared agent and handler wiring as Register, without touching
    ''' registration. It returns False if construction throws, and MakeCallAsync then refuses to
    ''' dial.
    ''' </summary>
    Private Function EnsureSipStackReady() As Boolean
        Try
            If _sipTransport Is Nothing Then
                _sipTransport = New SIPTransport()
            End If

            If _userAgent Is Nothing Then
                _userAgent = New SIPUserAgent(_sipTransport, Nothing, False, Nothing)
                AddHandler _userAgent.OnIncomingCall, AddressOf OnIncomingCall
                ' The lambda reads the _userAgent field each time it runs, rather than a value
                ' captured when the handler was attached.
                AddHandler _userAgent.OnCallHungup,
                    Sub(dialog As SIPDialogue)
                        OnCallHungup(_userAgent, dialog)
                    End Sub
                AddHandler _userAgent.ServerCallCancelled, AddressOf OnServerCallCancelled
            End If

            RemoveHandler _sipTransport.SIPTransportRequestReceived, AddressOf OnRequestReceived
            AddHandler _sipTransport.SIPTransportRequestReceived, AddressOf OnRequestReceived
            RemoveHandler _sipTransport.SIPTransportResponseReceived, AddressOf OnResponseReceived
            AddHandler _sipTransport.SIPTransportResponseReceived, AddressOf OnResponseReceived
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub Shutdown()
        Try
            ' Steps run in order: stop registration, hang up both lines and the shared agent, then
            ' shut the transport last so hangups are handed over before it closes. One Try covers
            ' them all, so an exception skips every later step.
            MarkRegistrationStoppedByUser()
            If _registrationUserAgent IsNot Nothing Then
                _registrationUserAgent.Stop(True)
            End If
            If _activeCall IsNot Nothing AndAlso _activeCall.UserAgent IsNot Nothing Then
                _activeCall.UserAgent.Hangup()
            End If
            If _heldCall IsNot Nothing AndAlso _heldCall.UserAgent IsNot Nothing Then
                _heldCall.UserAgent.Hangup()
            End If
            If _userAgent IsNot Nothing Then
                _userAgent.Hangup()
            End If
            If _sipTransport IsNot Nothing Then
                _sipTransport.Shutdown()
            End If
        Catch
        End Try
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            ' Shutdown runs only on an explicit Dispose. No finalizer is declared, so the
            ' disposing=False path only sets the flag.
            If disposing Then
                Shutdown()
            End If
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' ==========================================
    ' KEEP-ALIVE / TRANSPORT HANDLERS
    ' ==========================================
    Public Async Function SendKeepAliveAsync() As Task
        ' Sends a single OPTIONS request to the server and returns, doing nothing when
        ' unregistered or when no server is set. Nothing here calls it, so a periodic caller
        ' elsewhere drives it. Errors are logged, not thrown.
        Try
            If Not _isRegistered OrElse _sipTransport Is Nothing Then Return
            If String.IsNullOrWhiteSpace(_sipServer) Then Return

            Dim portPart As String = If(String.IsNullOrWhiteSpace(_sipPort), "", ":" & _sipPort)
            Dim serverUri As SIPURI = SIPURI.ParseSIPURI($"sip:{_sipServer}{portPart}")
            Dim optionsRequest As SIPRequest = SIPRequest.GetRequest(SIPMethodsEnum.OPTIONS, serverUri)

            If optionsRequest.Header IsNot Nothing Then
                If optionsRequest.Header.From IsNot Nothing AndAlso optionsRequest.Header.From.FromURI IsNot Nothing Then
                    ' The From user and host are overwritten with the configured account, so the
                    ' server sees the probe as coming from this account.
                    optionsRequest.Header.From.FromURI.User = _sipUser
                    optionsRequest.Header.From.FromURI.Host = _sipServer
                End If
                If optionsRequest.Header.To IsNot Nothing AndAlso optionsRequest.Header.To.ToURI IsNot Nothing Then
                    optionsRequest.Header.To.ToURI = serverUri
                End If
                optionsRequest.Header.CSeqMethod = SIPMethodsEnum.OPTIONS
                optionsRequest.Header.CSeq = Threading.Interlocked.Increment(_keepAliveCSeq)
                optionsRequest.Header.UserAgent = "OmniPhone"
            End If

            Await _sipTransport.SendRequestAsync(optionsRequest, True)
        Catch ex As Exception
            SafeSipLog($"KEEPALIVE ERROR: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Sees every request the transport receives, in parallel with the user agents. CANCEL, BYE and
    ''' OPTIONS get an explicit 200 OK from here; other methods are only logged.
    ''' </summary>
    Private Async Function OnRequestReceived(localEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, req As SIPRequest) As Task
        Try
            SafeSipLog($"REQ: {req.Method} CallID: {req.Header.CallId} Time: {DateTime.Now}{Environment.NewLine}")
            Dim methodName As String = req.Method.ToString().ToUpper()

            If methodName = "CANCEL" OrElse methodName = "BYE" Then
                ' The Call-ID is recorded before the reply and the events. CallCancelled fires for
                ' BYE as well as CANCEL, using the current call's number or, when there is none,
                ' the caller extracted from this request.
                _cancelledCallIds.TryAdd(req.Header.CallId, 0)
                Dim okResponse As SIPResponse = SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing)
                Await _sipTransport.SendResponseAsync(okResponse, False)

                Dim callerId As String = CurrentCallNumber
                If String.IsNullOrWhiteSpace(callerId) OrElse callerId = "-" Then
                    callerId = ExtractIncomingCallerDisplay(req)
                End If
                RaiseEvent CallCancelled(Me, callerId)

                Dim slot = FindOutgoingSlotByCallId(req.Header.CallId)
                If slot Is Nothing Then
                    SafeSipLog($"REQ {methodName} ignored for outgoing finalize (no slot for CallID={req.Header.CallId}) Time: {DateTime.Now}{Environment.NewLine}")
                End If

                ' An outgoing slot is finalized from here only while its agent is still dialing.
                ' An established call ended by BYE is left to the agent's own OnCallHungup.
                If slot IsNot Nothing AndAlso slot.UserAgent IsNot Nothing AndAlso slot.UserAgent.IsCalling AndAlso Not slot.UserAgent.IsCallActive Then
                    Dim tookTime As TimeSpan? = Nothing
                    If slot.StartTime.HasValue Then
                        tookTime = DateTime.Now - slot.StartTime.Value
                    End If
                    ' CANCEL gives the status "Cancelled" and BYE gives "Remote ended".
                    Dim statusText As String = If(methodName = "CANCEL", "Cancelled", "Remote ended")
                    Task.Run(Async Function()
                                 Await FinalizeCallAsync(slot, statusText, tookTime)
                             End Function)
                End If
            End If

            If req.Method = SIPMethodsEnum.OPTIONS Then
                Dim optionsResponse As SIPResponse = SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing)
                Await _sipTransport.SendResponseAsync(optionsResponse, False)
            End If
        Catch ex As Exception
        End Try
    End Function

    ' ==========================================
    ' BLIND TRANSFER
    ' ==========================================
    Public Async Function BlindTransferAsync(targetExtension As String) As Task(Of Boolean)
        ' The active slot and its agent are read once. The transfer needs a non-blank target and a
        ' connected call; a call that is still dialing is refused.
        Dim slot = _activeCall
        Dim ua = slot?.UserAgent
        Dim target As String = If(targetExtension IsNot Nothing, targetExtension.Trim(), Nothing)

        If String.IsNullOrEmpty(target) OrElse ua Is Nothing OrElse Not ua.IsCallActive Then Return False
        ' CompareExchange claims the flag only if it was 0, so a second transfer started while one
        ' is running returns False without touching the first.
        If Threading.Interlocked.CompareExchange(_blindTransferPending, 1, 0) <> 0 Then Return False

        Try
            ' Re-checks that the active slot has not changed between reading it and claiming the
            ' flag. Returning here still passes through Finally and releases the claim.
            If slot IsNot _activeCall Then Return False

            ' Target example: extension "205" with server "srv" and port "5060" gives
            ' "sip:205@srv:5060". The result is the library's answer within the configured
            ' response timeout.
            Dim targetUri As SIPURI = SIPURI.ParseSIPURI($"sip:{target}@{GetServerWithPort()}")
            Dim timeout As TimeSpan = TimeSpan.FromSeconds(AppSettings.BlindTransferResponseTimeoutSeconds)
            Return Await ua.BlindTransfer(targetUri, timeout, Threading.CancellationToken.None, Nothing, Nothing, Nothing)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, "Transfer Error: " & ex.Message)
            Return False
        Finally
            Threading.Interlocked.Exchange(_blindTransferPending, 0)
        End Try
    End Function

    ''' <summary>
    ''' Second view of INVITE failures, taken from raw transport responses. Only error responses of
    ''' 300 or more that are not auth challenges, to an INVITE identified by the CSeq method, are
    ''' considered.
    ''' </summary>
    Private Async Function OnResponseReceived(localEndPoint As SIPEndPoint, remoteEndPoint As SIPEndPoint, resp As SIPResponse) As Task
        Try
            If resp Is Nothing OrElse resp.Header Is Nothing Then Return

            SafeSipLog($"RESP: {resp.StatusCode} {resp.ReasonPhrase} CallID: {resp.Header.CallId} Time: {DateTime.Now}{Environment.NewLine}")

            Dim isInviteResponse As Boolean = False
            Try
                ' Reading CSeqMethod is guarded so a malformed response counts as non-INVITE and
                ' is ignored.
                isInviteResponse = resp.Header.CSeqMethod = SIPMethodsEnum.INVITE
            Catch
            End Try

            If Not isInviteResponse Then Return
            If resp.StatusCode < 300 Then Return
            If resp.StatusCode = 401 OrElse resp.StatusCode = 407 Then Return

            Dim slot = FindOutgoingSlotByCallId(resp.Header.CallId)
            If slot Is Nothing OrElse slot.UserAgent Is Nothing Then
                slot = GetFallbackOutgoingSlot()
            End If

            If slot Is Nothing OrElse slot.UserAgent Is Nothing Then
                SafeSipLog($"RESP {resp.StatusCode} ignored (no slot for CallID={resp.Header.CallId}) Time: {DateTime.Now}{Environment.NewLine}")
                Return
            End If

            ' Fires only while the slot's agent is still calling and not connected, so a late
            ' error after a connect or a finalize does nothing.
            If Not slot.UserAgent.IsCalling OrElse slot.UserAgent.IsCallActive Then Return

            Dim tookTime As TimeSpan? = Nothing
            If slot.StartTime.HasValue Then
                tookTime = DateTime.Now - slot.StartTime.Value
            End If

            Dim statusText As String = BuildOutgoingFailStatus(Nothing, resp)
            Task.Run(Async Function()
                         Await FinalizeCallAsync(slot, statusText, tookTime)
                     End Function)
        Catch ex As Exception
            SafeSipLog($"RESP ERROR: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ' ==========================================
    ' ANSWER
    ' ==========================================
    Public Async Function AnswerCallAsync(uas As ISIPServerUserAgent, callerId As String) As Task(Of Boolean)
        ' WaitAsync(0) never waits. A second answer started while one is running returns False at
        ' once instead of queuing behind it, and Finally releases the gate only after a successful
        ' claim.
        If Not Await _incomingAnswerGate.WaitAsync(0) Then
            SafeSipLog($"ANSWER SKIP: another incoming answer is already in progress{Environment.NewLine}")
            Return False
        End If

        Try
            Return Await AnswerCallCoreAsync(uas, callerId)
        Finally
            _incomingAnswerGate.Release()
        End Try
    End Function

    Private Async Function AnswerCallCoreAsync(uas As ISIPServerUserAgent, callerId As String) As Task(Of Boolean)
        Dim createdSlot As CallSlot = Nothing
        Dim uasServer = TryCast(uas, SIPServerUserAgent)

        Try
            ' Refuses while any line is ringing or connected. The incoming call is left pending so
            ' the user can still decline it.
            If HasActiveCall OrElse HasHeldCall Then
                RaiseEvent ErrorOccurred(Me, "Finish the current call before answering a new one.")
                Return False
            End If

            If uasServer Is Nothing Then
                RaiseEvent ErrorOccurred(Me, "Answer Error: Invalid server agent.")
                Return False
            End If

            Dim mediaBundle As MediaSessionBundle = Await _audioService.CreateMediaSessionBundleAsync()
            Dim session As VoIPMediaSession = mediaBundle.Session

            ' An explicit caller argument wins, then the caller captured in OnIncomingCall, then
            ' "Unknown".
            Dim callerNumber As String = If(String.IsNullOrWhiteSpace(callerId), _pendingIncomingCaller, callerId)
            If String.IsNullOrWhiteSpace(callerNumber) Then
                callerNumber = "Unknown"
            End If

            ' The slot uses the shared _userAgent, since that is the agent that received the
            ' INVITE. It is not yet stored in _activeCall.
            Dim slot As New CallSlot With {
                .UserAgent = _userAgent,
                .MediaSession = session,
                .AudioEndPoint = mediaBundle.EndPoint,
                .Direction = "Incoming",
                .Number = callerNumber,
                .StartTime = Nothing,
                .AnsweredAt = Nothing,
                .IsOnHold = False,
                .IsSecondary = False,
                .SipCallId = _incomingCallId
            }
            ' createdSlot lets the outer catch release this slot's media and probe whatever step
            ' failed.
            createdSlot = slot

            AttachAudioDebug(slot, "incoming-media-created")
            slot.AudioDebugProbe?.MarkStage(mediaBundle.DescribeAudioDevices())
            slot.AudioDebugProbe?.MarkStage("incoming-answer-requested")

            Dim retryWithDefaultMic As Boolean = False
            Dim selectedMicError As Exception = Nothing
            ' Only the first answer attempt is guarded for the microphone fallback. A failure of
            ' the retry below goes straight to the outer catch.
            Try
                ' A False answer (the caller cancelled at that moment, or media negotiation failed)
                ' is a failure like a throw.
                If Not Await _userAgent.Answer(uasServer, session, CType(Nothing, IPAddress)) Then Throw New InvalidOperationException("The call could not be answered.")
            Catch answerEx As Exception
                If Not ShouldRetryWithDefaultMicrophone(answerEx, mediaBundle) Then Throw
                retryWithDefaultMic = True
                selectedMicError = answerEx
            End Try

            If retryWithDefaultMic Then
                slot.AudioDebugProbe?.MarkStage($"selected-mic-answer-failed error={selectedMicError.Message}")
                StopAudioDebug(slot, "answer-waveinopen-selected-mic-failed")
                SafeSipLog($"AUDIO WARNING: selected microphone failed during answer; {mediaBundle.DescribeAudioDevices()} retrying_default_mic=True error={selectedMicError.Message}{Environment.NewLine}")
                ' The failed bundle is released before the default-microphone bundle is created,
                ' so the two never hold the audio devices at once. The old probe is stopped first
                ' so AttachAudioDebug can attach a new one.
                DisposeMediaBundle(mediaBundle)

                mediaBundle = Await _audioService.CreateDefaultMicrophoneMediaSessionBundleAsync()
                session = mediaBundle.Session
                slot.MediaSession = session
                slot.AudioEndPoint = mediaBundle.EndPoint
                AttachAudioDebug(slot, "incoming-media-created-default-mic-retry")
                slot.AudioDebugProbe?.MarkStage(mediaBundle.DescribeAudioDevices())
                slot.AudioDebugProbe?.MarkStage("incoming-answer-retry-default-mic")
                If Not Await _userAgent.Answer(uasServer, session, CType(Nothing, IPAddress)) Then Throw New InvalidOperationException("The call could not be answered.")
            End If

            ' StartTime and AnsweredAt share one timestamp, so the reported duration starts at the
            ' answer rather than at ringing.
            Dim answeredAt As DateTime = DateTime.Now
            slot.StartTime = answeredAt
            slot.AnsweredAt = answeredAt
            slot.AudioDebugProbe?.MarkAnswered()
            slot.AudioDebugProbe?.MarkAudioStartRequested()
            Await _audioService.StartAudioAsync()
            slot.AudioDebugProbe?.MarkAudioStarted()

            ' The slot becomes active, the pending incoming state is cleared and recording starts
            ' only after audio has started. A failure before that leaves _activeCall unchanged.
            _activeCall = slot
            _pendingIncomingCaller = ""
            _incomingCallId = Nothing
            _audioService.SetActiveEndPoint(mediaBundle.EndPoint)
            StartSlotRecording(_activeCall)

            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Connected", Color.SeaGreen))
            RaiseEvent CallStarted(Me, New CallEventArgs("Incoming", _activeCall.Number, Nothing, Nothing, _activeCall.IsSecondary))
            Return True
        Catch ex As Exception
            ' Cleanup order: stop the probe, release the slot's media, reject and clear the
            ' pending state, then log and report. createdSlot may be Nothing if the failure came
            ' before the slot existed, and the helpers accept that.
            StopAudioDebug(createdSlot, "answer-exception")
            CleanupFailedSlotMedia(createdSlot)
            ResetFailedIncomingAnswer(uasServer)
            SafeSipLog($"ERROR: Answer Exception: {ex}{Environment.NewLine}")
            ' The full exception goes to the log, while the user sees the message built by
            ' RtpMediaSessionFactory with the "Answer Error: " prefix.
            RaiseEvent ErrorOccurred(Me, RtpMediaSessionFactory.BuildUserFacingError(ex, "Answer Error: "))
            Return False
        End Try
    End Function

    ' ==========================================
    ' OUTGOING CALLS
    ' ==========================================
    Public Async Function MakeCallAsync(number As String) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(number) Then
            SafeSipLog($"DIAL BLOCKED: empty number Time: {DateTime.Now}{Environment.NewLine}")
            Return False
        End If

        SafeSipLog($"DIAL REQUEST: raw='{number}' registered={_isRegistered} hasActive={HasActiveCall} hasHeld={HasHeldCall} Time: {DateTime.Now}{Environment.NewLine}")

        If Not _isRegistered Then
            SafeSipLog($"DIAL BLOCKED: not registered Time: {DateTime.Now}{Environment.NewLine}")
            RaiseEvent ErrorOccurred(Me, "Please register first.")
            Return False
        End If

        ' Worked example: registered 400 ms ago, so 800 ms of the 1.2 s warm-up remain, Ceiling
        ' gives 800 and the dial waits that long. After the deadline nothing is awaited.
        If _postRegisterDialReadyAtUtc > DateTime.UtcNow Then
            Dim remaining As TimeSpan = _postRegisterDialReadyAtUtc - DateTime.UtcNow
            Dim waitMs As Integer = CInt(Math.Ceiling(remaining.TotalMilliseconds))
            If waitMs > 0 Then
                SafeSipLog($"DIAL WAIT: post-register warmup {waitMs}ms Time: {DateTime.Now}{Environment.NewLine}")
                Await Task.Delay(waitMs)
            End If
        End If

        If Not EnsureSipStackReady() Then
            SafeSipLog($"DIAL BLOCKED: SIP stack not ready Time: {DateTime.Now}{Environment.NewLine}")
            RaiseEvent ErrorOccurred(Me, "SIP stack not initialized.")
            Return False
        End If

        Try
            Dim normalized As String = NormalizeOutboundNumber(number)
            If String.IsNullOrWhiteSpace(normalized) Then
                SafeSipLog($"DIAL BLOCKED: normalized number empty from '{number}' Time: {DateTime.Now}{Environment.NewLine}")
                RaiseEvent ErrorOccurred(Me, "Number is empty.")
                Return False
            End If

            SafeSipLog($"DIAL NORMALIZED: '{number}' -> '{normalized}' Time: {DateTime.Now}{Environment.NewLine}")

            ' The held line is checked before the active one. Both checks block, so this method
            ' only places a first line, which is why PlaceOutgoingCallAsync gets isSecondary
            ' False.
            If HasHeldCall Then
                SafeSipLog($"DIAL BLOCKED: second line busy Time: {DateTime.Now}{Environment.NewLine}")
                RaiseEvent ErrorOccurred(Me, "Second line is already in use.")
                Return False
            End If

            If HasActiveCall Then
                SafeSipLog($"DIAL BLOCKED: active call in progress Time: {DateTime.Now}{Environment.NewLine}")
                RaiseEvent ErrorOccurred(Me, "Finish the current call before starting a new one.")
                Return False
            End If

            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Calling " & normalized & "...", Color.Orange))

            ' PlaceOutgoingCallAsync returns only once the call has connected or failed, so the
            ' code after it handles a connected call only.
            Dim slot = Await PlaceOutgoingCallAsync(normalized, False)
            If slot IsNot Nothing Then
                slot.IsSecondary = False
                _activeCall = slot
                _audioService.SetActiveEndPoint(slot.AudioEndPoint)
                ' Recording starts only after connect. The slot's Call-ID is refreshed from its
                ' agent when recording starts.
                StartSlotRecording(_activeCall)
                RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Connected", Color.SeaGreen))
                RaiseEvent CallStarted(Me, New CallEventArgs("Outgoing", normalized, Nothing, Nothing, slot.IsSecondary))
                Return True
            End If

            SafeSipLog($"DIAL FAILED: PlaceOutgoingCallAsync returned Nothing for '{normalized}' Time: {DateTime.Now}{Environment.NewLine}")
            Return False
        Catch ex As Exception
            SafeSipLog($"OUT CALL EX: {ex.ToString()} {Environment.NewLine}")
            RaiseEvent ErrorOccurred(Me, RtpMediaSessionFactory.BuildUserFacingError(ex, "Call Error: "))
            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Call Error", Color.DarkRed))
            Return False
        End Try
    End Function

    Private Async Function PlaceOutgoingCallAsync(number As String, isSecondary As Boolean) As Task(Of CallSlot)
        ' The destination is the normalized number at the server with its port, e.g.
        ' "sip:5551234@srv:5060". The call authenticates with the configured user and password.
        Dim destination As String = $"sip:{number}@{GetServerWithPort()}"
        Dim ua = CreateOutgoingUserAgent()
        Dim mediaBundle As MediaSessionBundle = Await _audioService.CreateMediaSessionBundleAsync()
        Dim session As VoIPMediaSession = mediaBundle.Session

        Dim slot As New CallSlot With {
            .UserAgent = ua,
            .MediaSession = session,
            .AudioEndPoint = mediaBundle.EndPoint,
            .Direction = "Outgoing",
            .Number = number,
            .StartTime = Nothing,
            .AnsweredAt = Nothing,
            .IsOnHold = False,
            .IsSecondary = isSecondary
        }
        ' The slot is published as _activeCall before the INVITE goes out. Failure callbacks that
        ' arrive while dialing can then find it by agent reference or through
        ' GetFallbackOutgoingSlot.
        _activeCall = slot

        Dim callResult As Boolean
        Try
            callResult = Await ua.Call(destination, _sipUser, _sipPassword, session, 0)
        Catch
            ' A throw (for example, the microphone cannot be opened) skips the failure path below,
            ' so the slot's media is released and the line freed here before MakeCallAsync
            ' reports the error.
            CleanupFailedSlotMedia(slot)
            If _activeCall Is slot Then _activeCall = Nothing
            Throw
        End Try
        ' The Call-ID is read from the agent after Call returns, if no lookup has cached it yet.
        If String.IsNullOrWhiteSpace(slot.SipCallId) Then
            slot.SipCallId = GetSipCallId(ua)
        End If

        If Not callResult Then
            Dim finalized As Boolean = False
            ' Finalizes only while the slot is still the active one, with the status a failure
            ' callback left on it. Otherwise, unless another path already finalized the slot,
            ' the session and endpoint are disposed here and no CallEnded is raised.
            If _activeCall Is slot Then
                Dim tookTime As TimeSpan? = Nothing
                If slot.StartTime.HasValue Then
                    tookTime = DateTime.Now - slot.StartTime.Value
                End If
                Await FinalizeCallAsync(slot, If(slot.FailureStatus, "Call failed"), tookTime)
                finalized = True
            End If

            ' A FinalizeMarker of 0 means no finalize has started for this slot. Only then are the
            ' session and endpoint released here; otherwise that finalize owns them.
            If Not finalized AndAlso slot.FinalizeMarker = 0 Then
                StopAudioDebug(slot, "outgoing-call-failed")
                Try
                    session?.Dispose()
                Catch
                End Try
                Try
                    _audioService.ReleaseEndPoint(mediaBundle.EndPoint)
                Catch
                End Try
            End If
            Return Nothing
        End If

        ' Both timestamps are taken at connect, so an outgoing call's duration excludes ringing
        ' time.
        Dim connectedAt As DateTime = DateTime.Now
        slot.AnsweredAt = connectedAt
        slot.StartTime = connectedAt
        SafeSipLog($"OUT CALL START {destination} {DateTime.Now}{Environment.NewLine}")
        AttachAudioDebug(slot, "outgoing-call-connected")
        slot.AudioDebugProbe?.MarkStage(mediaBundle.DescribeAudioDevices())
        slot.AudioDebugProbe?.MarkAnswered()
        slot.AudioDebugProbe?.MarkAudioStartRequested()
        ' Audio is started before the slot is returned, so MakeCallAsync only has to select the
        ' endpoint and start recording.
        Await _audioService.StartAudioAsync()
        slot.AudioDebugProbe?.MarkAudioStarted()
        Return slot
    End Function

    ' ==========================================
    ' HANGUP / FINALIZE
    ' ==========================================
    Private Async Sub OnCallHungup(ua As SIPUserAgent, dialog As SIPDialogue)
        ' The slot is found by agent reference: an outgoing call by its own agent, an answered
        ' incoming call by the shared _userAgent. A hangup for an agent with no slot is ignored.
        Dim slot = GetSlotByUserAgent(ua)
        If slot Is Nothing Then Return

        Dim tookTime As TimeSpan? = Nothing
        If slot.StartTime.HasValue Then
            tookTime = DateTime.Now - slot.StartTime.Value
        End If

        Await FinalizeCallAsync(slot, "Remote ended", tookTime)
    End Sub

    Public Async Function HangupAsync() As Task
        ' Ends only the active line. A held line is kept and is then promoted by
        ' FinalizeCallAsync.
        Dim slot = _activeCall
        If slot Is Nothing Then Return

        Dim tookTime As TimeSpan? = Nothing
        If slot.StartTime.HasValue Then
            tookTime = DateTime.Now - slot.StartTime.Value
        End If

        Dim statusText As String = "Ended"
        Dim ua = slot.UserAgent
        If ua IsNot Nothing Then
            Dim isCalling As Boolean = ua.IsCalling
            Dim isActive As Boolean = ua.IsCallActive OrElse isCalling

            Try
                SafeSipLog($"HANGUP: IsCalling={isCalling} IsActive={isActive} CallId={ua.CallDescriptor?.CallId}{Environment.NewLine}")
            Catch
            End Try

            ' An agent that is neither connected nor calling gets the forced cancel and the status
            ' "Cancelled". Any other agent gets Hangup and "Ended". Either way the slot is
            ' finalized below, as is a slot with no agent at all.
            If Not isActive Then
                statusText = "Cancelled"
                ForceCancelPendingCall(ua)
            Else
                Try
                    ua.Hangup()
                Catch
                End Try
            End If
        End If

        Await FinalizeCallAsync(slot, statusText, tookTime)
    End Function

    ''' <summary>
    ''' The common end-of-call path. It clears the slot from its position, stops the probe and
    ''' recording, disposes media, promotes the held line, raises CallEnded and RecordingReady, sets
    ''' the status and releases the endpoint.
    ''' </summary>
    Private Async Function FinalizeCallAsync(slot As CallSlot, status As String, duration As TimeSpan?) As Task
        If slot Is Nothing Then Return

        ' Exchange writes 1 and returns the previous value. Only the first caller sees 0 and
        ' continues; every later caller, from whichever failure or hangup path, logs a skip.
        If Threading.Interlocked.Exchange(slot.FinalizeMarker, 1) = 1 Then
            SafeSipLog($"FINALIZE SKIP (already finalized) call={If(slot.SipCallId, "")} number={If(slot.Number, "")} status={status}{Environment.NewLine}")
            Return
        End If

        If _isConferenceActive Then
            _isConferenceActive = False
        End If

        Dim direction As String = slot.Direction
        Dim callNumber As String = slot.Number
        ' The slot's position is captured before it is cleared. Only the end of the active line
        ' promotes the held line further down.
        Dim wasActive As Boolean = slot Is _activeCall

        If wasActive Then
            _activeCall = Nothing
        ElseIf slot Is _heldCall Then
            _heldCall = Nothing
        End If

        ' Clears the pending incoming Call-ID whichever call is ending, so HasIncomingCall is
        ' False afterwards.
        _incomingCallId = Nothing
        StopAudioDebug(slot, status)

        Dim recordingTask As Task(Of RecordingInfo) = Nothing
        If _recordingService IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(slot.RecordingKey) Then
            ' Recording stop is started before the media session is disposed. The resulting task
            ' is awaited later, off this path.
            recordingTask = _recordingService.StopRecordingAsync(slot.RecordingKey, duration)
        End If

        If slot.MediaSession IsNot Nothing Then
            Try
                slot.MediaSession?.Dispose()
            Catch
            End Try
        End If

        ' The held line is promoted even if taking it off hold throws. The audio service is then
        ' pointed at its endpoint.
        If wasActive AndAlso _heldCall IsNot Nothing Then
            Try
                _heldCall.UserAgent.TakeOffHold()
                _heldCall.IsOnHold = False
                ApplyLocalHold(_heldCall, False)
            Catch
            End Try
            _activeCall = _heldCall
            _heldCall = Nothing
            _audioService.SetActiveEndPoint(_activeCall.AudioEndPoint)
        End If

        ' CallEnded is raised after the slots are updated, so handlers that read HasActiveCall or
        ' CurrentCallNumber see the state after the call ended.
        RaiseEvent CallEnded(Me, New CallEventArgs(direction, callNumber, duration, status, slot.IsSecondary))

        If recordingTask IsNot Nothing Then
            ' The recording result is awaited on the thread pool, so CallEnded and the status
            ' update do not wait for the file. RecordingReady fires only for a non-Nothing result.
            Task.Run(Async Function()
                         Try
                             Dim info As RecordingInfo = Await recordingTask
                             If info IsNot Nothing Then
                                 RaiseEvent RecordingReady(Me, New RecordingReadyEventArgs(info))
                             End If
                         Catch
                         End Try
                     End Function)
        End If

        If HasActiveCall OrElse HasHeldCall Then
            RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Connected", Color.SeaGreen))
        Else
            ' Audio is stopped only when no line is left. With a promoted held line, the status
            ' returns to "Connected" instead.
            Await _audioService.StopAudioAsync()
            If _isRegistered Then
                RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Ready", Color.SeaGreen))
            Else
                RaiseEvent StatusChanged(Me, New SipStatusEventArgs("Ready (Offline)", Color.Gray))
            End If
        End If

        ' The endpoint is released last, after the status update. For a slot whose media was
        ' already cleaned up, the value passed is Nothing.
        _audioService.ReleaseEndPoint(slot.AudioEndPoint)
    End Function
End Class
End Namespace
