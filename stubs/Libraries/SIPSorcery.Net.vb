' Stand-in for the RTP types of SIPSorcery.Net (SIPSorcery NuGet package): RTP header and packet
' (RFC 3550, parsed from and written to bytes), the media type enum and the audio stream's
' reorder-buffer switch.
Namespace SIPSorcery.Net

    Public Enum SDPMediaTypesEnum
        audio = 0
        video = 1
        application = 2
    End Enum

    Public Class RTPHeader
        Public Property MarkerBit As Integer
        Public Property PayloadType As Integer
        Public Property SequenceNumber As UShort
        Public Property Timestamp As UInteger
        Public Property SyncSource As UInteger
        Friend Property Length As Integer = 12
    End Class

    Public Class RTPPacket
        Public Property Header As New RTPHeader()
        Public Property Payload As Byte()

        Public Sub New()
        End Sub

        ' Parses an RTP datagram (version 2; CSRCs and header extension skipped).
        Friend Shared Function Parse(data As Byte(), count As Integer) As RTPPacket
            If count < 12 OrElse (data(0) >> 6) <> 2 Then Return Nothing
            Dim csrcCount = data(0) And &HF
            Dim offset = 12 + csrcCount * 4
            If (data(0) And &H10) <> 0 AndAlso count >= offset + 4 Then
                offset += 4 + ((CInt(data(offset + 2)) << 8) Or data(offset + 3)) * 4
            End If
            Dim payloadEnd = count
            If (data(0) And &H20) <> 0 AndAlso count > 0 Then payloadEnd -= data(count - 1)
            If offset > payloadEnd Then Return Nothing
            Dim packet As New RTPPacket()
            packet.Header.MarkerBit = data(1) >> 7
            packet.Header.PayloadType = data(1) And &H7F
            packet.Header.SequenceNumber = CUShort((CInt(data(2)) << 8) Or data(3))
            packet.Header.Timestamp = (CUInt(data(4)) << 24) Or (CUInt(data(5)) << 16) Or (CUInt(data(6)) << 8) Or data(7)
            packet.Header.SyncSource = (CUInt(data(8)) << 24) Or (CUInt(data(9)) << 16) Or (CUInt(data(10)) << 8) Or data(11)
            packet.Header.Length = offset
            Dim payload(payloadEnd - offset - 1) As Byte
            Array.Copy(data, offset, payload, 0, payload.Length)
            packet.Payload = payload
            Return packet
        End Function

        Friend Function GetBytes() As Byte()
            Dim p = If(Payload, New Byte() {})
            Dim data(12 + p.Length - 1) As Byte
            ' Unlike SIPSorcery's RTPHeader, which keeps the version, padding flag, extension flag
            ' and CSRC count as properties and writes them out, this stub fixes the first byte at
            ' version 2 with no padding, no header extension and no CSRCs.
            data(0) = &H80
            data(1) = CByte((Header.MarkerBit << 7) Or (Header.PayloadType And &H7F))
            data(2) = CByte(Header.SequenceNumber >> 8)
            data(3) = CByte(Header.SequenceNumber And &HFF)
            data(4) = CByte(Header.Timestamp >> 24)
            data(5) = CByte((Header.Timestamp >> 16) And &HFF)
            data(6) = CByte((Header.Timestamp >> 8) And &HFF)
            data(7) = CByte(Header.Timestamp And &HFF)
            data(8) = CByte(Header.SyncSource >> 24)
            data(9) = CByte((Header.SyncSource >> 16) And &HFF)
            data(10) = CByte((Header.SyncSource >> 8) And &HFF)
            data(11) = CByte(Header.SyncSource And &HFF)
            Array.Copy(p, 0, data, 12, p.Length)
            Return data
        End Function

        Public Function GetPayloadLength() As UInteger
            Return CUInt(If(Payload, New Byte() {}).Length)
        End Function
    End Class

    ' The audio stream of a media session. AddBuffer switches on a reorder buffer: incoming audio
    ' packets are held up to maxDelay and released in sequence order.
    Public Class AudioStream
        Private _bufferDelay As TimeSpan = TimeSpan.Zero

        Public Sub AddBuffer(maxDelay As TimeSpan)
            _bufferDelay = maxDelay
        End Sub

        Public Function UseBuffer() As Boolean
            Return _bufferDelay > TimeSpan.Zero
        End Function

        Friend ReadOnly Property BufferDelay As TimeSpan
            Get
                Return _bufferDelay
            End Get
        End Property
    End Class

End Namespace
