' Stand-in for SIPSorcery.SIP.App.SIPRegistrationUserAgent (SIPSorcery NuGet package): REGISTER over
' the shared transport with MD5 digest answers to 401/407, refresh before the granted expiry, retry
' after temporary failures, and an Expires: 0 REGISTER on Stop(True).
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Namespace SIPSorcery.SIP.App

    ' RFC 2617 digest answers for 401 WWW-Authenticate / 407 Proxy-Authenticate challenges.
    Friend Module SIPDigest
        Private Function MD5Hex(text As String) As String
            Using md5 As MD5 = MD5.Create()
                Dim hash = md5.ComputeHash(Encoding.UTF8.GetBytes(text))
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

        Private Function ChallengeParam(challenge As String, name As String) As String
            Dim body = challenge.Trim()
            If body.StartsWith("Digest", StringComparison.OrdinalIgnoreCase) Then body = body.Substring(6)
            For Each part In SplitList(body)
                Dim eq = part.IndexOf("="c)
                If eq > 0 AndAlso String.Equals(part.Substring(0, eq).Trim(), name, StringComparison.OrdinalIgnoreCase) Then
                    Return part.Substring(eq + 1).Trim().Trim(""""c)
                End If
            Next
            Return Nothing
        End Function

        ' Adds Authorization (401) or Proxy-Authorization (407) to the request for the challenge in resp.
        Friend Function Authorize(req As SIPRequest, resp As SIPResponse, username As String, password As String, nonceCount As Integer) As Boolean
            Dim challenge = If(resp.StatusCode = 407, resp.Header.ProxyAuthenticate, resp.Header.WWWAuthenticate)
            If String.IsNullOrEmpty(challenge) Then Return False
            Dim realm = If(ChallengeParam(challenge, "realm"), "")
            Dim nonce = If(ChallengeParam(challenge, "nonce"), "")
            Dim opaque = ChallengeParam(challenge, "opaque")
            Dim qop = ChallengeParam(challenge, "qop")
            Dim uri = req.URI.ToString()
            Dim ha1 = MD5Hex($"{username}:{realm}:{password}")
            Dim ha2 = MD5Hex($"{req.Method}:{uri}")
            Dim value As String
            If qop IsNot Nothing AndAlso qop.Split(","c).Any(Function(q) q.Trim() = "auth") Then
                Dim nc = nonceCount.ToString("x8")
                Dim cnonce = Guid.NewGuid().ToString("N").Substring(0, 16)
                Dim response = MD5Hex($"{ha1}:{nonce}:{nc}:{cnonce}:auth:{ha2}")
                value = $"Digest username=""{username}"",realm=""{realm}"",nonce=""{nonce}"",uri=""{uri}"",response=""{response}"",algorithm=MD5,cnonce=""{cnonce}"",nc={nc},qop=auth"
            Else
                Dim response = MD5Hex($"{ha1}:{nonce}:{ha2}")
                value = $"Digest username=""{username}"",realm=""{realm}"",nonce=""{nonce}"",uri=""{uri}"",response=""{response}"",algorithm=MD5"
            End If
            If opaque IsNot Nothing Then value &= $",opaque=""{opaque}"""
            req.Header.Authorization = Nothing
            req.Header.ProxyAuthorization = Nothing
            If resp.StatusCode = 407 Then req.Header.ProxyAuthorization = value Else req.Header.Authorization = value
            Return True
        End Function
    End Module

    Public Class SIPRegistrationUserAgent
        Private ReadOnly _transport As SIPTransport
        Private ReadOnly _username As String
        Private ReadOnly _password As String
        Private ReadOnly _server As String
        Private ReadOnly _expiry As Integer
        Private ReadOnly _attemptTimeoutSeconds As Integer
        Private ReadOnly _retryIntervalSeconds As Integer
        Private ReadOnly _maxAttempts As Integer
        Private ReadOnly _exitOnUnequivocalFailure As Boolean
        Private ReadOnly _sendUsernameInContact As Boolean
        Private ReadOnly _callId As String = NewCallId()
        Private ReadOnly _fromTag As String = NewTag()
        Private _cseq As Integer
        Private _cts As CancellationTokenSource
        Private _waiting As TaskCompletionSource(Of SIPResponse)
        Private _waitingCSeq As Integer
        Private _lastChallenge As SIPResponse
        Private _nonceCount As Integer
        Private ReadOnly _lock As New Object()

        Public Event RegistrationSuccessful As Action(Of SIPURI, SIPResponse)
        Public Event RegistrationFailed As Action(Of SIPURI, SIPResponse, String)
        Public Event RegistrationTemporaryFailure As Action(Of SIPURI, SIPResponse, String)
        Public Event RegistrationRemoved As Action(Of SIPURI, SIPResponse)

        Public Sub New(sipTransport As SIPTransport, username As String, password As String, server As String, expiry As Integer,
                       maxRegistrationAttemptTimeout As Integer, registerFailureRetryInterval As Integer, maxRegisterAttempts As Integer,
                       exitOnUnequivocalFailure As Boolean, sendUsernameInContactHeader As Boolean)
            _transport = sipTransport
            _username = username
            _password = password
            _server = server
            _expiry = expiry
            _attemptTimeoutSeconds = Math.Max(1, maxRegistrationAttemptTimeout)
            _retryIntervalSeconds = Math.Max(1, registerFailureRetryInterval)
            _maxAttempts = Math.Max(1, maxRegisterAttempts)
            _exitOnUnequivocalFailure = exitOnUnequivocalFailure
            _sendUsernameInContact = sendUsernameInContactHeader
            _transport.AddResponseListener(AddressOf OnResponse)
        End Sub

        Private ReadOnly Property AddressOfRecord As SIPURI
            Get
                Return SIPURI.ParseSIPURI($"sip:{_username}@{_server}")
            End Get
        End Property

        Public Sub Start()
            SyncLock _lock
                If _cts IsNot Nothing Then Return
                _cts = New CancellationTokenSource()
            End SyncLock
            Dim token = _cts.Token
            Task.Run(Function() RunAsync(token))
        End Sub

        Public Sub [Stop](sendZeroExpiryRegister As Boolean)
            Dim cts As CancellationTokenSource
            SyncLock _lock
                cts = _cts
                _cts = Nothing
            End SyncLock
            If cts IsNot Nothing Then cts.Cancel()
            If sendZeroExpiryRegister Then
                ' The REGISTER leaves at once (answering the last challenge up front), so it is sent
                ' even when the transport is shut down right after this call.
                Dim req = BuildRegister(0)
                Dim challenge = _lastChallenge
                If challenge IsNot Nothing Then
                    _nonceCount += 1
                    Authorize(req, challenge, _username, _password, _nonceCount)
                End If
                Dim waiter = BeginWait(req.Header.CSeq)
                SendRegister(req)
                Task.Run(Async Function()
                             Dim resp = Await WaitAsync(waiter, 5, CancellationToken.None)
                             If resp IsNot Nothing AndAlso (resp.StatusCode = 401 OrElse resp.StatusCode = 407) Then
                                 Dim retry = BuildRegister(0)
                                 _nonceCount = 1
                                 Authorize(retry, resp, _username, _password, _nonceCount)
                                 Dim waiter2 = BeginWait(retry.Header.CSeq)
                                 SendRegister(retry)
                                 resp = Await WaitAsync(waiter2, 5, CancellationToken.None)
                             End If
                             RaiseEvent RegistrationRemoved(AddressOfRecord, resp)
                         End Function)
            End If
        End Sub

        Private Async Function RunAsync(token As CancellationToken) As Task
            While Not token.IsCancellationRequested
                Dim delaySeconds As Integer
                Try
                    delaySeconds = Await RegisterOnceAsync(token)
                Catch ex As OperationCanceledException
                    Return
                Catch ex As Exception
                    If token.IsCancellationRequested Then Return
                    RaiseEvent RegistrationTemporaryFailure(AddressOfRecord, Nothing, "Registration error: " & ex.Message)
                    delaySeconds = _retryIntervalSeconds
                End Try
                If delaySeconds < 0 Then Return
                Try
                    Await Task.Delay(TimeSpan.FromSeconds(delaySeconds), token)
                Catch ex As OperationCanceledException
                    Return
                End Try
            End While
        End Function

        ' One registration cycle. Returns the seconds to wait before the next cycle, or -1 to stop.
        Private Async Function RegisterOnceAsync(token As CancellationToken) As Task(Of Integer)
            Dim req = BuildRegister(_expiry)
            Dim challenge = _lastChallenge
            If challenge IsNot Nothing Then
                _nonceCount += 1
                Authorize(req, challenge, _username, _password, _nonceCount)
            End If
            Dim authAnswered = challenge IsNot Nothing
            For attempt = 1 To _maxAttempts
                Dim waiter = BeginWait(req.Header.CSeq)
                SendRegister(req)
                Dim resp = Await WaitAsync(waiter, _attemptTimeoutSeconds, token)
                If token.IsCancellationRequested Then Return -1
                If resp Is Nothing Then
                    RaiseEvent RegistrationTemporaryFailure(AddressOfRecord, Nothing, $"Registration to {_server} timed out.")
                    Return _retryIntervalSeconds
                End If
                Select Case resp.StatusCode
                    Case 200 To 299
                        Dim granted = GrantedExpiry(resp)
                        RaiseEvent RegistrationSuccessful(AddressOfRecord, resp)
                        Return Math.Max(1, If(granted > 60, granted - Math.Min(30, granted \ 5), granted * 4 \ 5))
                    Case 401, 407
                        Dim stale = String.Equals(GetParam(";" & If(If(resp.StatusCode = 407, resp.Header.ProxyAuthenticate, resp.Header.WWWAuthenticate), "").Replace(",", ";"), "stale"), "true", StringComparison.OrdinalIgnoreCase)
                        If authAnswered AndAlso Not stale AndAlso attempt > 1 Then
                            Return Failed(resp, $"Registration to {_server} failed: authentication rejected ({resp.StatusCode}).")
                        End If
                        _lastChallenge = resp
                        _nonceCount = 1
                        req = BuildRegister(_expiry)
                        If Not Authorize(req, resp, _username, _password, _nonceCount) Then
                            Return Failed(resp, $"Registration to {_server} failed: no digest challenge.")
                        End If
                        authAnswered = True
                    Case 408, 480, 500 To 599
                        RaiseEvent RegistrationTemporaryFailure(AddressOfRecord, resp, $"Registration to {_server} failed with {resp.StatusCode} {resp.ReasonPhrase}.")
                        Return _retryIntervalSeconds
                    Case Else
                        Return Failed(resp, $"Registration to {_server} failed with {resp.StatusCode} {resp.ReasonPhrase}.")
                End Select
            Next
            Return Failed(Nothing, $"Registration to {_server} failed: too many authentication attempts.")
        End Function

        Private Function Failed(resp As SIPResponse, message As String) As Integer
            _lastChallenge = Nothing
            RaiseEvent RegistrationFailed(AddressOfRecord, resp, message)
            If _exitOnUnequivocalFailure Then
                SyncLock _lock
                    _cts = Nothing
                End SyncLock
                Return -1
            End If
            Return _retryIntervalSeconds
        End Function

        Private Function GrantedExpiry(resp As SIPResponse) As Integer
            For Each c In resp.Header.Contact
                If c.Expires >= 0 Then Return c.Expires
            Next
            If resp.Header.Expires >= 0 Then Return resp.Header.Expires
            Return _expiry
        End Function

        Private Function BuildRegister(expires As Integer) As SIPRequest
            Dim serverUri = SIPURI.ParseSIPURI("sip:" & _server)
            Dim destination = SIPTransport.Resolve(serverUri)
            Dim localIp = SIPTransport.LocalAddressFor(destination.Address)
            Dim req As New SIPRequest(SIPMethodsEnum.REGISTER, serverUri)
            req.Header.From = New SIPFromHeader(Nothing, AddressOfRecord, _fromTag)
            req.Header.To = New SIPToHeader(Nothing, AddressOfRecord, Nothing)
            req.Header.CallId = _callId
            req.Header.CSeq = Interlocked.Increment(_cseq)
            req.Header.CSeqMethod = SIPMethodsEnum.REGISTER
            Dim contactUri = New SIPURI(If(_sendUsernameInContact, _username, Nothing), $"{localIp}:{_transport.Port}")
            req.Header.Contact.Add(New SIPContactHeader(Nothing, contactUri))
            req.Header.Expires = expires
            req.Header.UserAgent = "OmniPhone"
            Return req
        End Function

        ''' <summary>
        ''' SIPSorcery's agent sends each REGISTER through a non-INVITE transaction; this stub hands
        ''' the request straight to the transport and pairs the answer with it only by Call-ID and
        ''' CSeq in OnResponse.
        ''' </summary>
        Private Sub SendRegister(req As SIPRequest)
            _transport.SendRequest(req, Nothing)
        End Sub

        Private Function BeginWait(cseq As Integer) As TaskCompletionSource(Of SIPResponse)
            Dim tcs As New TaskCompletionSource(Of SIPResponse)(TaskCreationOptions.RunContinuationsAsynchronously)
            SyncLock _lock
                _waiting = tcs
                _waitingCSeq = cseq
            End SyncLock
            Return tcs
        End Function

        Private Shared Async Function WaitAsync(tcs As TaskCompletionSource(Of SIPResponse), seconds As Integer, token As CancellationToken) As Task(Of SIPResponse)
            Dim done = Await Task.WhenAny(tcs.Task, Task.Delay(TimeSpan.FromSeconds(seconds), token))
            If done Is tcs.Task Then Return tcs.Task.Result
            Return Nothing
        End Function

        Private Sub OnResponse(resp As SIPResponse)
            If resp.Header.CallId <> _callId OrElse resp.Header.CSeqMethod <> SIPMethodsEnum.REGISTER Then Return
            If resp.StatusCode < 200 Then Return
            SyncLock _lock
                If _waiting IsNot Nothing AndAlso resp.Header.CSeq = _waitingCSeq Then
                    _waiting.TrySetResult(resp)
                    _waiting = Nothing
                End If
            End SyncLock
        End Sub
    End Class

End Namespace
