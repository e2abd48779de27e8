' Stand-in for SIPSorceryMedia.Abstractions (SIPSorceryMedia.Abstractions NuGet package): the audio
' format, codec and encoded frame types, plus the two interfaces a media session uses to reach an
' audio end point.
Namespace SIPSorceryMedia.Abstractions

    Public Enum AudioCodecsEnum
        PCMU = 0
        PCMA = 8
        G722 = 9
        Unknown = 255
    End Enum

    Public Structure AudioFormat
        Public Sub New(codec As AudioCodecsEnum, formatId As Integer, clockRate As Integer, rtpClockRate As Integer)
            Me.Codec = codec
            Me.FormatID = formatId
            Me.ClockRate = clockRate
            Me.RtpClockRate = rtpClockRate
        End Sub

        Public Property Codec As AudioCodecsEnum
        Public Property FormatID As Integer
        Public Property ClockRate As Integer
        Public Property RtpClockRate As Integer

        Public Overrides Function ToString() As String
            Return $"{Codec} {FormatID} {ClockRate}"
        End Function
    End Structure

    Public Class EncodedAudioFrame
        Public Sub New(audioFormat As AudioFormat, encodedAudio As Byte(), durationMilliseconds As Integer)
            Me.AudioFormat = audioFormat
            Me.EncodedAudio = encodedAudio
            Me.DurationMilliSeconds = durationMilliseconds
        End Sub

        Public Property EncodedAudio As Byte()
        Public Property AudioFormat As AudioFormat
        Public Property DurationMilliSeconds As Integer
    End Class

    ' What a media session needs from an audio source (microphone side).
    Public Interface IAudioSource
        Event OnAudioSourceEncodedFrameReady As Action(Of EncodedAudioFrame)
        Function GetAudioSourceFormats() As List(Of AudioFormat)
        Sub SetAudioSourceFormat(format As AudioFormat)
        Function StartAudio() As Task
        Function CloseAudio() As Task
    End Interface

    ' What a media session needs from an audio sink (speaker side).
    Public Interface IAudioSink
        Sub SetAudioSinkFormat(format As AudioFormat)
        Sub GotEncodedMediaFrame(frame As EncodedAudioFrame)
        Function StartAudioSink() As Task
        Function CloseAudioSink() As Task
    End Interface

End Namespace
