' Stand-in for the office PBX (Asterisk with PJSIP) that OmniPhone registers with and calls through:
' the SIP registrar, the calls operators place, outside callers ringing an operator (queue waiting list,
' missed calls), hold, blind transfer and the media (PCMA tone out, RFC 4733 DTMF in).
' Plain SIP as text over UDP on 127.0.0.1.

Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks

Public Class CallRecord
    Public Property Extension As String
    Public Property Direction As String   ' "in" or "out"
    Public Property Number As String
    Public Property Answered As Boolean
    Public Property StartedAt As DateTime
    Public Property TalkSeconds As Integer
    Public Property Channel As String     ' "PJSIP/101-0000002a"
    Public Property UniqueId As String    ' e.g. "1734220000.42"
End Class

Public Class WaitingCaller
    Public Property Number As String
    Public Property Name As String
    Public Property Extension As String
    Public Property Since As DateTime
End Class

Public Class MissedCall
    Public Property Number As String
    Public Property Name As String
    Public Property WaitSeconds As Integer
    Public Property At As DateTime
End Class

Public Class SipPbx
    Private Const Realm As String = "omni"
    Private Const Ringing As Integer = 0
    Private Const Up As Integer = 1
    Private Const Ended As Integer = 2

    Private _port As Integer
    Private ReadOnly _passwordOf As Func(Of String, String)
    Private _sock As UdpClient
    Private ReadOnly _gate As New Object
    Private ReadOnly _events As New ConcurrentQueue(Of Action)
    Private ReadOnly _eventGate As New Object
    Private ReadOnly _bindings As New Dictionary(Of String, Binding)
    Private ReadOnly _nonces As New HashSet(Of String)
    Private ReadOnly _seen As New HashSet(Of String)
    Private ReadOnly _calls As New Dictionary(Of String, PbxCall)
    Private ReadOnly _waiting As New List(Of WaitingCaller)
    Private ReadOnly _missed As New List(Of MissedCall)
    Private ReadOnly _records As New List(Of CallRecord)
    Private _counter As Integer
    Private Shared ReadOnly Tone As Byte() = MakeTone()

    Public Event QueueChanged(waitingCount As Integer)
    Public Event CallEnded(record As CallRecord)
    Public Event Log(line As String)

    Private Class Binding
        Public Contact As String
        Public Source As IPEndPoint
        Public ExpiresAt As DateTime
    End Class

    Private Class PbxCall
        Public CallId As String
        Public Extension As String
        Public Direction As String
        Public Number As String
        Public Name As String
        Public State As Integer = Ringing
        Public Answered As Boolean
        Public StartedAt As DateTime
        Public AnsweredAt As DateTime
        Public Channel As String
        Public UniqueId As String
        Public SipEp As IPEndPoint
        Public LocalTag As String
        Public LocalFrom As String      ' our side of the dialog, with our tag
        Public RemoteTo As String       ' their side of the dialog, with their tag
        Public RemoteTarget As String
        Public LocalCSeq As Integer = 1
        Public Invite As SipMessage     ' operator's INVITE (outgoing calls)
        Public InviteRuri As String     ' our INVITE (incoming calls)
        Public InviteTo As String
        Public InviteBranch As String
        Public InviteCSeq As Integer = 1
        Public LateByeSent As Boolean
        Public Waiting As WaitingCaller
        Public Rtp As UdpClient
        Public RtpPort As Integer
        Public RemoteRtp As IPEndPoint
        Public RemoteDir As String = "sendrecv"
        Public Sending As Boolean
        Public DtmfPt As Integer = 101
        Public LastDtmfTs As Long = -1
        Public Seq As Integer
        Public Ts As Long
        Public Ssrc As Long
        Public SdpId As Long
        Public SdpVersion As Integer
        Public RtpIn As Integer
        Public RtpOut As Integer
    End Class

    Private Class SipMessage
        Public FirstLine As String = ""
        Public ReadOnly Headers As New List(Of String())
        Public Body As String = ""
        Public Source As IPEndPoint

        Public ReadOnly Property IsRequest As Boolean
            Get
                Return Not FirstLine.StartsWith("SIP/2.0", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property Method As String
            Get
                Return Part(0).ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property Uri As String
            Get
                Return Part(1)
            End Get
        End Property

        Public ReadOnly Property Status As Integer
            Get
                Dim n As Integer
                Integer.TryParse(Part(1), n)
                Return n
            End Get
        End Property

        Public ReadOnly Property CallId As String
            Get
                Return Header("Call-ID")
            End Get
        End Property

        Public ReadOnly Property CSeqNumber As Integer
            Get
                Dim n As Integer
                Integer.TryParse(Header("CSeq").Split(" "c)(0), n)
                Return n
            End Get
        End Property

        Public ReadOnly Property CSeqMethod As String
            Get
                Dim p = Header("CSeq").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Return If(p.Length > 1, p(1).ToUpperInvariant(), "")
            End Get
        End Property

        Public ReadOnly Property Branch As String
            Get
                Return Param(Header("Via").Split(","c)(0), "branch")
            End Get
        End Property

        Private Function Part(i As Integer) As String
            Dim p = FirstLine.Split(" "c)
            Return If(p.Length > i, p(i), "")
        End Function

        Public Function Header(name As String) As String
            For Each h In Headers
                If String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase) Then Return h(1)
            Next
            Return ""
        End Function

        Public Function AllHeaders(name As String) As List(Of String)
            Dim list As New List(Of String)
            For Each h In Headers
                If String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase) Then list.Add(h(1))
            Next
            Return list
        End Function

        Public Shared Function Parse(text As String, source As IPEndPoint) As SipMessage
            Dim m As New SipMessage With {.Source = source}
            Dim sep = vbCrLf & vbCrLf
            Dim split = text.IndexOf(sep, StringComparison.Ordinal)
            If split < 0 Then
                sep = vbLf & vbLf
                split = text.IndexOf(sep, StringComparison.Ordinal)
            End If
            Dim head = If(split >= 0, text.Substring(0, split), text)
            If split >= 0 Then m.Body = text.Substring(split + sep.Length)
            Dim lines = head.Replace(vbCr, "").Split(ControlChars.Lf)
            m.FirstLine = lines(0).Trim()
            For i = 1 To lines.Length - 1
                Dim colon = lines(i).IndexOf(":"c)
                If colon <= 0 Then Continue For
                m.Headers.Add({LongName(lines(i).Substring(0, colon).Trim()), lines(i).Substring(colon + 1).Trim()})
            Next
            Dim len As Integer
            If Integer.TryParse(m.Header("Content-Length"), len) AndAlso len >= 0 AndAlso len < m.Body.Length Then m.Body = m.Body.Substring(0, len)
            Return m
        End Function

        Private Shared Function LongName(name As String) As String
            Select Case name.ToLowerInvariant()
                Case "i" : Return "Call-ID"
                Case "f" : Return "From"
                Case "t" : Return "To"
                Case "v" : Return "Via"
                Case "m" : Return "Contact"
                Case "l" : Return "Content-Length"
                Case "c" : Return "Content-Type"
                Case "r" : Return "Refer-To"
                Case "o" : Return "Event"
                Case Else : Return name
            End Select
        End Function
    End Class

    Public Sub New(port As Integer, sipPasswordOf As Func(Of String, String))
        _port = port
        _passwordOf = sipPasswordOf
    End Sub

    Public Sub Start()
        _sock = New UdpClient(New IPEndPoint(IPAddress.Loopback, _port))
        _port = CType(_sock.Client.LocalEndPoint, IPEndPoint).Port
        Dim rx As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "SipPbx SIP"}
        rx.Start()
        Dim media As New Thread(AddressOf MediaLoop) With {.IsBackground = True, .Name = "SipPbx RTP"}
        media.Start()
        Note($"PBX listening on 127.0.0.1:{_port} (UDP)")
        Flush()
    End Sub

    Public ReadOnly Property Waiting As List(Of WaitingCaller)
        Get
            SyncLock _gate
                Return New List(Of WaitingCaller)(_waiting)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Missed As List(Of MissedCall)
        Get
            SyncLock _gate
                Return New List(Of MissedCall)(_missed)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Calls As List(Of CallRecord)
        Get
            SyncLock _gate
                Return New List(Of CallRecord)(_records)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Registered As Dictionary(Of String, String)
        Get
            Dim result As New Dictionary(Of String, String)
            SyncLock _gate
                For Each kv In _bindings
                    If kv.Value.ExpiresAt > DateTime.Now Then result(kv.Key) = kv.Value.Contact
                Next
            End SyncLock
            Return result
        End Get
    End Property

    ' An outside caller rings an operator.
    Public Sub RingOperator(extension As String, callerNumber As String, callerName As String, hangupAfterSeconds As Integer)
        SyncLock _gate
            Dim c = NewCall(NewId() & "@127.0.0.1", extension, "in", callerNumber, callerName)
            Dim b As Binding = Nothing
            If Not _bindings.TryGetValue(extension, b) OrElse b.ExpiresAt <= DateTime.Now Then
                Note($"call {c.CallId}: {callerNumber} -> {extension}: extension not registered")
                AddMissed(c)
                EndCall(c)
            Else
                c.SipEp = b.Source
                c.InviteRuri = b.Contact
                c.RemoteTarget = b.Contact
                c.LocalTag = NewTag()
                Dim who = If(String.IsNullOrEmpty(callerName), "", $"""{callerName}"" ") & $"<sip:{callerNumber}@127.0.0.1>"
                c.LocalFrom = who & ";tag=" & c.LocalTag
                c.InviteTo = $"<sip:{extension}@127.0.0.1>"
                c.RemoteTo = c.InviteTo
                c.InviteBranch = NewBranch()
                Dim extra = $"P-Asserted-Identity: {who}" & vbCrLf & "Content-Type: application/sdp"
                Send(BuildRequest("INVITE", c.InviteRuri, c.InviteBranch, c.LocalFrom, c.InviteTo, c.CallId, c.InviteCSeq, extra, Sdp(c, "sendrecv")), c.SipEp, c.CallId)
                Note($"call {c.CallId}: {callerNumber} ({callerName}) -> {extension} ringing, channel {c.Channel}")
                c.Waiting = New WaitingCaller With {.Number = callerNumber, .Name = callerName, .Extension = extension, .Since = c.StartedAt}
                _waiting.Add(c.Waiting)
                Dim count = _waiting.Count
                _events.Enqueue(Sub() RaiseQueueChanged(count))
                RingTimer(c, 40, False)
                If hangupAfterSeconds > 0 Then RingTimer(c, hangupAfterSeconds, True)
            End If
        End SyncLock
        Flush()
    End Sub

    ' ---------------- SIP receive and dispatch ----------------

    Private Sub ReceiveLoop()
        Do
            Dim remote As New IPEndPoint(IPAddress.Any, 0)
            Dim data As Byte()
            Try
                data = _sock.Receive(remote)
            Catch ex As ObjectDisposedException
                Return
            Catch ex As SocketException
                Continue Do
            End Try
            Try
                Dim text = Encoding.UTF8.GetString(data)
                If text.Trim().Length > 0 Then
                    Dim m = SipMessage.Parse(text, remote)
                    SyncLock _gate
                        Handle(m)
                    End SyncLock
                End If
            Catch ex As Exception
                Note("error handling message: " & ex.Message)
            End Try
            Flush()
        Loop
    End Sub

    Private Sub Handle(m As SipMessage)
        If Not m.IsRequest Then
            Note($"<< {m.FirstLine} ({m.CSeqMethod}) | {m.CallId} <- {m.Source}")
            HandleResponse(m)
            Return
        End If
        Note($"<< {m.FirstLine} | {m.CallId} <- {m.Source}")
        ' A request seen again with the same branch and method is dropped without any answer. An
        ' RFC 3261 server transaction would resend its last response instead. The _seen set also
        ' grows for the whole run.
        If m.Method <> "ACK" AndAlso m.Branch <> "" AndAlso Not _seen.Add(m.Branch & " " & m.Method) Then
            Note("   retransmission ignored")
            Return
        End If
        Select Case m.Method
            Case "REGISTER" : HandleRegister(m)
            Case "OPTIONS" : Respond(m, 200, "OK", NewTag(), "Allow: INVITE, ACK, CANCEL, BYE, OPTIONS, REGISTER, REFER, NOTIFY")
            Case "INVITE"
                If TagOf(m.Header("To")) = "" Then HandleInvite(m) Else HandleReInvite(m)
            ' ACKs are ignored, and this stub keeps no transaction timers. It therefore never
            ' resends a 2xx to an INVITE, whereas an RFC 3261 UAS retransmits its 2xx until the
            ' ACK arrives.
            Case "ACK"
            Case "CANCEL" : HandleCancel(m)
            Case "BYE" : HandleBye(m)
            Case "REFER" : HandleRefer(m)
            ' NOTIFY and INFO get 200 OK and their bodies are never read. So DTMF sent by SIP INFO
            ' is not logged here; only RFC 4733 events arriving on RTP are.
            Case "NOTIFY", "INFO" : Respond(m, 200, "OK")
            Case Else : Respond(m, 405, "Method Not Allowed")
        End Select
    End Sub

    Private Sub HandleRegister(req As SipMessage)
        Dim user = UserOf(UriOf(req.Header("To")))
        Dim password As String = Nothing
        Try
            password = _passwordOf(user)
        Catch ex As Exception
            Note("password lookup failed: " & ex.Message)
        End Try
        If password Is Nothing Then
            Respond(req, 404, "Not Found", NewTag())
            Return
        End If
        Dim auth = req.Header("Authorization")
        Dim p = DigestParams(auth)
        If auth = "" OrElse Not p.ContainsKey("nonce") OrElse Not _nonces.Contains(p("nonce")) Then
            Dim nonce = NewId() & NewId()
            _nonces.Add(nonce)
            Respond(req, 401, "Unauthorized", NewTag(), $"WWW-Authenticate: Digest realm=""{Realm}"", nonce=""{nonce}"", algorithm=MD5, qop=""auth""")
            Return
        End If
        If DigestValue(p, "username") <> user OrElse Not String.Equals(DigestValue(p, "response"), DigestResponse(user, password, p, "REGISTER"), StringComparison.OrdinalIgnoreCase) Then
            Note($"   REGISTER {user}: wrong password")
            Respond(req, 403, "Forbidden", NewTag())
            Return
        End If
        Dim contact = req.Header("Contact")
        Dim expires As Integer = 3600
        Dim n As Integer
        If Integer.TryParse(Param(contact, "expires"), n) Then
            expires = n
        ElseIf Integer.TryParse(req.Header("Expires"), n) Then
            expires = n
        End If
        expires = Math.Min(Math.Max(expires, 0), 3600)
        If expires = 0 OrElse contact.Trim() = "*" Then
            _bindings.Remove(user)
            Note($"   {user} unregistered")
            Respond(req, 200, "OK", NewTag(), "Expires: 0")
            Return
        End If
        Dim uri = UriOf(contact)
        If uri = "" Then uri = $"sip:{user}@{req.Source}"
        ' Each extension holds one binding only, so a new REGISTER replaces the earlier contact
        ' and source. An RFC 3261 registrar can keep several contacts for one address of record.
        _bindings(user) = New Binding With {.Contact = uri, .Source = req.Source, .ExpiresAt = DateTime.Now.AddSeconds(expires)}
        Note($"   {user} registered at {uri} ({req.Source}) for {expires} s")
        Respond(req, 200, "OK", NewTag(), $"Contact: <{uri}>;expires={expires}" & vbCrLf & $"Expires: {expires}")
    End Sub

    ' An operator calls a number.
    Private Sub HandleInvite(req As SipMessage)
        Dim ext = UserOf(UriOf(req.Header("From")))
        Dim number = UserOf(req.Uri)
        Dim c = NewCall(req.CallId, ext, "out", number, "")
        c.SipEp = req.Source
        c.Invite = req
        c.LocalTag = NewTag()
        c.LocalFrom = req.Header("To") & ";tag=" & c.LocalTag
        c.RemoteTo = req.Header("From")
        c.RemoteTarget = UriOf(req.Header("Contact"))
        If c.RemoteTarget = "" Then c.RemoteTarget = UriOf(req.Header("From"))
        ApplySdp(c, req.Body)
        Respond(req, 100, "Trying")
        Note($"call {c.CallId}: {ext} -> {number}, channel {c.Channel}")
        ' No routing takes place. A dialed number ending in 486 gets Busy Here, as does a
        ' registered extension already in a call that has not ended. Any other number is answered
        ' by AnswerLater after a fixed 1.5 s, whereas a real PBX would place the call to the
        ' dialed destination.
        Dim busy = number.EndsWith("486")
        If Not busy AndAlso _bindings.ContainsKey(number) Then
            For Each other In _calls.Values
                If other IsNot c AndAlso other.State <> Ended AndAlso other.Extension = number Then busy = True
            Next
        End If
        If busy Then
            Note($"call {c.CallId}: {number} busy")
            Respond(req, 486, "Busy Here", c.LocalTag)
            EndCall(c)
            Return
        End If
        Respond(req, 180, "Ringing", c.LocalTag)
        AnswerLater(c)
    End Sub

    Private Async Sub AnswerLater(c As PbxCall)
        Await Task.Delay(1500)
        SyncLock _gate
            If c.State = Ringing Then
                c.State = Up
                c.Answered = True
                c.AnsweredAt = DateTime.Now
                Dim extra = $"Contact: <sip:pbx@127.0.0.1:{_port}>" & vbCrLf & "Content-Type: application/sdp"
                Respond(c.Invite, 200, "OK", c.LocalTag, extra, Sdp(c, Mirror(c.RemoteDir)))
                Note($"call {c.CallId}: {c.Number} answered")
            End If
        End SyncLock
        Flush()
    End Sub

    Private Sub HandleReInvite(req As SipMessage)
        Dim c = FindCall(req)
        If c Is Nothing OrElse c.State <> Up Then
            Respond(req, 481, "Call/Transaction Does Not Exist")
            Return
        End If
        ApplySdp(c, req.Body)
        Dim contact = UriOf(req.Header("Contact"))
        If contact <> "" Then c.RemoteTarget = contact
        Dim answer = Mirror(c.RemoteDir)
        Note($"call {c.CallId}: re-INVITE {c.RemoteDir} -> answer {answer}")
        Dim extra = $"Contact: <sip:pbx@127.0.0.1:{_port}>" & vbCrLf & "Content-Type: application/sdp"
        Respond(req, 200, "OK", Nothing, extra, Sdp(c, answer))
    End Sub

    Private Sub HandleCancel(req As SipMessage)
        Dim c = FindCall(req)
        If c Is Nothing OrElse c.Direction <> "out" Then
            Respond(req, 481, "Call/Transaction Does Not Exist")
            Return
        End If
        Respond(req, 200, "OK", c.LocalTag)
        If c.State = Ringing Then
            Respond(c.Invite, 487, "Request Terminated", c.LocalTag)
            Note($"call {c.CallId}: cancelled by {c.Extension}")
            EndCall(c)
        End If
    End Sub

    Private Sub HandleBye(req As SipMessage)
        Dim c = FindCall(req)
        If c Is Nothing Then
            Respond(req, 481, "Call/Transaction Does Not Exist")
            Return
        End If
        Respond(req, 200, "OK")
        If c.State <> Ended Then
            Note($"call {c.CallId}: {c.Extension} hung up")
            EndCall(c)
        End If
    End Sub

    Private Sub HandleRefer(req As SipMessage)
        Dim c = FindCall(req)
        If c Is Nothing OrElse c.State <> Up Then
            Respond(req, 481, "Call/Transaction Does Not Exist")
            Return
        End If
        Respond(req, 202, "Accepted")
        Note($"call {c.CallId}: {c.Extension} transfers {c.Number} to {UriOf(req.Header("Refer-To"))}")
        ' The Refer-To target is only written to the log and is never called. After 200 ms the
        ' operator gets a NOTIFY with a 200 OK sipfrag, and 300 ms later a BYE. Under RFC 3515,
        ' the NOTIFY reports how the transferee's call to the target went.
        FinishTransfer(c)
    End Sub

    Private Async Sub FinishTransfer(c As PbxCall)
        Await Task.Delay(200)
        SyncLock _gate
            If c.State = Up Then
                Dim extra = "Event: refer" & vbCrLf & "Subscription-State: terminated;reason=noresource" & vbCrLf & "Content-Type: message/sipfrag;version=2.0"
                SendInDialog(c, "NOTIFY", extra, "SIP/2.0 200 OK" & vbCrLf)
            End If
        End SyncLock
        Flush()
        Await Task.Delay(300)
        SyncLock _gate
            If c.State = Up Then
                SendInDialog(c, "BYE", "", "")
                EndCall(c)
            End If
        End SyncLock
        Flush()
    End Sub

    Private Sub HandleResponse(resp As SipMessage)
        Dim c As PbxCall = Nothing
        If Not _calls.TryGetValue(resp.CallId, c) Then Return
        ' Provisional responses such as 180 or 183 are dropped, so SDP in them is never applied
        ' and any early media from the operator is never used. Only final responses to the current
        ' INVITE CSeq of an incoming call are processed.
        If c.Direction <> "in" OrElse resp.CSeqMethod <> "INVITE" OrElse resp.CSeqNumber <> c.InviteCSeq OrElse resp.Status < 200 Then Return
        If resp.Status < 300 Then
            c.RemoteTo = resp.Header("To")
            Dim contact = UriOf(resp.Header("Contact"))
            If contact <> "" Then c.RemoteTarget = contact
            SendAck(c, resp)
            If c.State = Ringing Then
                c.State = Up
                c.Answered = True
                c.AnsweredAt = DateTime.Now
                RemoveWaiting(c)
                ApplySdp(c, resp.Body)
                Note($"call {c.CallId}: {c.Extension} answered {c.Number}")
            ElseIf c.State = Ended AndAlso Not c.Answered AndAlso Not c.LateByeSent Then
                c.LateByeSent = True
                SendInDialog(c, "BYE", "", "")
            End If
        Else
            SendAck(c, resp)
            If c.State = Ringing Then
                Note($"call {c.CallId}: {c.Extension} refused {c.Number} ({resp.Status})")
                AddMissed(c)
                EndCall(c)
            End If
        End If
    End Sub

    ' Ring timeout (hangup = False) or the outside caller giving up / hanging up (hangup = True).
    Private Async Sub RingTimer(c As PbxCall, seconds As Integer, hangup As Boolean)
        Await Task.Delay(seconds * 1000)
        SyncLock _gate
            If c.State = Ringing Then
                Note($"call {c.CallId}: " & If(hangup, $"{c.Number} hung up while ringing", $"no answer in {seconds} s"))
                Send(BuildRequest("CANCEL", c.InviteRuri, c.InviteBranch, c.LocalFrom, c.InviteTo, c.CallId, c.InviteCSeq, "", ""), c.SipEp, c.CallId)
                AddMissed(c)
                EndCall(c)
            ElseIf c.State = Up AndAlso hangup Then
                Note($"call {c.CallId}: {c.Number} hangs up")
                SendInDialog(c, "BYE", "", "")
                EndCall(c)
            End If
        End SyncLock
        Flush()
    End Sub

    ' ---------------- call bookkeeping ----------------

    Private Function NewCall(callId As String, ext As String, direction As String, number As String, name As String) As PbxCall
        _counter += 1
        Dim c As New PbxCall With {
            .CallId = callId, .Extension = ext, .Direction = direction, .Number = number, .Name = name,
            .StartedAt = DateTime.Now,
            .Channel = $"PJSIP/{ext}-{_counter:x8}",
            .UniqueId = $"{DateTimeOffset.UtcNow.ToUnixTimeSeconds()}.{_counter}",
            .Ssrc = Random.Shared.Next(), .SdpId = Random.Shared.Next(), .Seq = Random.Shared.Next(65536)}
        c.Rtp = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        c.RtpPort = CType(c.Rtp.Client.LocalEndPoint, IPEndPoint).Port
        _calls(callId) = c
        RtpReceiveLoop(c, c.Rtp)
        Return c
    End Function

    Private Function FindCall(req As SipMessage) As PbxCall
        Dim c As PbxCall = Nothing
        _calls.TryGetValue(req.CallId, c)
        Return c
    End Function

    Private Sub RemoveWaiting(c As PbxCall)
        If c.Waiting IsNot Nothing AndAlso _waiting.Remove(c.Waiting) Then
            Dim count = _waiting.Count
            _events.Enqueue(Sub() RaiseQueueChanged(count))
        End If
    End Sub

    Private Sub AddMissed(c As PbxCall)
        Dim m As New MissedCall With {.Number = c.Number, .Name = c.Name, .WaitSeconds = CInt((DateTime.Now - c.StartedAt).TotalSeconds), .At = DateTime.Now}
        _missed.Add(m)
        Note($"missed call from {m.Number} ({m.Name}) for {c.Extension}, waited {m.WaitSeconds} s")
    End Sub

    Private Sub EndCall(c As PbxCall)
        If c.State = Ended Then Return
        c.State = Ended
        c.Sending = False
        RemoveWaiting(c)
        Try
            c.Rtp.Close()
        Catch
        End Try
        Dim rec As New CallRecord With {
            .Extension = c.Extension, .Direction = c.Direction, .Number = c.Number, .Answered = c.Answered,
            .StartedAt = c.StartedAt, .Channel = c.Channel, .UniqueId = c.UniqueId,
            .TalkSeconds = If(c.Answered, CInt((DateTime.Now - c.AnsweredAt).TotalSeconds), 0)}
        _records.Add(rec)
        Note($"call {c.CallId} ended: ext={rec.Extension} dir={rec.Direction} number={rec.Number} answered={rec.Answered} talk={rec.TalkSeconds}s channel={rec.Channel} uniqueid={rec.UniqueId} rtp in={c.RtpIn} out={c.RtpOut}")
        _events.Enqueue(Sub() RaiseCallEnded(rec))
    End Sub

    ' ---------------- building and sending SIP ----------------

    Private Sub Respond(req As SipMessage, code As Integer, reason As String, Optional toTag As String = Nothing, Optional extra As String = "", Optional body As String = "")
        Dim sb As New StringBuilder()
        sb.Append($"SIP/2.0 {code} {reason}").Append(vbCrLf)
        For Each v In req.AllHeaders("Via")
            sb.Append("Via: ").Append(v).Append(vbCrLf)
        Next
        sb.Append("From: ").Append(req.Header("From")).Append(vbCrLf)
        Dim toH = req.Header("To")
        If Not String.IsNullOrEmpty(toTag) AndAlso TagOf(toH) = "" Then toH &= ";tag=" & toTag
        sb.Append("To: ").Append(toH).Append(vbCrLf)
        sb.Append("Call-ID: ").Append(req.CallId).Append(vbCrLf)
        sb.Append("CSeq: ").Append(req.Header("CSeq")).Append(vbCrLf)
        If extra <> "" Then sb.Append(extra).Append(vbCrLf)
        sb.Append("Server: OmniPBX").Append(vbCrLf)
        sb.Append("Content-Length: ").Append(Encoding.UTF8.GetByteCount(body)).Append(vbCrLf).Append(vbCrLf).Append(body)
        Send(sb.ToString(), req.Source, req.CallId)
    End Sub

    Private Function BuildRequest(method As String, ruri As String, branch As String, fromH As String, toH As String, callId As String, cseq As Integer, extra As String, body As String) As String
        Dim sb As New StringBuilder()
        sb.Append($"{method} {ruri} SIP/2.0").Append(vbCrLf)
        sb.Append($"Via: SIP/2.0/UDP 127.0.0.1:{_port};branch={branch};rport").Append(vbCrLf)
        sb.Append("Max-Forwards: 70").Append(vbCrLf)
        sb.Append("From: ").Append(fromH).Append(vbCrLf)
        sb.Append("To: ").Append(toH).Append(vbCrLf)
        sb.Append("Call-ID: ").Append(callId).Append(vbCrLf)
        sb.Append($"CSeq: {cseq} {method}").Append(vbCrLf)
        If method = "INVITE" Then sb.Append($"Contact: <sip:pbx@127.0.0.1:{_port}>").Append(vbCrLf)
        If extra <> "" Then sb.Append(extra).Append(vbCrLf)
        sb.Append("User-Agent: OmniPBX").Append(vbCrLf)
        sb.Append("Content-Length: ").Append(Encoding.UTF8.GetByteCount(body)).Append(vbCrLf).Append(vbCrLf).Append(body)
        Return sb.ToString()
    End Function

    Private Sub SendAck(c As PbxCall, resp As SipMessage)
        Dim failed = resp.Status >= 300
        Dim branch = If(failed, c.InviteBranch, NewBranch())
        Dim ruri = If(failed, c.InviteRuri, c.RemoteTarget)
        Send(BuildRequest("ACK", ruri, branch, c.LocalFrom, resp.Header("To"), c.CallId, c.InviteCSeq, "", ""), c.SipEp, c.CallId)
    End Sub

    Private Sub SendInDialog(c As PbxCall, method As String, extra As String, body As String)
        c.LocalCSeq += 1
        Send(BuildRequest(method, c.RemoteTarget, NewBranch(), c.LocalFrom, c.RemoteTo, c.CallId, c.LocalCSeq, extra, body), c.SipEp, c.CallId)
    End Sub

    Private Sub Send(text As String, ep As IPEndPoint, callId As String)
        Dim data = Encoding.UTF8.GetBytes(text)
        Try
            _sock.Send(data, data.Length, ep)
        Catch ex As Exception
            Note($"send to {ep} failed: {ex.Message}")
        End Try
        Note($">> {text.Substring(0, text.IndexOf(vbCr))} | {callId} -> {ep}")
    End Sub

    ' ---------------- SIP text helpers ----------------

    Private Shared Function UriOf(value As String) As String
        If value Is Nothing Then Return ""
        Dim lt = value.IndexOf("<"c)
        If lt >= 0 Then
            Dim gt = value.IndexOf(">"c, lt)
            Return If(gt > lt, value.Substring(lt + 1, gt - lt - 1).Trim(), "")
        End If
        Dim semi = value.IndexOf(";"c)
        Return If(semi >= 0, value.Substring(0, semi), value).Trim()
    End Function

    Private Shared Function UserOf(uri As String) As String
        Dim s = uri
        Dim colon = s.IndexOf(":"c)
        If s.StartsWith("sip", StringComparison.OrdinalIgnoreCase) AndAlso colon > 0 Then s = s.Substring(colon + 1)
        Dim at = s.IndexOf("@"c)
        If at < 0 Then Return ""
        s = s.Substring(0, at)
        Dim cut = s.IndexOfAny({";"c, ":"c})
        Return If(cut >= 0, s.Substring(0, cut), s)
    End Function

    Private Shared Function TagOf(value As String) As String
        Dim gt = value.LastIndexOf(">"c)
        Return Param(If(gt >= 0, value.Substring(gt), value), "tag")
    End Function

    Private Shared Function Param(value As String, name As String) As String
        Dim m = Regex.Match(value, ";\s*" & name & "\s*=\s*""?([^;,>""\s]*)", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Shared Function DigestParams(value As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(value, "(\w+)\s*=\s*(?:""([^""]*)""|([^\s,]+))")
            d(m.Groups(1).Value) = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
        Next
        Return d
    End Function

    Private Shared Function DigestValue(d As Dictionary(Of String, String), key As String) As String
        Dim v As String = Nothing
        Return If(d.TryGetValue(key, v), v, "")
    End Function

    Private Shared Function DigestResponse(user As String, password As String, p As Dictionary(Of String, String), method As String) As String
        Dim ha1 = Md5Hex($"{user}:{Realm}:{password}")
        Dim ha2 = Md5Hex($"{method}:{DigestValue(p, "uri")}")
        Dim qop = DigestValue(p, "qop")
        If qop <> "" Then Return Md5Hex($"{ha1}:{DigestValue(p, "nonce")}:{DigestValue(p, "nc")}:{DigestValue(p, "cnonce")}:{qop}:{ha2}")
        Return Md5Hex($"{ha1}:{DigestValue(p, "nonce")}:{ha2}")
    End Function

    Private Shared Function Md5Hex(s As String) As String
        Return Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(s))).ToLowerInvariant()
    End Function

    Private Shared Function NewId() As String
        Return Convert.ToHexString(RandomNumberGenerator.GetBytes(8)).ToLowerInvariant()
    End Function

    Private Shared Function NewTag() As String
        Return NewId()
    End Function

    Private Shared Function NewBranch() As String
        Return "z9hG4bK" & NewId()
    End Function

    ' ---------------- SDP and RTP ----------------

    Private Shared Function Mirror(direction As String) As String
        Select Case direction
            Case "sendonly" : Return "recvonly"
            Case "recvonly" : Return "sendonly"
            Case "inactive" : Return "inactive"
            Case Else : Return "sendrecv"
        End Select
    End Function

    Private Shared Function Sdp(c As PbxCall, direction As String) As String
        c.SdpVersion += 1
        Return String.Join(vbCrLf, {
            "v=0",
            $"o=pbx {c.SdpId} {c.SdpVersion} IN IP4 127.0.0.1",
            "s=OmniPBX",
            "c=IN IP4 127.0.0.1",
            "t=0 0",
            $"m=audio {c.RtpPort} RTP/AVP 8 101",
            "a=rtpmap:8 PCMA/8000",
            "a=rtpmap:101 telephone-event/8000",
            "a=fmtp:101 0-16",
            "a=ptime:20",
            "a=" & direction}) & vbCrLf
    End Function

    Private Sub ApplySdp(c As PbxCall, body As String)
        If String.IsNullOrWhiteSpace(body) Then Return
        Dim addr = ""
        Dim port = 0
        Dim dir = "sendrecv"
        For Each raw In body.Replace(vbCr, "").Split(ControlChars.Lf)
            Dim l = raw.Trim()
            If l.StartsWith("c=") Then
                addr = l.Split(" "c).Last()
            ElseIf l.StartsWith("m=audio ") Then
                Integer.TryParse(l.Split(" "c)(1), port)
            ElseIf l.StartsWith("a=rtpmap:") AndAlso l.IndexOf("telephone-event", StringComparison.OrdinalIgnoreCase) > 0 Then
                Integer.TryParse(l.Substring(9, l.IndexOf(" "c) - 9), c.DtmfPt)
            ElseIf l = "a=sendonly" OrElse l = "a=recvonly" OrElse l = "a=inactive" OrElse l = "a=sendrecv" Then
                dir = l.Substring(2)
            End If
        Next
        If port = 0 Then dir = "inactive"
        Dim ip As IPAddress = Nothing
        If Not IPAddress.TryParse(addr, ip) OrElse ip.Equals(IPAddress.Any) Then ip = c.SipEp.Address
        If port > 0 Then c.RemoteRtp = New IPEndPoint(ip, port)
        c.RemoteDir = dir
        c.Sending = (dir = "sendrecv" OrElse dir = "recvonly")
    End Sub

    ' One 20 ms PCMA frame of a 400 Hz tone (exactly 8 periods, so it loops seamlessly).
    Private Shared Function MakeTone() As Byte()
        Dim frame(159) As Byte
        For i = 0 To 159
            frame(i) = LinearToAlaw(CInt(6000 * Math.Sin(2 * Math.PI * 400 * i / 8000)))
        Next
        Return frame
    End Function

    ' G.711 A-law encoder (ITU-T G.711 segment table).
    Private Shared Function LinearToAlaw(pcm As Integer) As Byte
        Dim mask As Integer
        Dim v = pcm >> 3
        If v >= 0 Then
            mask = &HD5
        Else
            mask = &H55
            v = -v - 1
        End If
        Dim segEnds = {&H1F, &H3F, &H7F, &HFF, &H1FF, &H3FF, &H7FF, &HFFF}
        Dim seg = 0
        While seg < 8 AndAlso v > segEnds(seg)
            seg += 1
        End While
        If seg >= 8 Then Return CByte(&H7F Xor mask)
        Dim a = seg << 4
        a = a Or (If(seg < 2, v >> 1, v >> seg) And &HF)
        Return CByte(a Xor mask)
    End Function

    ''' <summary>
    ''' Each 20 ms tick, every call that is up, sending and has a remote RTP address gets the same
    ''' 400 Hz PCMA frame. Received audio is only counted and scanned for DTMF, never bridged to
    ''' another party as a PBX would do.
    ''' </summary>
    Private Sub MediaLoop()
        Dim sw = Stopwatch.StartNew()
        Dim nextTick As Long = 0
        Do
            nextTick += 20
            Dim wait = nextTick - sw.ElapsedMilliseconds
            If wait > 0 Then Thread.Sleep(CInt(wait))
            If wait < -200 Then nextTick = sw.ElapsedMilliseconds
            Dim active As New List(Of PbxCall)
            SyncLock _gate
                For Each c In _calls.Values
                    If c.State = Up AndAlso c.Sending AndAlso c.RemoteRtp IsNot Nothing Then active.Add(c)
                Next
            End SyncLock
            For Each c In active
                SendRtp(c)
            Next
        Loop
    End Sub

    Private Shared Sub SendRtp(c As PbxCall)
        Dim p(12 + Tone.Length - 1) As Byte
        p(0) = &H80
        p(1) = CByte(If(c.RtpOut = 0, &H80, 0) Or 8)
        p(2) = CByte((c.Seq >> 8) And &HFF)
        p(3) = CByte(c.Seq And &HFF)
        For i = 0 To 3
            p(4 + i) = CByte((c.Ts >> (24 - 8 * i)) And &HFF)
            p(8 + i) = CByte((c.Ssrc >> (24 - 8 * i)) And &HFF)
        Next
        Buffer.BlockCopy(Tone, 0, p, 12, Tone.Length)
        c.Seq = (c.Seq + 1) And &HFFFF
        c.Ts = (c.Ts + 160) And &HFFFFFFFFL
        Try
            c.Rtp.Send(p, p.Length, c.RemoteRtp)
            c.RtpOut += 1
        Catch
        End Try
    End Sub

    Private Async Sub RtpReceiveLoop(c As PbxCall, sock As UdpClient)
        Do
            Dim r As UdpReceiveResult
            Try
                r = Await sock.ReceiveAsync()
            Catch ex As ObjectDisposedException
                Exit Do
            Catch ex As SocketException
                If c.State = Ended Then Exit Do
                Continue Do
            End Try
            Dim d = r.Buffer
            If d.Length < 12 OrElse (CInt(d(0)) >> 6) <> 2 Then Continue Do
            c.RtpIn += 1
            If c.RemoteRtp Is Nothing OrElse Not c.RemoteRtp.Equals(r.RemoteEndPoint) Then c.RemoteRtp = r.RemoteEndPoint
            If c.RtpIn = 1 Then
                Note($"call {c.CallId}: first RTP from {r.RemoteEndPoint} (PT {CInt(d(1)) And &H7F})")
                Flush()
            End If
            If (CInt(d(1)) And &H7F) <> c.DtmfPt Then Continue Do
            Dim off = 12 + (CInt(d(0)) And &HF) * 4
            If (CInt(d(0)) And &H10) <> 0 AndAlso d.Length >= off + 4 Then off += 4 + ((CInt(d(off + 2)) << 8) Or CInt(d(off + 3))) * 4
            If d.Length < off + 4 OrElse (CInt(d(off + 1)) And &H80) = 0 Then Continue Do
            Dim ts = (CLng(d(4)) << 24) Or (CLng(d(5)) << 16) Or (CLng(d(6)) << 8) Or CLng(d(7))
            If ts = c.LastDtmfTs Then Continue Do
            c.LastDtmfTs = ts
            Dim ev = CInt(d(off))
            Dim digit = If(ev <= 9, ev.ToString(), If(ev = 10, "*", If(ev = 11, "#", If(ev <= 15, ChrW(AscW("A"c) + ev - 12).ToString(), "event " & ev))))
            Note($"call {c.CallId}: DTMF {digit} from {c.Extension}")
            Flush()
        Loop
    End Sub

    ' ---------------- events ----------------

    Private Sub Note(line As String)
        _events.Enqueue(Sub() RaiseLog(line))
    End Sub

    ' Raises queued events outside the state lock, in order.
    Private Sub Flush()
        SyncLock _eventGate
            Dim a As Action = Nothing
            While _events.TryDequeue(a)
                Try
                    a()
                Catch ex As Exception
                    Console.Error.WriteLine("SipPbx event handler failed: " & ex.Message)
                End Try
            End While
        End SyncLock
    End Sub

    Private Sub RaiseLog(line As String)
        RaiseEvent Log(line)
    End Sub

    Private Sub RaiseQueueChanged(count As Integer)
        RaiseEvent QueueChanged(count)
    End Sub

    Private Sub RaiseCallEnded(rec As CallRecord)
        RaiseEvent CallEnded(rec)
    End Sub
End Class
