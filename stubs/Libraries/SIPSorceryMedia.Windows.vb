' Stand-in for SIPSorceryMedia.Windows.WindowsAudioEndPoint (SIPSorceryMedia.Windows NuGet
' package). This is a sound-card stand-in: no audio device is opened (none exists here and a device
' is not rebuilt). The source makes a 20 ms frame of a 440 Hz tone at 8 kHz every 20 ms, encodes it
' with the given AudioEncoder and raises OnAudioSourceEncodedFrameReady; the sink decodes the remote
' frames it is given and drops them. One stand-in device per direction: index -1 (default) or 0;
' any other index fails at start with a waveInOpen / waveOutOpen error, as a bad device would.
Imports System.Diagnostics
Imports System.Threading
Imports SIPSorcery.Media
Imports SIPSorceryMedia.Abstractions

Namespace SIPSorceryMedia.Windows

    Public Class WindowsAudioEndPoint
        Implements IAudioSource, IAudioSink, IDisposable

        Private Const DeviceCount As Integer = 1
        Private Const FrameSamples As Integer = 160
        Private ReadOnly _encoder As AudioEncoder
        Private ReadOnly _outDevice As Integer
        Private ReadOnly _inDevice As Integer
        Private ReadOnly _disableSource As Boolean
        Private ReadOnly _disableSink As Boolean
        Private _formats As List(Of AudioFormat)
        Private _sourceFormat As AudioFormat
        Private _sinkFormat As AudioFormat
        Private _sourceThread As Thread
        Private _sourceRunning As Boolean
        Private _sinkRunning As Boolean
        Private _paused As Boolean
        Private _phase As Double

        Public Event OnAudioSourceEncodedFrameReady As Action(Of EncodedAudioFrame) Implements IAudioSource.OnAudioSourceEncodedFrameReady

        Public Sub New(audioEncoder As AudioEncoder, Optional audioOutDeviceIndex As Integer = -1, Optional audioInDeviceIndex As Integer = -1,
                       Optional disableSource As Boolean = False, Optional disableSink As Boolean = False)
            _encoder = audioEncoder
            _outDevice = audioOutDeviceIndex
            _inDevice = audioInDeviceIndex
            _disableSource = disableSource
            _disableSink = disableSink
            _formats = audioEncoder.SupportedFormats
            _sourceFormat = _formats(0)
            _sinkFormat = _formats(0)
        End Sub

        Public Sub RestrictFormats(filter As Func(Of AudioFormat, Boolean))
            _formats = _formats.Where(filter).ToList()
            If _formats.Count > 0 Then
                _sourceFormat = _formats(0)
                _sinkFormat = _formats(0)
            End If
        End Sub

        Public Function ToMediaEndPoints() As MediaEndPoints
            Return New MediaEndPoints() With {
                .AudioSource = If(_disableSource, Nothing, CType(Me, IAudioSource)),
                .AudioSink = If(_disableSink, Nothing, CType(Me, IAudioSink))}
        End Function

        Public Async Function Start() As Task
            If Not _disableSource Then Await StartAudio()
            If Not _disableSink Then Await StartAudioSink()
        End Function

        Public Async Function Close() As Task
            Await CloseAudio()
            Await CloseAudioSink()
        End Function

        Public Function PauseAudio() As Task
            _paused = True
            Return Task.CompletedTask
        End Function

        Public Function ResumeAudio() As Task
            _paused = False
            Return Task.CompletedTask
        End Function

        Public Function GetAudioSourceFormats() As List(Of AudioFormat) Implements IAudioSource.GetAudioSourceFormats
            Return New List(Of AudioFormat)(_formats)
        End Function

        Public Sub SetAudioSourceFormat(format As AudioFormat) Implements IAudioSource.SetAudioSourceFormat
            _sourceFormat = format
        End Sub

        Public Sub SetAudioSinkFormat(format As AudioFormat) Implements IAudioSink.SetAudioSinkFormat
            _sinkFormat = format
        End Sub

        Public Function StartAudio() As Task Implements IAudioSource.StartAudio
            SyncLock Me
                If _sourceRunning Then Return Task.CompletedTask
                If _inDevice < -1 OrElse _inDevice >= DeviceCount Then
                    Throw New ApplicationException($"waveInOpen failed: bad device id {_inDevice} (MMSYSERR_BADDEVICEID).")
                End If
                _sourceRunning = True
                _sourceThread = New Thread(AddressOf SourceLoop) With {.IsBackground = True, .Name = "Audio source"}
                _sourceThread.Start()
            End SyncLock
            Return Task.CompletedTask
        End Function

        Public Function CloseAudio() As Task Implements IAudioSource.CloseAudio
            ' Only clears the flag, so the source thread stops on its next 20 ms turn, and any
            ' frame already being encoded may still be raised; the library's CloseAudio instead
            ' stops its wave-in recording device.
            _sourceRunning = False
            Return Task.CompletedTask
        End Function

        Public Function StartAudioSink() As Task Implements IAudioSink.StartAudioSink
            If _outDevice < -1 OrElse _outDevice >= DeviceCount Then
                Throw New ApplicationException($"waveOutOpen failed: bad device id {_outDevice} (MMSYSERR_BADDEVICEID).")
            End If
            _sinkRunning = True
            Return Task.CompletedTask
        End Function

        Public Function CloseAudioSink() As Task Implements IAudioSink.CloseAudioSink
            _sinkRunning = False
            Return Task.CompletedTask
        End Function

        ' The "speaker": decodes the remote frame and drops it.
        Public Sub GotEncodedMediaFrame(frame As EncodedAudioFrame) Implements IAudioSink.GotEncodedMediaFrame
            If Not _sinkRunning OrElse frame?.EncodedAudio Is Nothing Then Return
            Try
                SyncLock _encoder
                    _encoder.DecodeAudio(frame.EncodedAudio, frame.AudioFormat)
                End SyncLock
            Catch
            End Try
        End Sub

        ' The "microphone": a tone frame every 20 ms, paced by a stopwatch.
        Private Sub SourceLoop()
            Dim clock = Stopwatch.StartNew()
            Dim nextFrameMs As Long = 0
            While _sourceRunning
                Dim wait = nextFrameMs - clock.ElapsedMilliseconds
                If wait > 0 Then Thread.Sleep(CInt(wait))
                nextFrameMs += 20
                If Not _sourceRunning Then Exit While
                If _paused Then Continue While
                Dim pcm(FrameSamples - 1) As Short
                For i = 0 To FrameSamples - 1
                    pcm(i) = CShort(Math.Round(6000 * Math.Sin(_phase)))
                    _phase += 2 * Math.PI * 440 / 8000
                    If _phase > 2 * Math.PI Then _phase -= 2 * Math.PI
                Next
                Try
                    Dim format = _sourceFormat
                    Dim encoded As Byte()
                    SyncLock _encoder
                        encoded = _encoder.EncodeAudio(pcm, format)
                    End SyncLock
                    RaiseEvent OnAudioSourceEncodedFrameReady(New EncodedAudioFrame(format, encoded, 20))
                Catch
                End Try
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _sourceRunning = False
            _sinkRunning = False
        End Sub
    End Class

End Namespace
