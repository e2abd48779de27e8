' Stand-in for SIPSorcery.SIP.App.SIPUserAgent and its client/server user agents (SIPSorcery NuGet
' package): outgoing INVITE with digest retry, ACK and media start; incoming INVITE offered through
' OnIncomingCall, answered (200 + SDP) or rejected; BYE/CANCEL both ways; hold by re-INVITE;
' blind transfer by REFER; DTMF handed to the media session.
Imports System.Net
Imports System.Threading
Imports SIPSorcery.Media

Namespace SIPSorcery.SIP.App

    Public Class SIPCallDescriptor
        Public Property CallId As String
    End Class

    Public Interface ISIPClientUserAgent
    End Interface

    Public Class SIPClientUserAgent
        Implements ISIPClientUserAgent

        Private ReadOnly _owner As SIPUserAgent

        Friend Sub New(owner As SIPUserAgent)
            _owner = owner
        End Sub

        Public Sub Cancel(Optional reason As String = Nothing)
            _owner.CancelOutgoing()
        End Sub
    End Class

    Public Interface ISIPServerUserAgent
        ReadOnly Property CallRequest As SIPRequest
        Sub Reject(failureStatus As SIPResponseStatusCodesEnum, reasonPhrase As String, Optional customHeaders As String() = Nothing)
    End Interface

    Public Class SIPServerUserAgent
        Implements ISIPServerUserAgent

        Friend ReadOnly Owner As SIPUserAgent
        Friend ReadOnly LocalTag As String = NewTag()
        Friend LastResponse As SIPResponse
        Friend IsFinal As Boolean
        Friend IsCancelled As Boolean

        Friend Sub New(owner As SIPUserAgent, req As SIPRequest)
            Me.Owner = owner
            CallRequest = req
        End Sub

        Public ReadOnly Property CallRequest As SIPRequest Implements ISIPServerUserAgent.CallRequest

        Public Sub Reject(failureStatus As SIPResponseStatusCodesEnum, reasonPhrase As String, Optional customHeaders As String() = Nothing) Implements ISIPServerUserAgent.Reject
            Dim resp As SIPResponse
            SyncLock Me
                If IsFinal Then Return
                IsFinal = True
                resp = MakeResponse(failureStatus, reasonPhrase)
                If customHeaders IsNot Nothing Then resp.Header.UnknownHeaders.AddRange(customHeaders)
            End SyncLock
            Send(resp)
        End Sub

        Friend Function MakeResponse(status As SIPResponseStatusCodesEnum, reasonPhrase As String) As SIPResponse
            Dim resp = SIPResponse.GetResponse(CallRequest, status, reasonPhrase)
            If status <> SIPResponseStatusCodesEnum.Trying Then resp.Header.To.ToTag = LocalTag
            Return resp
        End Function

        Friend Sub Send(resp As SIPResponse)
            LastResponse = resp
            Owner.Transport.SendResponse(resp)
        End Sub
    End Class

    Public Class SIPUserAgent
        Friend ReadOnly Transport As SIPTransport
        Private ReadOnly _lock As New Object()
        Private ReadOnly _serverAgents As New Dictionary(Of String, SIPServerUserAgent)
        Private ReadOnly _pending As New Dictionary(Of Integer, TaskCompletionSource(Of SIPResponse))
        Private m_uac As SIPClientUserAgent
        Private _media As VoIPMediaSession
        Private _username As String
        Private _password As String
        ' Outgoing INVITE state.
        Private _callId As String
        Private _invite As SIPRequest
        Private _inviteDestination As IPEndPoint
        Private _inviteFinal As TaskCompletionSource(Of SIPResponse)
        Private _gotProvisional As Boolean
        Private _cancelSent As Boolean
        Private _ackFor2xx As SIPRequest
        Private _localIp As IPAddress

        Public Event OnIncomingCall As Action(Of SIPUserAgent, SIPRequest)
        Public Event OnCallHungup As Action(Of SIPDialogue)
        Public Event ServerCallCancelled As Action(Of ISIPServerUserAgent, SIPRequest)
        Public Event ClientCallFailed As Action(Of ISIPClientUserAgent, String, SIPResponse)
        Public Event OnTransactionStateChange As Action(Of SIPTransaction)

        ''' <summary>
        ''' The outboundProxy, isTransportExclusive and answerSipAccount arguments are ignored in
        ''' this stub. Every request here goes straight to the resolved destination or to the
        ''' dialog's end point. SIPSorcery instead sends requests through the outbound proxy when
        ''' one is given.
        ''' </summary>
        Public Sub New(transport As SIPTransport, outboundProxy As SIPEndPoint, isTransportExclusive As Boolean, answerSipAccount As Object)
            Me.Transport = transport
            transport.AddRequestListener(AddressOf OnRequest)
            transport.AddResponseListener(AddressOf OnResponse)
            transport.AddNewCallListener(AddressOf OnNewCall)
        End Sub

        Public Property IsCalling As Boolean
        Public Property IsCallActive As Boolean
        Public Property Dialogue As SIPDialogue
        Public Property CallDescriptor As SIPCallDescriptor

        ' ---------------- outgoing ----------------

        Public Async Function [Call](dst As String, username As String, password As String, mediaSession As VoIPMediaSession, Optional ringTimeout As Integer = 0) As Task(Of Boolean)
            If IsCalling OrElse IsCallActive Then Throw New InvalidOperationException("A call is already in progress.")
            Dim uri = SIPURI.ParseSIPURI(dst)
            Dim destination = SIPTransport.Resolve(uri)
            _localIp = SIPTransport.LocalAddressFor(destination.Address)
            _inviteDestination = destination
            _media = mediaSession
            _username = username
            _password = password
            _callId = NewCallId()
            _cancelSent = False
            _gotProvisional = False
            Dialogue = Nothing
            CallDescriptor = New SIPCallDescriptor() With {.CallId = _callId}
            Dim fromField As New SIPUserField() With {.URI = New SIPURI(username, uri.Host)}
            fromField.SetParameter("tag", NewTag())
            Dim offer = mediaSession.CreateOffer(_localIp, "sendrecv")
            Dim req = BuildInvite(uri, fromField, 1, offer)
            m_uac = New SIPClientUserAgent(Me)
            IsCalling = True
            Dim authTries = 0
            Try
                Do
                    Dim resp = Await SendInviteAsync(req, ringTimeout)
                    If resp Is Nothing Then
                        ' No final answer in time: cancel and give the server a moment to say 487.
                        CancelOutgoing()
                        Dim done = Await Task.WhenAny(_inviteFinal.Task, Task.Delay(4000))
                        resp = If(done Is _inviteFinal.Task, _inviteFinal.Task.Result, Nothing)
                        If resp Is Nothing Then Return Failed(req, Nothing, "Call to " & dst & " timed out.")
                    End If
                    If resp.StatusCode >= 200 AndAlso resp.StatusCode < 300 Then
                        Return Await ConnectedAsync(req, resp, fromField)
                    End If
                    SendAck(req, resp)
                    If (resp.StatusCode = 401 OrElse resp.StatusCode = 407) AndAlso authTries < 2 AndAlso Not _cancelSent Then
                        authTries += 1
                        req = BuildInvite(uri, fromField, req.Header.CSeq + 1, offer)
                        If Authorize(req, resp, username, password, 1) Then Continue Do
                    End If
                    Return Failed(req, resp, $"Call failed with {resp.StatusCode} {resp.ReasonPhrase}.")
                Loop
            Catch ex As Exception
                If IsCalling Then IsCalling = False
                Throw
            End Try
        End Function

        Private Function BuildInvite(uri As SIPURI, fromField As SIPUserField, cseq As Integer, sdp As String) As SIPRequest
            Dim req As New SIPRequest(SIPMethodsEnum.INVITE, uri)
            req.Header.From = New SIPFromHeader(SIPUserField.Parse(fromField.ToString()))
            req.Header.To = New SIPToHeader(Nothing, uri.CopyOf(), Nothing)
            req.Header.CallId = _callId
            req.Header.CSeq = cseq
            req.Header.CSeqMethod = SIPMethodsEnum.INVITE
            req.Header.Contact.Add(New SIPContactHeader(Nothing, New SIPURI(fromField.URI.User, $"{_localIp}:{Transport.Port}")))
            req.Header.UserAgent = "OmniPhone"
            req.Header.ContentType = "application/sdp"
            req.Body = sdp
            Return req
        End Function

        ' Sends the INVITE; returns its final response, or Nothing when none came in time
        ' (32 s without any answer, or ringTimeout seconds when that is above 0).
        Private Async Function SendInviteAsync(req As SIPRequest, ringTimeout As Integer) As Task(Of SIPResponse)
            SyncLock _lock
                _invite = req
                _inviteFinal = New TaskCompletionSource(Of SIPResponse)(TaskCreationOptions.RunContinuationsAsynchronously)
            End SyncLock
            ' The INVITE is sent only once, because this stub has no transaction layer and nothing
            ' retransmits it over UDP. SIPSorcery's INVITE client transaction keeps resending the
            ' request until a response arrives.
            Transport.SendRequest(req, _inviteDestination)
            Dim started = DateTime.UtcNow
            While True
                Dim done = Await Task.WhenAny(_inviteFinal.Task, Task.Delay(500))
                If done Is _inviteFinal.Task Then Return _inviteFinal.Task.Result
                Dim waited = (DateTime.UtcNow - started).TotalSeconds
                If Not _gotProvisional AndAlso waited > 32 Then Return Nothing
                If ringTimeout > 0 AndAlso waited > ringTimeout Then Return Nothing
            End While
            Return Nothing
        End Function

        Private Async Function ConnectedAsync(req As SIPRequest, resp As SIPResponse, fromField As SIPUserField) As Task(Of Boolean)
            Dim d As New SIPDialogue() With {
                .CallId = _callId,
                .LocalTag = fromField.GetParameter("tag"),
                .RemoteTag = resp.Header.To.ToTag,
                .LocalUserField = req.Header.From.FromUserField,
                .RemoteUserField = resp.Header.To.ToUserField,
                .RemoteTarget = If(resp.Header.Contact.Count > 0, resp.Header.Contact(0).ContactURI, req.URI),
                .CSeq = req.Header.CSeq}
            d.RemoteEndPoint = TargetEndPoint(d.RemoteTarget, resp.RemoteSIPEndPoint)
            Dialogue = d
            _ackFor2xx = BuildInDialogRequest(SIPMethodsEnum.ACK, d.CSeq)
            Transport.SendRequest(_ackFor2xx, d.RemoteEndPoint.GetIPEndPoint())
            If _cancelSent Then
                ' Hung up while the 200 OK was on its way: end the new dialog at once.
                IsCalling = False
                SendInDialogFireAndForget(SIPMethodsEnum.BYE)
                Return Failed(req, resp, "Call was cancelled.", raise:=False)
            End If
            Try
                _media.SetRemoteDescription(resp.Body)
                Await _media.Start()
            Catch
                IsCalling = False
                SendInDialogFireAndForget(SIPMethodsEnum.BYE)
                Throw
            End Try
            IsCallActive = True
            IsCalling = False
            Return True
        End Function

        Private Function Failed(req As SIPRequest, resp As SIPResponse, message As String, Optional raise As Boolean = True) As Boolean
            If raise Then
                Try
                    RaiseEvent ClientCallFailed(m_uac, message, resp)
                Catch
                End Try
                If resp IsNot Nothing Then
                    Try
                        RaiseEvent OnTransactionStateChange(New SIPTransaction(SIPTransactionTypesEnum.InviteClient, req, resp))
                    Catch
                    End Try
                End If
            End If
            IsCalling = False
            Return False
        End Function

        ' ACK for a non-2xx final response: same branch and CSeq number as the INVITE.
        Private Sub SendAck(invite As SIPRequest, resp As SIPResponse)
            Dim ack As New SIPRequest(SIPMethodsEnum.ACK, invite.URI)
            ack.Header.Vias.Add(invite.Header.TopVia)
            ack.Header.From = invite.Header.From
            ack.Header.To = resp.Header.To
            ack.Header.CallId = invite.Header.CallId
            ack.Header.CSeq = invite.Header.CSeq
            ack.Header.CSeqMethod = SIPMethodsEnum.ACK
            Transport.SendRequest(ack, _inviteDestination)
        End Sub

        Friend Sub CancelOutgoing()
            Dim invite As SIPRequest
            SyncLock _lock
                If Not IsCalling OrElse _invite Is Nothing OrElse _cancelSent Then Return
                _cancelSent = True
                invite = _invite
            End SyncLock
            Dim cancel As New SIPRequest(SIPMethodsEnum.CANCEL, invite.URI)
            cancel.Header.Vias.Add(invite.Header.TopVia)
            cancel.Header.From = invite.Header.From
            cancel.Header.To = invite.Header.To
            cancel.Header.CallId = invite.Header.CallId
            cancel.Header.CSeq = invite.Header.CSeq
            cancel.Header.CSeqMethod = SIPMethodsEnum.CANCEL
            Transport.SendRequest(cancel, _inviteDestination)
        End Sub

        Public Sub Cancel()
            CancelOutgoing()
        End Sub

        Public Sub Hangup()
            If IsCallActive Then
                IsCallActive = False
                SendInDialogFireAndForget(SIPMethodsEnum.BYE)
                CloseMedia()
            ElseIf IsCalling Then
                CancelOutgoing()
            End If
        End Sub

        ' ---------------- incoming ----------------

        Public Function AcceptCall(inviteRequest As SIPRequest) As SIPServerUserAgent
            Dim uas As New SIPServerUserAgent(Me, inviteRequest)
            SyncLock _lock
                _serverAgents(inviteRequest.Header.CallId) = uas
            End SyncLock
            uas.Send(uas.MakeResponse(SIPResponseStatusCodesEnum.Trying, Nothing))
            uas.Send(uas.MakeResponse(SIPResponseStatusCodesEnum.Ringing, Nothing))
            Return uas
        End Function

        Public Async Function Answer(uas As ISIPServerUserAgent, mediaSession As VoIPMediaSession, Optional publicIpAddress As IPAddress = Nothing) As Task(Of Boolean)
            Dim server = TryCast(uas, SIPServerUserAgent)
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(uas))
            If mediaSession Is Nothing Then Throw New ArgumentNullException(NameOf(mediaSession))
            If server.IsFinal Then Throw New InvalidOperationException("The call was cancelled or already answered.")
            If IsCallActive Then
                ' A dialog left over from an earlier call that was never hung up: end it first.
                IsCallActive = False
                SendInDialogFireAndForget(SIPMethodsEnum.BYE)
            End If
            Dim req = server.CallRequest
            Dim localIp = If(publicIpAddress, SIPTransport.LocalAddressFor(req.RemoteSIPEndPoint.Address))
            mediaSession.SetRemoteDescription(req.Body)
            Dim answerSdp = mediaSession.CreateAnswer(localIp)
            Await mediaSession.Start()

            Dim resp As SIPResponse
            SyncLock server
                If server.IsFinal Then
                    mediaSession.Dispose()
                    Throw New InvalidOperationException("The call was cancelled before it was answered.")
                End If
                server.IsFinal = True
                resp = server.MakeResponse(SIPResponseStatusCodesEnum.Ok, Nothing)
            End SyncLock
            _media = mediaSession
            _localIp = localIp
            _username = req.URI.User
            _password = Nothing
            _callId = req.Header.CallId
            CallDescriptor = New SIPCallDescriptor() With {.CallId = _callId}
            Dim d As New SIPDialogue() With {
                .CallId = req.Header.CallId,
                .LocalTag = server.LocalTag,
                .RemoteTag = req.Header.From.FromTag,
                .LocalUserField = resp.Header.To.ToUserField,
                .RemoteUserField = req.Header.From.FromUserField,
                .RemoteTarget = If(req.Header.Contact.Count > 0, req.Header.Contact(0).ContactURI, req.Header.From.FromURI),
                .CSeq = 0}
            d.RemoteEndPoint = TargetEndPoint(d.RemoteTarget, req.RemoteSIPEndPoint)
            Dialogue = d
            resp.Header.Contact.Add(New SIPContactHeader(Nothing, New SIPURI(req.URI.User, $"{localIp}:{Transport.Port}")))
            resp.Header.UserAgent = "OmniPhone"
            resp.Header.ContentType = "application/sdp"
            resp.Body = answerSdp
            IsCallActive = True
            ' The 200 OK is sent once and is repeated only when a retransmitted INVITE comes in
            ' (see OnRequest). SIPSorcery's INVITE server transaction keeps resending the final
            ' response on its own until the ACK arrives.
            server.Send(resp)
            Return True
        End Function

        ' ---------------- in-dialog ----------------

        Public Sub PutOnHold()
            If Not IsCallActive Then Return
            SendReInvite("sendonly")
        End Sub

        Public Sub TakeOffHold()
            If Not IsCallActive Then Return
            SendReInvite("sendrecv")
        End Sub

        Private Sub SendReInvite(direction As String)
            Dim sdp = _media.CreateOffer(_localIp, direction)
            Task.Run(Function() SendInDialogAsync(SIPMethodsEnum.INVITE, sdp, Nothing, 10))
        End Sub

        Public Function SendDtmf(tone As Byte) As Task
            Dim media = _media
            If media Is Nothing OrElse Not IsCallActive Then Return Task.CompletedTask
            Return media.SendDtmfAsync(tone)
        End Function

        Public Async Function BlindTransfer(destination As SIPURI, timeout As TimeSpan, ct As CancellationToken,
                                            Optional customHeaders As String() = Nothing, Optional a As Object = Nothing, Optional b As Object = Nothing) As Task(Of Boolean)
            If Not IsCallActive OrElse Dialogue Is Nothing Then Return False
            Dim headers As New List(Of String) From {$"Refer-To: <{destination}>", $"Referred-By: <{Dialogue.LocalUserField.URI}>"}
            If customHeaders IsNot Nothing Then headers.AddRange(customHeaders)
            Dim sendTask = SendInDialogAsync(SIPMethodsEnum.REFER, Nothing, headers, CInt(Math.Ceiling(Math.Max(1, timeout.TotalSeconds))))
            Dim done = Await Task.WhenAny(sendTask, Task.Delay(timeout, ct)).ConfigureAwait(False)
            If done IsNot sendTask Then Return False
            Dim resp = sendTask.Result
            Return resp IsNot Nothing AndAlso resp.StatusCode >= 200 AndAlso resp.StatusCode < 300
        End Function

        Private Function BuildInDialogRequest(method As SIPMethodsEnum, cseq As Integer) As SIPRequest
            Dim d = Dialogue
            Dim req As New SIPRequest(method, d.RemoteTarget)
            req.Header.From = New SIPFromHeader(d.LocalUserField)
            req.Header.To = New SIPToHeader(d.RemoteUserField)
            req.Header.CallId = d.CallId
            req.Header.CSeq = cseq
            req.Header.CSeqMethod = method
            Return req
        End Function

        Private Sub SendInDialogFireAndForget(method As SIPMethodsEnum)
            Task.Run(Function() SendInDialogAsync(method, Nothing, Nothing, 5))
        End Sub

        ' Sends an in-dialog request and waits for its final response (Nothing on timeout);
        ' answers one 401/407 when credentials are known; ACKs INVITE responses.
        Private Async Function SendInDialogAsync(method As SIPMethodsEnum, sdp As String, headers As List(Of String), timeoutSeconds As Integer) As Task(Of SIPResponse)
            Dim d = Dialogue
            If d Is Nothing Then Return Nothing
            Dim challenged = False
            Do
                Dim req = BuildInDialogRequest(method, Interlocked.Increment(d.CSeq))
                If headers IsNot Nothing Then req.Header.UnknownHeaders.AddRange(headers)
                If method <> SIPMethodsEnum.BYE Then
                    req.Header.Contact.Add(New SIPContactHeader(Nothing, New SIPURI(d.LocalUserField.URI.User, $"{_localIp}:{Transport.Port}")))
                End If
                If sdp IsNot Nothing Then
                    req.Header.ContentType = "application/sdp"
                    req.Body = sdp
                End If
                If challenged Then Authorize(req, _lastChallenge, _username, _password, 1)
                Dim tcs As New TaskCompletionSource(Of SIPResponse)(TaskCreationOptions.RunContinuationsAsynchronously)
                SyncLock _lock
                    _pending(req.Header.CSeq) = tcs
                End SyncLock
                Transport.SendRequest(req, d.RemoteEndPoint.GetIPEndPoint())
                Dim done = Await Task.WhenAny(tcs.Task, Task.Delay(TimeSpan.FromSeconds(timeoutSeconds)))
                SyncLock _lock
                    _pending.Remove(req.Header.CSeq)
                End SyncLock
                If done IsNot tcs.Task Then Return Nothing
                Dim resp = tcs.Task.Result
                If method = SIPMethodsEnum.INVITE Then
                    If resp.StatusCode < 300 Then
                        Transport.SendRequest(BuildInDialogRequest(SIPMethodsEnum.ACK, req.Header.CSeq), d.RemoteEndPoint.GetIPEndPoint())
                        If resp.Body IsNot Nothing Then
                            Try
                                _media?.SetRemoteDescription(resp.Body)
                            Catch
                            End Try
                        End If
                    Else
                        Dim ack = BuildInDialogRequest(SIPMethodsEnum.ACK, req.Header.CSeq)
                        ack.Header.Vias.Add(req.Header.TopVia)
                        Transport.SendRequest(ack, d.RemoteEndPoint.GetIPEndPoint())
                    End If
                End If
                If (resp.StatusCode = 401 OrElse resp.StatusCode = 407) AndAlso Not challenged AndAlso Not String.IsNullOrEmpty(_password) Then
                    challenged = True
                    _lastChallenge = resp
                    Continue Do
                End If
                Return resp
            Loop
        End Function
        Private _lastChallenge As SIPResponse

        Private Shared Function TargetEndPoint(target As SIPURI, fallback As SIPEndPoint) As SIPEndPoint
            Try
                Return New SIPEndPoint(SIPTransport.Resolve(target))
            Catch
                Return fallback
            End Try
        End Function

        Private Sub CloseMedia()
            Dim media = _media
            If media IsNot Nothing Then
                Try
                    media.Dispose()
                Catch
                End Try
            End If
        End Sub

        Private Shared Sub Fire(action As Action)
            Task.Run(Sub()
                         Try
                             action()
                         Catch
                         End Try
                     End Sub)
        End Sub

        ' ---------------- transport callbacks ----------------

        Private Function OnNewCall(req As SIPRequest) As Boolean
            If OnIncomingCallEvent Is Nothing Then Return False
            Fire(Sub() RaiseEvent OnIncomingCall(Me, req))
            Return True
        End Function

        Private Function OnRequest(req As SIPRequest) As Boolean
            Dim callId = req.Header.CallId
            Dim uas As SIPServerUserAgent = Nothing
            SyncLock _lock
                _serverAgents.TryGetValue(callId, uas)
            End SyncLock

            If uas IsNot Nothing Then
                Select Case req.Method
                    Case SIPMethodsEnum.INVITE
                        If req.Header.CSeq = uas.CallRequest.Header.CSeq Then
                            ' Retransmission: repeat the last answer.
                            If uas.LastResponse IsNot Nothing Then Transport.SendResponse(uas.LastResponse)
                            Return True
                        End If
                    Case SIPMethodsEnum.ACK
                        If req.Header.CSeq = uas.CallRequest.Header.CSeq Then Return True
                    Case SIPMethodsEnum.CANCEL
                        Transport.SendResponse(SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing))
                        Dim terminated As SIPResponse = Nothing
                        SyncLock uas
                            If Not uas.IsFinal Then
                                uas.IsFinal = True
                                uas.IsCancelled = True
                                terminated = uas.MakeResponse(SIPResponseStatusCodesEnum.RequestTerminated, Nothing)
                            End If
                        End SyncLock
                        If terminated IsNot Nothing Then
                            uas.Send(terminated)
                            Fire(Sub() RaiseEvent ServerCallCancelled(uas, req))
                        End If
                        Return True
                End Select
            End If

            Dim d = Dialogue
            If d Is Nothing OrElse d.CallId <> callId OrElse Not IsCallActive Then Return False
            Select Case req.Method
                Case SIPMethodsEnum.BYE
                    Transport.SendResponse(SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing))
                    IsCallActive = False
                    CloseMedia()
                    Fire(Sub() RaiseEvent OnCallHungup(d))
                    Return True
                Case SIPMethodsEnum.INVITE
                    ' Re-INVITE from the other side: take its SDP, answer with ours.
                    Dim resp = SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing)
                    If req.Body IsNot Nothing AndAlso _media IsNot Nothing Then
                        Try
                            _media.SetRemoteDescription(req.Body)
                            resp.Header.ContentType = "application/sdp"
                            resp.Body = _media.CreateAnswer(_localIp)
                        Catch
                            resp = SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.NotAcceptableHere, Nothing)
                        End Try
                    End If
                    resp.Header.Contact.Add(New SIPContactHeader(Nothing, New SIPURI(d.LocalUserField.URI.User, $"{_localIp}:{Transport.Port}")))
                    Transport.SendResponse(resp)
                    Return True
                Case SIPMethodsEnum.ACK
                    Return True
                Case SIPMethodsEnum.NOTIFY, SIPMethodsEnum.INFO, SIPMethodsEnum.OPTIONS, SIPMethodsEnum.UPDATE
                    Transport.SendResponse(SIPResponse.GetResponse(req, SIPResponseStatusCodesEnum.Ok, Nothing))
                    Return True
            End Select
            Return False
        End Function

        Private Sub OnResponse(resp As SIPResponse)
            Dim callId = resp.Header.CallId
            If callId Is Nothing Then Return
            Dim invite = _invite
            If invite IsNot Nothing AndAlso callId = _callId AndAlso resp.Header.CSeqMethod = SIPMethodsEnum.INVITE AndAlso resp.Header.CSeq = invite.Header.CSeq Then
                If resp.StatusCode < 200 Then
                    _gotProvisional = True
                ElseIf Not _inviteFinal.TrySetResult(resp) AndAlso resp.StatusCode < 300 AndAlso _ackFor2xx IsNot Nothing AndAlso Dialogue IsNot Nothing Then
                    ' Retransmitted 200 OK: the ACK got lost.
                    Transport.SendRequest(_ackFor2xx, Dialogue.RemoteEndPoint.GetIPEndPoint())
                End If
                Return
            End If
            Dim d = Dialogue
            If d Is Nothing OrElse d.CallId <> callId OrElse resp.StatusCode < 200 Then Return
            Dim tcs As TaskCompletionSource(Of SIPResponse) = Nothing
            SyncLock _lock
                If _pending.TryGetValue(resp.Header.CSeq, tcs) Then _pending.Remove(resp.Header.CSeq)
            End SyncLock
            tcs?.TrySetResult(resp)
        End Sub
    End Class

End Namespace
