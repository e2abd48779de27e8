' Stand-in for SIPSorcery.Media (SIPSorcery NuGet package): VoIPMediaSession (one RTP/UDP socket
' bound in the constructor, SDP offer/answer, 20 ms G.711 frames both ways, RFC 4733 DTMF),
' its config, the media end point pair and the G.711 A-law/u-law AudioEncoder.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports SIPSorcery.Net
Imports SIPSorcery.Sys
Imports SIPSorceryMedia.Abstractions

Namespace SIPSorcery.Media

    Public Class MediaEndPoints
        Public Property AudioSource As IAudioSource
        Public Property AudioSink As IAudioSink
    End Class

    Public Class VoIPMediaSessionConfig
        Public Property MediaEndPoint As MediaEndPoints
        Public Property BindAddress As IPAddress
        Public Property RtpPortRange As PortRange
    End Class

    ' G.711 (ITU-T) A-law and u-law, 8 kHz.
    Public Class AudioEncoder
        Implements IDisposable

        Private Shared ReadOnly PCMA As New AudioFormat(AudioCodecsEnum.PCMA, 8, 8000, 8000)
        Private Shared ReadOnly PCMU As New AudioFormat(AudioCodecsEnum.PCMU, 0, 8000, 8000)

        ''' <summary>
        ''' Both arguments are ignored in this stub. SIPSorcery's AudioEncoder adds linear PCM
        ''' formats when includeLinearFormats is set and Opus when includeOpus is set.
        ''' </summary>
        Public Sub New(Optional includeLinearFormats As Boolean = False, Optional includeOpus As Boolean = False)
        End Sub

        Public ReadOnly Property SupportedFormats As List(Of AudioFormat)
            Get
                ' Only PCMA and PCMU are listed here, and any other codec throws in EncodeAudio
                ' and DecodeAudio. SIPSorcery's encoder also supports further codecs, G.722 among
                ' them.
                Return New List(Of AudioFormat) From {PCMA, PCMU}
            End Get
        End Property

        Public Function EncodeAudio(pcm As Short(), format As AudioFormat) As Byte()
            Dim result(pcm.Length - 1) As Byte
            Select Case format.Codec
                Case AudioCodecsEnum.PCMA
                    For i = 0 To pcm.Length - 1
                        result(i) = LinearToALaw(pcm(i))
                    Next
                Case AudioCodecsEnum.PCMU
                    For i = 0 To pcm.Length - 1
                        result(i) = LinearToMuLaw(pcm(i))
                    Next
                Case Else
                    Throw New NotSupportedException($"Audio codec {format.Codec} is not supported.")
            End Select
            Return result
        End Function

        Public Function DecodeAudio(encodedSample As Byte(), format As AudioFormat) As Short()
            Dim result(encodedSample.Length - 1) As Short
            Select Case format.Codec
                Case AudioCodecsEnum.PCMA
                    For i = 0 To encodedSample.Length - 1
                        result(i) = ALawToLinear(encodedSample(i))
                    Next
                Case AudioCodecsEnum.PCMU
                    For i = 0 To encodedSample.Length - 1
                        result(i) = MuLawToLinear(encodedSample(i))
                    Next
                Case Else
                    Throw New NotSupportedException($"Audio codec {format.Codec} is not supported.")
            End Select
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared ReadOnly ALawSegmentEnd As Integer() = {&H1F, &H3F, &H7F, &HFF, &H1FF, &H3FF, &H7FF, &HFFF}
        Private Shared ReadOnly MuLawSegmentEnd As Integer() = {&H3F, &H7F, &HFF, &H1FF, &H3FF, &H7FF, &HFFF, &H1FFF}

        Private Shared Function Segment(value As Integer, ends As Integer()) As Integer
            For i = 0 To ends.Length - 1
                If value <= ends(i) Then Return i
            Next
            Return ends.Length
        End Function

        Friend Shared Function LinearToALaw(sample As Short) As Byte
            Dim pcm As Integer = sample >> 3
            Dim mask As Integer
            If pcm >= 0 Then
                mask = &HD5
            Else
                mask = &H55
                pcm = -pcm - 1
            End If
            Dim seg = Segment(pcm, ALawSegmentEnd)
            If seg >= 8 Then Return CByte(&H7F Xor mask)
            Dim aval = seg << 4
            aval = aval Or (If(seg < 2, pcm >> 1, pcm >> seg) And &HF)
            Return CByte(aval Xor mask)
        End Function

        Friend Shared Function ALawToLinear(value As Byte) As Short
            Dim a = value Xor &H55
            Dim t = (a And &HF) << 4
            Dim seg = (a And &H70) >> 4
            Select Case seg
                Case 0 : t += 8
                Case 1 : t += &H108
                Case Else
                    t += &H108
                    t <<= seg - 1
            End Select
            Return CShort(If((a And &H80) <> 0, t, -t))
        End Function

        Friend Shared Function LinearToMuLaw(sample As Short) As Byte
            Const Bias As Integer = &H84
            Const Clip As Integer = 8159
            Dim pcm As Integer = sample >> 2
            Dim mask As Integer
            If pcm < 0 Then
                pcm = -pcm
                mask = &H7F
            Else
                mask = &HFF
            End If
            If pcm > Clip Then pcm = Clip
            pcm += Bias >> 2
            Dim seg = Segment(pcm, MuLawSegmentEnd)
            If seg >= 8 Then Return CByte(&H7F Xor mask)
            Dim uval = (seg << 4) Or ((pcm >> (seg + 1)) And &HF)
            Return CByte(uval Xor mask)
        End Function

        Friend Shared Function MuLawToLinear(value As Byte) As Short
            Const Bias As Integer = &H84
            Dim u = (Not value) And &HFF
            Dim t = ((u And &HF) << 3) + Bias
            t <<= (u And &H70) >> 4
            Return CShort(If((u And &H80) <> 0, Bias - t, t - Bias))
        End Function
    End Class

    Public Class VoIPMediaSession
        Implements IDisposable

        Private Const DtmfPayloadType As Integer = 101
        Private ReadOnly _socket As Socket
        Private ReadOnly _port As Integer
        Private ReadOnly _source As IAudioSource
        Private ReadOnly _sink As IAudioSink
        Private ReadOnly _formats As List(Of AudioFormat)
        Private ReadOnly _lock As New Object()
        Private _format As AudioFormat
        Private _hasFormat As Boolean
        Private _remoteDtmfPayloadType As Integer = DtmfPayloadType
        Private _remoteRtp As IPEndPoint
        Private _remoteSends As Boolean = True
        Private _remoteReceives As Boolean = True
        Private _sessionVersion As Integer
        Private ReadOnly _sessionId As Integer = New Random().Next(1, Integer.MaxValue)
        Private ReadOnly _ssrc As UInteger = CUInt(New Random().Next()) Or 1UI
        Private _sequence As Integer = New Random().Next(0, 30000)
        Private _timestamp As UInteger = CUInt(New Random().Next())
        Private _firstPacket As Boolean = True
        Private _started As Boolean
        Private _closed As Boolean
        Private _onHold As Boolean
        ' Reorder buffer (AudioStream.AddBuffer).
        Private ReadOnly _held As New SortedList(Of Integer, Tuple(Of RTPPacket, DateTime))
        Private _nextSequence As Integer = -1
        Private _heldSsrc As UInteger

        Public Property AcceptRtpFromAny As Boolean
        Public ReadOnly Property AudioStream As New AudioStream()

        Public Event OnAudioFrameReceived As Action(Of EncodedAudioFrame)
        Public Event OnRtpPacketReceived As Action(Of IPEndPoint, SDPMediaTypesEnum, RTPPacket)

        Public Sub New(config As VoIPMediaSessionConfig)
            If config Is Nothing Then Throw New ArgumentNullException(NameOf(config))
            _source = config.MediaEndPoint?.AudioSource
            _sink = config.MediaEndPoint?.AudioSink
            _formats = If(_source IsNot Nothing, _source.GetAudioSourceFormats(), New AudioEncoder().SupportedFormats)
            _socket = BindRtpSocket(If(config.BindAddress, IPAddress.Any), config.RtpPortRange)
            _port = DirectCast(_socket.LocalEndPoint, IPEndPoint).Port
            Dim t As New Thread(Sub() UdpReceiver.Run(_socket, 2048, Function() _closed, "RTP packet", AddressOf OnDatagram)) With {.IsBackground = True, .Name = "RTP " & _port}
            t.Start()
        End Sub

        ''' <summary>
        ''' Binds a single RTP socket, and this stub sends and receives no RTCP. SIPSorcery's RTP
        ''' session also runs RTCP for its media streams.
        ''' </summary>
        Private Shared Function BindRtpSocket(address As IPAddress, range As PortRange) As Socket
            Dim lastError As Exception = Nothing
            For attempt = 1 To If(range Is Nothing, 1, 20)
                Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                Try
                    s.Bind(New IPEndPoint(address, If(range Is Nothing, 0, range.GetNextPort())))
                    Return s
                Catch ex As SocketException
                    s.Close()
                    lastError = ex
                End Try
            Next
            Throw New ApplicationException("Failed to create and bind RTP socket.", lastError)
        End Function

        ' ---------------- SDP ----------------

        Friend Function CreateOffer(localIp As IPAddress, direction As String) As String
            Dim offered = If(_hasFormat, New List(Of AudioFormat) From {_format}, _formats)
            Return BuildSdp(localIp, offered, True, direction)
        End Function

        Friend Function CreateAnswer(localIp As IPAddress) As String
            If Not _hasFormat Then Throw New ApplicationException("No compatible audio format was offered.")
            Dim direction = If(_remoteSends AndAlso _remoteReceives, "sendrecv",
                            If(_remoteSends, "recvonly", If(_remoteReceives, "sendonly", "inactive")))
            Return BuildSdp(localIp, New List(Of AudioFormat) From {_format}, True, direction)
        End Function

        Private Function BuildSdp(localIp As IPAddress, formats As List(Of AudioFormat), withDtmf As Boolean, direction As String) As String
            _sessionVersion += 1
            Dim pts = String.Join(" ", formats.Select(Function(f) f.FormatID.ToString()))
            Dim sb As New StringBuilder()
            sb.Append("v=0" & vbCrLf)
            sb.Append($"o=- {_sessionId} {_sessionVersion} IN IP4 {localIp}" & vbCrLf)
            sb.Append("s=-" & vbCrLf)
            sb.Append($"c=IN IP4 {localIp}" & vbCrLf)
            sb.Append("t=0 0" & vbCrLf)
            sb.Append($"m=audio {_port} RTP/AVP {pts}{If(withDtmf, " " & DtmfPayloadType, "")}" & vbCrLf)
            For Each f In formats
                sb.Append($"a=rtpmap:{f.FormatID} {f.Codec}/{f.RtpClockRate}" & vbCrLf)
            Next
            If withDtmf Then
                sb.Append($"a=rtpmap:{DtmfPayloadType} telephone-event/8000" & vbCrLf)
                sb.Append($"a=fmtp:{DtmfPayloadType} 0-16" & vbCrLf)
            End If
            sb.Append("a=ptime:20" & vbCrLf)
            sb.Append("a=" & direction & vbCrLf)
            Return sb.ToString()
        End Function

        ' Takes the remote offer or answer: RTP address, audio format, DTMF payload type, direction.
        Friend Sub SetRemoteDescription(sdp As String)
            ' In this stub an unusable remote SDP throws ApplicationException. SIPSorcery's
            ' SetRemoteDescription takes an SDP type and a parsed SDP object and returns a
            ' SetDescriptionResultEnum value to report the outcome.
            If String.IsNullOrWhiteSpace(sdp) Then Throw New ApplicationException("The remote party sent no SDP.")
            Dim sessionIp As String = Nothing, mediaIp As String = Nothing
            Dim port = -1
            Dim pts As New List(Of Integer)
            Dim names As New Dictionary(Of Integer, String)
            Dim direction = "sendrecv"
            Dim inAudio = False
            For Each raw In sdp.Replace(vbCr, "").Split(ControlChars.Lf)
                Dim line = raw.Trim()
                If line.StartsWith("m=") Then
                    inAudio = line.StartsWith("m=audio ")
                    If inAudio AndAlso port < 0 Then
                        Dim parts = line.Substring(2).Split(" "c)
                        port = Integer.Parse(parts(1))
                        For i = 3 To parts.Length - 1
                            Dim pt As Integer
                            If Integer.TryParse(parts(i), pt) Then pts.Add(pt)
                        Next
                    End If
                ElseIf line.StartsWith("c=IN IP4 ") Then
                    If port < 0 Then sessionIp = line.Substring(9).Trim() Else If inAudio Then mediaIp = line.Substring(9).Trim()
                ElseIf inAudio AndAlso line.StartsWith("a=rtpmap:") Then
                    Dim body = line.Substring(9)
                    Dim sp = body.IndexOf(" "c)
                    Dim pt As Integer
                    If sp > 0 AndAlso Integer.TryParse(body.Substring(0, sp), pt) Then names(pt) = body.Substring(sp + 1).Split("/"c)(0).Trim().ToUpperInvariant()
                ElseIf (inAudio OrElse port < 0) AndAlso (line = "a=sendonly" OrElse line = "a=recvonly" OrElse line = "a=inactive" OrElse line = "a=sendrecv") Then
                    direction = line.Substring(2)
                End If
            Next
            If port < 0 Then Throw New ApplicationException("The remote SDP has no audio stream.")

            Dim chosen As AudioFormat? = Nothing
            For Each pt In pts
                Dim name As String = Nothing
                names.TryGetValue(pt, name)
                If name = "TELEPHONE-EVENT" Then
                    _remoteDtmfPayloadType = pt
                    Continue For
                End If
                If chosen.HasValue Then Continue For
                For Each f In _formats
                    If (name Is Nothing AndAlso pt = f.FormatID) OrElse String.Equals(name, f.Codec.ToString(), StringComparison.OrdinalIgnoreCase) Then
                        chosen = New AudioFormat(f.Codec, pt, f.ClockRate, f.RtpClockRate)
                        Exit For
                    End If
                Next
            Next
            SyncLock _lock
                If Not _hasFormat Then
                    If Not chosen.HasValue Then Throw New ApplicationException("No compatible audio format in the remote SDP.")
                    _format = chosen.Value
                    _hasFormat = True
                End If
                Dim ip = IPAddress.Parse(If(mediaIp, If(sessionIp, "0.0.0.0")))
                _remoteRtp = If(port = 0 OrElse ip.Equals(IPAddress.Any), Nothing, New IPEndPoint(ip, port))
                _remoteSends = direction = "sendrecv" OrElse direction = "sendonly"
                _remoteReceives = direction = "sendrecv" OrElse direction = "recvonly"
            End SyncLock
        End Sub

        ' ---------------- media ----------------

        ' Starts the end point's source and sink with the negotiated format; frames then flow.
        Friend Async Function Start() As Task
            SyncLock _lock
                If _started OrElse _closed Then Return
                _started = True
            End SyncLock
            Try
                If _source IsNot Nothing Then
                    If _hasFormat Then _source.SetAudioSourceFormat(_format)
                    AddHandler _source.OnAudioSourceEncodedFrameReady, AddressOf SendAudioFrame
                    Await _source.StartAudio()
                End If
                If _sink IsNot Nothing Then
                    If _hasFormat Then _sink.SetAudioSinkFormat(_format)
                    Await _sink.StartAudioSink()
                End If
            Catch
                If _source IsNot Nothing Then RemoveHandler _source.OnAudioSourceEncodedFrameReady, AddressOf SendAudioFrame
                SyncLock _lock
                    _started = False
                End SyncLock
                Throw
            End Try
        End Function

        Public Sub PutOnHold()
            _onHold = True
        End Sub

        Public Sub TakeOffHold()
            _onHold = False
        End Sub

        Private Sub SendAudioFrame(frame As EncodedAudioFrame)
            If _closed OrElse _onHold OrElse frame?.EncodedAudio Is Nothing Then Return
            Dim packet As New RTPPacket()
            SyncLock _lock
                Dim remote = _remoteRtp
                If remote Is Nothing OrElse Not _remoteReceives OrElse Not _hasFormat Then Return
                packet.Header.PayloadType = _format.FormatID
                packet.Header.SequenceNumber = CUShort(_sequence And &HFFFF)
                _sequence += 1
                packet.Header.Timestamp = _timestamp
                _timestamp = CUInt((CLng(_timestamp) + frame.EncodedAudio.Length) And &HFFFFFFFFL)
                packet.Header.SyncSource = _ssrc
                packet.Header.MarkerBit = If(_firstPacket, 1, 0)
                _firstPacket = False
                packet.Payload = frame.EncodedAudio
                SendPacket(packet, remote)
            End SyncLock
        End Sub

        Private Sub SendPacket(packet As RTPPacket, remote As IPEndPoint)
            Try
                _socket.SendTo(packet.GetBytes(), remote)
            Catch
            End Try
        End Sub

        ' RFC 4733 telephone-event: events 0-9, 10 = *, 11 = #; three packets, then the end
        ' packet three times, all with the event's starting timestamp.
        ' Keys pressed in quick succession go out one event after the other, each with its own
        ' timestamp, so the far end sees every digit.
        Private ReadOnly _dtmfGate As New SemaphoreSlim(1, 1)

        Friend Async Function SendDtmfAsync(key As Byte) As Task
            If key > 15 Then Throw New ArgumentOutOfRangeException(NameOf(key))
            Await _dtmfGate.WaitAsync().ConfigureAwait(False)
            Try
                Await SendDtmfEventAsync(key).ConfigureAwait(False)
            Finally
                _dtmfGate.Release()
            End Try
        End Function

        Private Async Function SendDtmfEventAsync(key As Byte) As Task
            Dim eventTimestamp As UInteger
            SyncLock _lock
                eventTimestamp = _timestamp
                _timestamp = CUInt((CLng(_timestamp) + 4 * 160) And &HFFFFFFFFL)
            End SyncLock
            For stepIndex = 1 To 6
                Dim isEnd = stepIndex > 3
                Dim duration = If(isEnd, 4 * 160, stepIndex * 160)
                Dim packet As New RTPPacket()
                SyncLock _lock
                    Dim remote = _remoteRtp
                    If remote Is Nothing OrElse _closed Then Return
                    packet.Header.PayloadType = _remoteDtmfPayloadType
                    packet.Header.SequenceNumber = CUShort(_sequence And &HFFFF)
                    _sequence += 1
                    packet.Header.Timestamp = eventTimestamp
                    packet.Header.SyncSource = _ssrc
                    packet.Header.MarkerBit = If(stepIndex = 1, 1, 0)
                    packet.Payload = New Byte() {key, CByte(If(isEnd, &H80, 0) Or 10), CByte(duration >> 8), CByte(duration And &HFF)}
                    SendPacket(packet, remote)
                End SyncLock
                If stepIndex < 4 Then Await Task.Delay(20)
            Next
        End Function

        Private Sub OnDatagram(buffer As Byte(), count As Integer, remote As IPEndPoint)
            Dim packet = RTPPacket.Parse(buffer, count)
            If packet Is Nothing Then Return
            Dim expected = _remoteRtp
            If Not AcceptRtpFromAny AndAlso expected IsNot Nothing AndAlso Not expected.Equals(remote) Then Return
            RaiseEvent OnRtpPacketReceived(remote, SDPMediaTypesEnum.audio, packet)
            If AudioStream.UseBuffer() Then
                For Each ready In Reorder(packet)
                    DeliverAudio(ready)
                Next
            Else
                DeliverAudio(packet)
            End If
        End Sub

        ' Holds packets up to the buffer delay and releases them in sequence order.
        Private Function Reorder(packet As RTPPacket) As List(Of RTPPacket)
            Dim ready As New List(Of RTPPacket)
            Dim seq As Integer = packet.Header.SequenceNumber
            Dim offset = ((seq - _nextSequence) And &HFFFF)
            If _nextSequence < 0 OrElse packet.Header.SyncSource <> _heldSsrc OrElse (offset >= &H8000 AndAlso &H10000 - offset > 100) Then
                ' First packet, a new stream, or a sequence jump: start over from this packet.
                _held.Clear()
                _heldSsrc = packet.Header.SyncSource
                _nextSequence = seq
                offset = 0
            End If
            If offset >= &H8000 Then Return ready ' late: already played past it
            If Not _held.ContainsKey(offset) Then _held.Add(offset, Tuple.Create(packet, DateTime.UtcNow))
            Dim limit = DateTime.UtcNow - AudioStream.BufferDelay
            While _held.Count > 0 AndAlso (_held.Keys(0) = 0 OrElse _held.Values(0).Item2 <= limit)
                Dim first = _held.Values(0).Item1
                Dim shift = _held.Keys(0) + 1
                ready.Add(first)
                _held.RemoveAt(0)
                _nextSequence = (first.Header.SequenceNumber + 1) And &HFFFF
                Dim rest = _held.ToList()
                _held.Clear()
                For Each kv In rest
                    _held.Add(kv.Key - shift, kv.Value)
                Next
            End While
            Return ready
        End Function

        Private Sub DeliverAudio(packet As RTPPacket)
            Dim format As AudioFormat
            SyncLock _lock
                If packet.Header.PayloadType = _remoteDtmfPayloadType Then Return
                If _hasFormat AndAlso packet.Header.PayloadType = _format.FormatID Then
                    format = _format
                ElseIf packet.Header.PayloadType = 8 Then
                    format = New AudioFormat(AudioCodecsEnum.PCMA, 8, 8000, 8000)
                ElseIf packet.Header.PayloadType = 0 Then
                    format = New AudioFormat(AudioCodecsEnum.PCMU, 0, 8000, 8000)
                Else
                    Return
                End If
            End SyncLock
            Dim frame As New EncodedAudioFrame(format, packet.Payload, packet.Payload.Length \ 8)
            RaiseEvent OnAudioFrameReceived(frame)
            If _started AndAlso Not _closed AndAlso _sink IsNot Nothing Then _sink.GotEncodedMediaFrame(frame)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _lock
                If _closed Then Return
                _closed = True
            End SyncLock
            Try
                _socket.Close()
            Catch
            End Try
            If _started Then
                If _source IsNot Nothing Then
                    RemoveHandler _source.OnAudioSourceEncodedFrameReady, AddressOf SendAudioFrame
                    _source.CloseAudio()
                End If
                _sink?.CloseAudioSink()
            End If
        End Sub
    End Class

End Namespace
