' Stand-in for FlacBox (FlacBox NuGet package): FlacWriter writes a valid FLAC stream - "fLaC",
' STREAMINFO, then one fixed-blocksize frame per WriteSamples call with verbatim subframes, CRC-8
' header and CRC-16 frame checks. At EndStream the total sample count, frame sizes and the MD5 of
' the audio are patched into STREAMINFO when the stream can seek.
Imports System.IO
Imports System.Security.Cryptography

Namespace FlacBox

    Public Class FlacStreaminfo
        Public Property MinBlockSize As Integer
        Public Property MaxBlockSize As Integer
        Public Property MinFrameSize As Integer
        Public Property MaxFrameSize As Integer
        Public Property SampleRate As Integer
        Public Property ChannelsCount As Integer
        Public Property BitsPerSample As Integer
        Public Property TotalSampleCount As Long
    End Class

    Public Class FlacWriter
        Private ReadOnly _stream As Stream
        Private _info As FlacStreaminfo
        Private _streamInfoOffset As Long = -1
        Private _frameNumber As Long
        Private _totalSamples As Long
        Private _minFrame As Integer = Integer.MaxValue
        Private _maxFrame As Integer
        Private _md5 As MD5
        Private _ended As Boolean

        Public Sub New(stream As Stream)
            _stream = stream
        End Sub

        Public Sub StartStream(streaminfo As FlacStreaminfo)
            _info = streaminfo
            _md5 = MD5.Create()
            _stream.Write(New Byte() {AscW("f"c), AscW("L"c), AscW("a"c), AscW("C"c)}, 0, 4)
            _stream.Write(New Byte() {&H80, 0, 0, 34}, 0, 4) ' last metadata block, STREAMINFO, 34 bytes
            If _stream.CanSeek Then _streamInfoOffset = _stream.Position
            Dim md5Unknown(15) As Byte
            _stream.Write(BuildStreamInfo(streaminfo.MinFrameSize, streaminfo.MaxFrameSize, streaminfo.TotalSampleCount, md5Unknown), 0, 34)
        End Sub

        ' One frame: samples are interleaved, one block per call.
        Public Sub WriteSamples(samples As Integer())
            Dim channels = _info.ChannelsCount
            Dim bps = _info.BitsPerSample
            Dim blockSize = samples.Length \ channels
            If blockSize = 0 Then Return
            Dim bits As New BitWriter()
            bits.Write(&H3FFE, 14) ' sync
            bits.Write(0, 1)
            bits.Write(0, 1) ' fixed blocksize
            bits.Write(If(blockSize <= 256, 6, 7), 4)
            bits.Write(SampleRateCode(_info.SampleRate), 4)
            bits.Write(channels - 1, 4)
            bits.Write(SampleSizeCode(bps), 3)
            bits.Write(0, 1)
            For Each b In Utf8Number(_frameNumber)
                bits.Write(b, 8)
            Next
            If blockSize <= 256 Then bits.Write(blockSize - 1, 8) Else bits.Write(blockSize - 1, 16)
            bits.Write(Crc8(bits.ToArray()), 8)
            For ch = 0 To channels - 1
                bits.Write(&H2, 8) ' verbatim subframe, no wasted bits
                For i = 0 To blockSize - 1
                    bits.Write(samples(i * channels + ch), bps)
                Next
            Next
            bits.AlignToByte()
            Dim frame = bits.ToArray()
            Dim crc = Crc16(frame)
            _stream.Write(frame, 0, frame.Length)
            _stream.WriteByte(CByte(crc >> 8))
            _stream.WriteByte(CByte(crc And &HFF))

            _frameNumber += 1
            _totalSamples += blockSize
            _minFrame = Math.Min(_minFrame, frame.Length + 2)
            _maxFrame = Math.Max(_maxFrame, frame.Length + 2)
            Dim bytesPerSample = (bps + 7) \ 8
            Dim raw(samples.Length * bytesPerSample - 1) As Byte
            For i = 0 To blockSize * channels - 1
                For k = 0 To bytesPerSample - 1
                    raw(i * bytesPerSample + k) = CByte((samples(i) >> (8 * k)) And &HFF)
                Next
            Next
            _md5.TransformBlock(raw, 0, raw.Length, Nothing, 0)
        End Sub

        Public Sub EndStream()
            If _ended OrElse _info Is Nothing Then Return
            _ended = True
            _md5.TransformFinalBlock(New Byte() {}, 0, 0)
            _stream.Flush()
            If _streamInfoOffset >= 0 AndAlso _stream.CanSeek Then
                Dim endPosition = _stream.Position
                _stream.Position = _streamInfoOffset
                Dim minFrame = If(_frameNumber = 0, 0, _minFrame)
                _stream.Write(BuildStreamInfo(minFrame, _maxFrame, _totalSamples, _md5.Hash), 0, 34)
                _stream.Position = endPosition
                _stream.Flush()
            End If
        End Sub

        Public Sub Close()
            EndStream()
            _stream.Close()
        End Sub

        Private Function BuildStreamInfo(minFrame As Integer, maxFrame As Integer, totalSamples As Long, md5 As Byte()) As Byte()
            Dim bits As New BitWriter()
            bits.Write(_info.MinBlockSize, 16)
            bits.Write(_info.MaxBlockSize, 16)
            bits.Write(minFrame, 24)
            bits.Write(maxFrame, 24)
            bits.Write(_info.SampleRate, 20)
            bits.Write(_info.ChannelsCount - 1, 3)
            bits.Write(_info.BitsPerSample - 1, 5)
            bits.Write(totalSamples >> 32, 4)
            bits.Write(totalSamples And &HFFFFFFFFL, 32)
            For Each b In md5
                bits.Write(b, 8)
            Next
            Return bits.ToArray()
        End Function

        Private Shared Function SampleRateCode(rate As Integer) As Integer
            Select Case rate
                Case 8000 : Return 4
                Case 16000 : Return 5
                Case 22050 : Return 6
                Case 24000 : Return 7
                Case 32000 : Return 8
                Case 44100 : Return 9
                Case 48000 : Return 10
                Case 96000 : Return 11
                Case Else : Return 0 ' from STREAMINFO
            End Select
        End Function

        Private Shared Function SampleSizeCode(bps As Integer) As Integer
            Select Case bps
                Case 8 : Return 1
                Case 12 : Return 2
                Case 16 : Return 4
                Case 20 : Return 5
                Case 24 : Return 6
                Case Else : Return 0 ' from STREAMINFO
            End Select
        End Function

        ' The frame number in FLAC's UTF-8-like coding.
        Private Shared Function Utf8Number(value As Long) As List(Of Integer)
            Dim result As New List(Of Integer)
            If value < &H80 Then
                result.Add(CInt(value))
                Return result
            End If
            Dim count = 2
            While value >= (1L << (5 * count + 1))
                count += 1
            End While
            Dim lead = (&HFF00 >> count) And &HFF
            result.Add(CInt(lead Or (value >> (6 * (count - 1)))))
            For i = count - 2 To 0 Step -1
                result.Add(CInt(&H80 Or ((value >> (6 * i)) And &H3F)))
            Next
            Return result
        End Function

        Private Shared Function Crc8(data As Byte()) As Integer
            Dim crc = 0
            For Each b In data
                crc = crc Xor b
                For i = 1 To 8
                    crc = If((crc And &H80) <> 0, ((crc << 1) Xor &H7) And &HFF, (crc << 1) And &HFF)
                Next
            Next
            Return crc
        End Function

        Private Shared Function Crc16(data As Byte()) As Integer
            Dim crc = 0
            For Each b In data
                crc = crc Xor (CInt(b) << 8)
                For i = 1 To 8
                    crc = If((crc And &H8000) <> 0, ((crc << 1) Xor &H8005) And &HFFFF, (crc << 1) And &HFFFF)
                Next
            Next
            Return crc
        End Function

        ' Big-endian bit packer.
        Private Class BitWriter
            Private ReadOnly _bytes As New List(Of Byte)
            Private _current As Integer
            Private _bitCount As Integer

            Public Sub Write(value As Long, bits As Integer)
                For i = bits - 1 To 0 Step -1
                    _current = (_current << 1) Or CInt((value >> i) And 1L)
                    _bitCount += 1
                    If _bitCount = 8 Then
                        _bytes.Add(CByte(_current))
                        _current = 0
                        _bitCount = 0
                    End If
                Next
            End Sub

            Public Sub AlignToByte()
                If _bitCount > 0 Then Write(0, 8 - _bitCount)
            End Sub

            Public Function ToArray() As Byte()
                Return _bytes.ToArray()
            End Function
        End Class
    End Class

End Namespace
