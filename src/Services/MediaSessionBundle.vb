Imports SIPSorcery.Media
Imports SIPSorceryMedia.Windows

Namespace Services

    ''' <summary>
    ''' Groups together the <see cref="VoIPMediaSession"/> and the <see cref="WindowsAudioEndPoint"/>
    ''' required for a call to function, plus a summary of the resolved audio devices.
    ''' </summary>
    Public Class MediaSessionBundle
        Public Property Session As VoIPMediaSession
        Public Property EndPoint As WindowsAudioEndPoint
        Public Property RequestedMicrophoneIndex As Integer
        Public Property EffectiveMicrophoneIndex As Integer
        Public Property EffectiveSpeakerIndex As Integer
        Public Property DefaultMicrophoneFallbackUsed As Boolean

        ''' <summary>Returns a compact log-friendly audio device summary for this bundle.</summary>
        Public Function DescribeAudioDevices() As String
            ' Produces one space-separated key=value line, for example "requested_mic=2
            ' effective_mic=0 speaker=1 default_mic_fallback=True". Booleans print as True or
            ' False.
            Return $"audio-device requested_mic={RequestedMicrophoneIndex} effective_mic={EffectiveMicrophoneIndex} speaker={EffectiveSpeakerIndex} default_mic_fallback={DefaultMicrophoneFallbackUsed}"
        End Function

    End Class

End Namespace
